Imports System.Data.Common

''' <summary>
''' What the work of MSSQLDBHelperD.RunTransactionAsync may run: statements and procedures on the
''' call's open connection and transaction. DbTransactionHelper is the one that it hands over.
''' </summary>
Public Interface ISqlDialect

	Function ExecuteAsync(sql As String, ParamArray parameters As DbParameter()) As Task(Of Integer)

	Function ExecuteStoredProcAsync(procName As String, ParamArray parameters As DbParameter()) As Task(Of Integer)

End Interface
