' Runs a non-query SQL statement or stored procedure on this helper's stored connection and
' transaction, and returns the affected-row count. Each call builds its command through
' MSSQLDBHelperD.CreateCommand, awaits it, and disposes it.
Imports System.Data.Common

Partial Public NotInheritable Class DbTransactionHelper
	Implements ISqlDialect

	' ==== ExecuteAsync (inside the open transaction) =====
	Public Async Function ExecuteAsync(sql As String, ParamArray parameters As DbParameter()) As Task(Of Integer) Implements ISqlDialect.ExecuteAsync
		Using command = MSSQLDBHelperD.CreateCommand(_connection, _transaction, sql, CommandType.Text, parameters)
			Return Await command.ExecuteNonQueryAsync()
		End Using
	End Function

	' ==== ExecuteStoredProcAsync (inside the open transaction) =====
	Public Async Function ExecuteStoredProcAsync(procName As String, ParamArray parameters As DbParameter()) As Task(Of Integer) Implements ISqlDialect.ExecuteStoredProcAsync
		' Only the command type differs from ExecuteAsync, so procName is sent as a procedure
		' name, not as SQL text.
		Using command = MSSQLDBHelperD.CreateCommand(_connection, _transaction, procName, CommandType.StoredProcedure, parameters)
			Return Await command.ExecuteNonQueryAsync()
		End Using
	End Function

End Class
