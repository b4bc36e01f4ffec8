' Provides three async wrappers that share one pattern: returning a table, an affected-row count
' or a single value. When no shared transaction connection is set in _txConnection, each call
' creates, opens and finally disposes its own connection. Otherwise it reuses that connection,
' enlists the command in _txTransaction and leaves the connection open. Success records the
' statement in LastSql. Failure records the message in LastError and rethrows it wrapped with a
' method tag.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Threading.Tasks

Partial Public NotInheritable Class MSSQLDBHelperE

    '================= Async WRAPPERS ================
    'Wrapper to use 	with	Await QueryAsync(...) 
    Public Shared Async Function QueryAsync(sql As String, ParamArray parameters As DbParameter()) As Task(Of DataTable)
        ' ownConn is True when no shared transaction is open; the call then owns a fresh connection
        ' and must open and dispose it itself.
        Dim ownConn = _txConnection Is Nothing
        ' The new connection is opened only after the command is set up. The shared connection is
        ' used as is, so it must already be open before this call.
        Dim dbcon = If(ownConn, CreateNewConnection(), _txConnection)
        Dim dt = New DataTable()

        Try
            Using command = dbcon.CreateCommand()
                command.CommandText = sql
                command.CommandTimeout = CommandTimeout
                If Not ownConn Then
                    ' SqlClient rejects a command on a connection with a pending local transaction
                    ' unless the command carries that transaction.
                    command.Transaction = _txTransaction
                End If

                ' Parameters are attached in the order given. A Nothing or empty array simply runs
                ' the SQL without parameters.
                If parameters IsNot Nothing AndAlso parameters.Length > 0 Then
                    For Each p As DbParameter In parameters
                        command.Parameters.Add(p)
                    Next
                End If
                If ownConn Then
                    Await dbcon.OpenAsync()
                End If

                Using dr = Await command.ExecuteReaderAsync()
                    ' DataTable.Load reads every row before the reader closes, so dt stays usable
                    ' after the connection is disposed in Finally.
                    dt.Load(dr)
                End Using
            End Using

            ' LastSql changes only on success. A failed call leaves the previous statement here
            ' and writes LastError instead.
            LastSql = sql
            Return dt

        Catch ex As Exception
            LastError = ex.Message
            ' The original exception is kept as InnerException, so callers that need the specific
            ' SQL error must look there.
            Throw New Exception("DB.TableAsync Error: " & ex.Message, ex)
        Finally
            If ownConn Then
                ' Only a connection this call created is disposed. The shared transaction
                ' connection stays open for later calls.
                dbcon.Dispose()
            End If
        End Try
    End Function
    'Wrapper to use 	with	Await ExecuteAsync(...) 
    Public Shared Async Function ExecuteAsync(sql As String, ParamArray parameters As DbParameter()) As Task(Of Integer)
        Dim ownConn = _txConnection Is Nothing
        Dim dbcon = If(ownConn, CreateNewConnection(), _txConnection)

        Try
            Using command = dbcon.CreateCommand()
                command.CommandText = sql
                command.CommandTimeout = CommandTimeout
                If Not ownConn Then
                    command.Transaction = _txTransaction
                End If

                If parameters IsNot Nothing AndAlso parameters.Length > 0 Then
                    For Each p As DbParameter In parameters
                        command.Parameters.Add(p)
                    Next
                End If
                If ownConn Then
                    Await dbcon.OpenAsync()
                End If

                ' For statements with no row count, such as DDL, ADO.NET returns -1 here rather
                ' than 0.
                Dim affected As Integer = Await command.ExecuteNonQueryAsync()
                LastSql = sql
                Return affected
            End Using
        Catch ex As Exception
            LastError = ex.Message
            Throw New Exception("DB.ExecuteAsync Error: " & ex.Message, ex)
        Finally
            If ownConn Then
                dbcon.Dispose()
            End If
        End Try
    End Function
	'Wrapper to use 	with	Await ScalarAsync(...) 
	Public Shared Async Function ScalarAsync(sql As String, ParamArray parameters As DbParameter()) As Task(Of Object)
        Dim ownConn = _txConnection Is Nothing
        Dim dbcon = If(ownConn, CreateNewConnection(), _txConnection)

        Try
            Using command = dbcon.CreateCommand()
                command.CommandText = sql
                command.CommandTimeout = CommandTimeout
                If Not ownConn Then
                    command.Transaction = _txTransaction
                End If

                If parameters IsNot Nothing AndAlso parameters.Length > 0 Then
                    For Each p As DbParameter In parameters
                        command.Parameters.Add(p)
                    Next
                End If
                If ownConn Then
                    Await dbcon.OpenAsync()
                End If

                ' This is the first column of the first row. No rows gives Nothing while an SQL
                ' NULL gives DBNull.Value, so callers must check for both.
                Dim result = Await command.ExecuteScalarAsync()
                LastSql = sql
                Return result
            End Using
        Catch ex As Exception
            LastError = ex.Message
            Throw New Exception("DB.ScalarAsync Error: " & ex.Message, ex)
        Finally
            If ownConn Then
                dbcon.Dispose()
            End If
        End Try
    End Function
End Class
