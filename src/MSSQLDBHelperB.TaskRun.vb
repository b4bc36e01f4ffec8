' Asynchronous data-access helpers for SQL Server that each run their work through Task.Run and
' open a fresh connection per call. Text queries, stored procedures and scalar lookups all follow
' the same steps: open the connection, build a command, attach the optional parameter array,
' execute, and dispose everything through nested Using blocks. Results come back as a DataTable, a
' row count, or a scalar converted to the requested type. Calls share no state beyond _cs, so they
' can be awaited independently in any order.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

Imports DevExpress.PelvoVik.PMS
Partial Public Class MSSQLDBHelperB


    ''' <summary>
    ''' Runs a text SELECT and buffers its rows into a new DataTable. Task.Run receives an async
    ''' lambda, so the outer task unwraps to Task(Of DataTable) and the query work starts on a
    ''' thread-pool thread.
    ''' </summary>
    Private Async Function _ExecuteSelectQueryAsync(q As String, param As SqlParameter()) As Task(Of DataTable)
        Dim t As Task(Of DataTable)
        t = Task.Run(Async Function()
                         Dim dt As DataTable = New DataTable
                         ' Fire the connection with conn as the object of SqlConnection
                         '   This ensures the disposal of the connection obects after usage
                         Using conn As New SqlConnection(_cs)
                             ' Open the SQL connection object ASYNC
                             Await conn.OpenAsync()
                             ' Fire up the command with comm as the object of the SqlCommand in SELECT MODE
                             '   This requres the command object, query and connection
                             '   This ensures disposal of Command Object after usage
                             Using comm As New SqlCommand(q, conn)
                                 ' A Nothing array means the query runs with no bound parameters.
                                 If Not param Is Nothing Then
                                     ' Add the params to the command which is coming in array format
                                     comm.Parameters.AddRange(param)
                                 End If
                                 ' Now this is a select - hence the object of SqlDataReader is used
                                 '   To execute the reader - Command object is used to Execute Reader
                                 '   ... This command object has connection and the query
                                 '   Hence comda is fired ASYNC
                                 Using reader As SqlDataReader = Await comm.ExecuteReaderAsync()
                                     ' Load reads the reader's first result set into dt and builds
                                     ' the columns from its schema. If the query returns no rows,
                                     ' the table still has columns but zero rows.
                                     dt.Load(reader)
                                 End Using
                             End Using
                         End Using
                         ' dt is returned after every Using block has closed, so the caller gets a
                         ' disconnected table.
                         Return dt
                     End Function)
        Return Await t
    End Function

    ''' <summary>
    ''' Runs INSERT, UPDATE or DELETE text and returns the value from ExecuteNonQueryAsync. That
    ''' value is the number of affected rows, or -1 when the statement reports none, for example
    ''' when NOCOUNT is on.
    ''' </summary>
    Private Async Function _ExecuteInsertUpdateCommandAsync(q As String, param As SqlParameter()) As Task(Of Integer)
        Dim t As Task(Of Integer)
        t = Task.Run(Async Function()
                         Dim iRet As Integer
                         Using conn As New SqlConnection(_cs)
                             Await conn.OpenAsync()
                             Using comm As New SqlCommand(q, conn)
                                 If Not param Is Nothing Then
                                     comm.Parameters.AddRange(param)
                                 End If
                                 iRet = Await comm.ExecuteNonQueryAsync
                             End Using
                         End Using
                         Return iRet
                     End Function)
        Return Await t
    End Function

    ''' <summary>
    ''' Reads one column from the row whose key column equals keyValue. Only keyValue is bound as a
    ''' parameter.
    ''' </summary>
    Private Async Function _GetSingleValueAsync(Of T)(tableName As String, fldName As String, keyFld As String, keyValue As Object) As Task(Of T)
        Dim tsk As Task(Of T)
        ' The table, field and key column names are joined into the SQL text. For example,
        ' "Orders", "Total" and "Id" give "SELECT Total from Orders WHERE Id = @KEYVALUE".
        Dim q As String = "SELECT " & fldName & " from " & tableName & " WHERE " & keyFld & " = @KEYVALUE"
        Dim param(0) As SqlParameter
        ' The parameter type is inferred from keyValue's runtime type.
        param(0) = New SqlParameter("@KEYVALUE", keyValue)
        tsk = Task.Run(Async Function()
                           Dim oRet As Object
                           Using conn As New SqlConnection(_cs)
                               Await conn.OpenAsync()
                               Using comm As New SqlCommand(q, conn)
                                   If Not param Is Nothing Then
                                       comm.Parameters.AddRange(param)
                                   End If
                                   ' ExecuteScalarAsync yields the first column of the first row,
                                   ' Nothing when no row matches, or DBNull when the column is
                                   ' NULL.
                                   oRet = Await comm.ExecuteScalarAsync
                               End Using
                           End Using

                           ' Both the no-row case and the NULL case return default(T), so 0 for
                           ' Integer and Nothing for String. The caller cannot tell these two
                           ' cases apart.
                           If oRet Is Nothing OrElse oRet Is DBNull.Value Then
                               ' Return default(T)
                               Return Nothing
                           Else
                               ' Convert the value to the target type, then cast to the generic type T
                               Return CType(Convert.ChangeType(oRet, GetType(T)), T)
                           End If
                       End Function)
        Return Await tsk
    End Function


    ''' <summary>
    ''' Same path as the text SELECT, but spName is executed as a stored procedure.
    ''' </summary>
    Private Async Function _ExecuteSPSelectAsync(spName As String, param As SqlParameter()) As Task(Of DataTable)
        Dim t As Task(Of DataTable)
        t = Task.Run(Async Function()
                         Dim dt As DataTable = New DataTable
                         Using conn As New SqlConnection(_cs)
                             Await conn.OpenAsync()
                             Using comm As New SqlCommand(spName, conn)
                                 ' With StoredProcedure, the command text must be the procedure
                                 ' name alone, and the parameters bind to the procedure's declared
                                 ' parameters by name.
                                 comm.CommandType = CommandType.StoredProcedure
                                 If Not param Is Nothing Then
                                     comm.Parameters.AddRange(param)
                                 End If
                                 Using reader As SqlDataReader = Await comm.ExecuteReaderAsync()
                                     dt.Load(reader)
                                 End Using
                             End Using
                         End Using
                         Return dt
                     End Function)
        Return Await t
    End Function


    ''' <summary>
    ''' Executes a stored procedure for its side effects and returns the affected-row count reported
    ''' by the server.
    ''' </summary>
    Private Async Function _ExecuteSPWithoutReturnAsync(spName As String, param As SqlParameter()) As Task(Of Integer)
        Dim t As Task(Of Integer)
        t = Task.Run(Async Function()
                         Dim iRet As Integer
                         Using conn As New SqlConnection(_cs)
                             Await conn.OpenAsync()
                             Using comm As New SqlCommand(spName, conn)
                                 comm.CommandType = CommandType.StoredProcedure
                                 If Not param Is Nothing Then
                                     comm.Parameters.AddRange(param)
                                 End If
                                 iRet = Await comm.ExecuteNonQueryAsync
                             End Using
                         End Using
                         Return iRet
                     End Function)
        Return Await t
    End Function

    ''' <summary>
    ''' Stored-procedure counterpart of _GetSingleValueAsync, with the same NULL and no-row rules
    ''' applied to the first column of the first row.
    ''' </summary>
    Private Async Function _GetSingleValueSPAsync(Of T)(spName As String, param As SqlParameter()) As Task(Of T)
        Dim tsk As Task(Of T)
        tsk = Task.Run(Async Function()
                           Dim oRet As Object
                           Using conn As New SqlConnection(_cs)
                               Await conn.OpenAsync()
                               Using comm As New SqlCommand(spName, conn)
                                   comm.CommandType = CommandType.StoredProcedure
                                   If Not param Is Nothing Then
                                       comm.Parameters.AddRange(param)
                                   End If
                                   oRet = Await comm.ExecuteScalarAsync
                               End Using
                           End Using

                           ' A procedure that returns no result set, or an empty one, also lands
                           ' here and yields default(T).
                           If oRet Is Nothing OrElse oRet Is DBNull.Value Then
                               ' Return default(T)
                               Return Nothing
                           Else
                               ' Convert the value to the target type, then cast to the generic type T
                               Return CType(Convert.ChangeType(oRet, GetType(T)), T)
                           End If
                       End Function)
        Return Await tsk
    End Function


    ''' <summary>
    ''' Runs ScalarText with String as its type argument on a thread-pool task and returns that
    ''' string result.
    ''' </summary>
    Private Async Function _ScalarTextAsync(Of T)(q As String, param As SqlParameter()) As Task(Of String)
        Dim tsk As Task(Of String)
        tsk = Task.Run(Async Function()
                           Return Await ScalarText(Of String)(q, param)
                       End Function)
        Return Await tsk
    End Function

    ''' <summary>
    ''' Runs ScalarSP with String as its type argument on a thread-pool task and returns that string
    ''' result.
    ''' </summary>
    Private Async Function _ScalarSPAsync(Of T)(sp As String, param As SqlParameter()) As Task(Of String)
        Dim tsk As Task(Of String)
        tsk = Task.Run(Async Function()
                           Return Await ScalarSP(Of String)(sp, param)
                       End Function)
        Return Await tsk
    End Function

    ''' <summary>
    ''' Follows the same path as _ScalarTextAsync and produces the same result for the same query
    ''' and parameters.
    ''' </summary>
    Private Async Function _ScalarTextAsync1(Of T)(q As String, param As SqlParameter()) As Task(Of String)
        Dim tsk As Task(Of String)
        tsk = Task.Run(Async Function()
                           Return Await ScalarText(Of String)(q, param)
                       End Function)
        Return Await tsk
    End Function

    ''' <summary>
    ''' Follows the same path as _ScalarSPAsync and produces the same result for the same procedure
    ''' and parameters.
    ''' </summary>
    Private Async Function _ScalarSPAsync1(Of T)(sp As String, param As SqlParameter()) As Task(Of String)
        Dim tsk As Task(Of String)
        tsk = Task.Run(Async Function()
                           Return Await ScalarSP(Of String)(sp, param)
                       End Function)
        Return Await tsk
    End Function

End Class
