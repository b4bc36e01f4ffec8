' Runs SQL Server commands asynchronously through one command builder, CreateCommand, which sets a
' 60-second timeout, attaches parameters and can enlist a transaction. Text and stored procedure
' calls each open and dispose their own connection. The GUID helpers build INSERT, SELECT, UPDATE,
' DELETE and COUNT statements from table and column names that SafeIdentifier checks and brackets,
' and they pass the values as parameters. Scalars go through ConvertResult and FOR JSON or FOR XML
' output through JoinedAsync. InTransactionAsync opens one connection and transaction, hands both
' to the caller's work through DbTransactionHelper, then commits or rolls back.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks

Partial Public NotInheritable Class MSSQLDBHelperD
    Private ReadOnly _connectionString As String

    Public Sub New(connectionString As String)
        ' Rejecting a blank string here means a missing setting fails when the helper is built
        ' rather than at the first query.
        If String.IsNullOrWhiteSpace(connectionString) Then
            Throw New ArgumentException("Connection string is required.")
        End If
        _connectionString = connectionString
    End Sub
#Region "Parameter builders"


    Public Shared Function P(name As String, value As Object) As SqlParameter
        Return New SqlParameter(name, If(value, DBNull.Value))
    End Function

    ''' <summary>
    ''' Size fixes the parameter's length, e.g. 50 for a column declared nvarchar(50).
    ''' </summary>
    Public Shared Function P(name As String, value As Object, size As Integer) As SqlParameter
        Return New SqlParameter(name, If(value, DBNull.Value)) With {.Size = size}
    End Function

    Public Shared Function P(name As String, type As SqlDbType, value As Object) As SqlParameter
        Return New SqlParameter(name, type) With {.Value = If(value, DBNull.Value)}
    End Function

    ''' <summary>
    ''' The server fills an output parameter's Value, and the caller reads it from the same
    ''' SqlParameter object once the command has finished.
    ''' </summary>
    Public Shared Function Out(name As String, type As SqlDbType, Optional size As Integer = 0) As SqlParameter
        Return New SqlParameter(name, type, size) With {.Direction = ParameterDirection.Output}
    End Function

    Public Shared Function ReturnValue() As SqlParameter
        ' A ReturnValue parameter receives the integer from the procedure's RETURN statement; its
        ' name plays no part in binding.
        Return New SqlParameter("@ReturnValue", SqlDbType.Int) With {.Direction = ParameterDirection.ReturnValue}
    End Function


#End Region

#Region "Statement Helpers (raw SQL)"

    Public Async Function QueryAsync(sql As String, ParamArray parameters As SqlParameter()) As Task(Of DataTable)
        Using cn As New SqlConnection(_connectionString)
            Dim cmd = CreateCommand(cn, Nothing, sql, CommandType.Text, parameters)
            Await cn.OpenAsync()
            Using da As New SqlDataAdapter(cmd)
                Dim dt As New DataTable()
                da.Fill(dt)
                Return dt
            End Using
        End Using
    End Function

    Public Async Function ExecuteAsync(sql As String, ParamArray parameters As SqlParameter()) As Task(Of Integer)
        Using cn As New SqlConnection(_connectionString)
            Dim cmd = CreateCommand(cn, Nothing, sql, CommandType.Text, parameters)
            Await cn.OpenAsync()
            Return Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    Public Async Function ScalarAsync(Of T)(sql As String, ParamArray parameters As SqlParameter()) As Task(Of T)
        Using cn As New SqlConnection(_connectionString)
            Dim cmd = CreateCommand(cn, Nothing, sql, CommandType.Text, parameters)
            Await cn.OpenAsync()
            Return ConvertResult(Of T)(Await cmd.ExecuteScalarAsync())
        End Using
    End Function

    ''' <summary>
    ''' The statement reads back the new key with OUTPUT INSERTED, so a key the server assigns by
    ''' default is returned as a Guid without a second query.
    ''' </summary>
    Public Async Function InsertGuidAsync(tableName As String, values As IDictionary(Of String, Object), Optional pkColumn As String = "Id") As Task(Of Guid)
        If values Is Nothing OrElse values.Count = 0 Then Throw New ArgumentException("No values provided.")

        Dim tbl = SafeIdentifier(tableName)
        Dim pk = SafeIdentifier(pkColumn)
        ' Columns and parameter placeholders both come from values.Keys, so the column list and
        ' the VALUES list line up one to one.
        Dim cols = String.Join(", ", values.Keys.Select(Function(k) SafeIdentifier(k)))
        Dim par = String.Join(", ", values.Keys.Select(Function(k) "@" & k))

        ' With values {Name, Qty} on table Orders this becomes "INSERT INTO [Orders] ([Name],
        ' [Qty]) OUTPUT INSERTED.[Id] VALUES (@Name, @Qty);".
        Dim sql = $"INSERT INTO {tbl} ({cols}) OUTPUT INSERTED.{pk} VALUES ({par});"
        Dim prms As New List(Of SqlParameter)

        For Each kv In values
            prms.Add(P(kv.Key, kv.Value))
        Next

        Using cn As New SqlConnection(_connectionString)
            Dim cmd = CreateCommand(cn, Nothing, sql, CommandType.Text, prms.ToArray)

            Await cn.OpenAsync()
            ' ConvertResult parses the returned value into a Guid; when no value comes back the
            ' result is Guid.Empty.
            Return ConvertResult(Of Guid)(Await cmd.ExecuteScalarAsync())
        End Using
    End Function

#End Region

#Region "CRUD helpers (by GUID)"

    Public Async Function FindByGuidAsync(tableName As String, id As Guid, Optional pkColumn As String = "Id") As Task(Of DataTable)
        Dim tbl = SafeIdentifier(tableName)
        Dim pk = SafeIdentifier(pkColumn)
        ' Only the table and key names are put into the text; the id itself travels as the @Id
        ' parameter.
        Dim sql = $"SELECT * FROM {tbl} WHERE {pk} = @Id"
        Return Await QueryAsync(sql, P("@Id", id))
    End Function

    Public Async Function UpdateByGuidAsync(tableName As String, id As Guid, values As IDictionary(Of String, Object), Optional pkColumn As String = "Id") As Task(Of Integer)
        If values Is Nothing OrElse values.Count = 0 Then Throw New ArgumentException("No values provided.")
        Dim tbl = SafeIdentifier(tableName)
        Dim pk = SafeIdentifier(pkColumn)

        ' With keys {Name, Qty} this yields "[Name] = @Name, [Qty] = @Qty".
        Dim setList = String.Join(", ", values.Keys.Select(Function(k) SafeIdentifier(k) & " = @" & k))
        ' The key uses the parameter @__id rather than @Id, so a column named Id in values gets
        ' its own parameter.
        Dim sql = $"UPDATE {tbl} SET {setList} WHERE {pk} = @__id"

        Dim prms As New List(Of SqlParameter)
        For Each kv In values : prms.Add(P(kv.Key, kv.Value)) : Next
        prms.Add(P("@__id", id))

        ' The count of changed rows comes back, so 0 means no row had that id.
        Return Await ExecuteAsync(sql, prms.ToArray)
    End Function

    Public Async Function DeleteByGuidAsync(tableName As String, id As Guid, Optional pkColumn As String = "Id") As Task(Of Integer)
        Dim tbl = SafeIdentifier(tableName)
        Dim pk = SafeIdentifier(pkColumn)
        Dim sql = $"DELETE FROM {tbl} WHERE {pk} = @Id"
        Return Await ExecuteAsync(sql, P("@Id", id))
    End Function

    Public Async Function ExistsByGuidAsync(tableName As String, id As Guid, Optional pkColumn As String = "Id") As Task(Of Boolean)
        Dim tbl = SafeIdentifier(tableName)
        Dim pk = SafeIdentifier(pkColumn)
        Dim sql = $"SELECT COUNT(1) FROM {tbl} WHERE {pk} = @Id"
        ' COUNT(1) always returns one row, so n is 0 when no row matches and the result is False.
        Dim n = Await ScalarAsync(Of Integer)(sql, P("@Id", id))
        Return (n > 0)
    End Function

#End Region


#Region "Stored Procedure Helpers"

    Public Async Function ProcedureTableAsync(procedureName As String, ParamArray parameters As SqlParameter()) As Task(Of DataTable)
        Using cn As New SqlConnection(_connectionString)
            Dim cmd = CreateCommand(cn, Nothing, procedureName, CommandType.StoredProcedure, parameters)
            Await cn.OpenAsync()
            Using da As New SqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                Return dt
            End Using
        End Using
    End Function

    Public Async Function ProcedureExecuteAsync(procedureName As String, ParamArray parameters As SqlParameter()) As Task(Of Integer)
        Using cn As New SqlConnection(_connectionString)
            Dim cmd = CreateCommand(cn, Nothing, procedureName, CommandType.StoredProcedure, parameters)
            Await cn.OpenAsync()
            Return Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    Public Async Function ProcedureScalarAsync(Of T)(procedureName As String, ParamArray parameters As SqlParameter()) As Task(Of T)
        Using cn As New SqlConnection(_connectionString)
            Dim cmd = CreateCommand(cn, Nothing, procedureName, CommandType.StoredProcedure, parameters)
            Await cn.OpenAsync()
            Return ConvertResult(Of T)(Await cmd.ExecuteScalarAsync())
        End Using
    End Function

#End Region

#Region "JSON  (SQL Server FOR JSON / FOR XML)"

    Public Async Function JsonAsync(sql As String, ParamArray parameters As SqlParameter()) As Task(Of String)
        Using cn As New SqlConnection(_connectionString)
            Dim cmd = CreateCommand(cn, Nothing, sql, CommandType.Text, parameters)
            Await cn.OpenAsync()
            ' The reader is consumed while the connection is still open, before the Using block
            ' disposes it.
            Return Await JoinedAsync(cmd)
        End Using
    End Function

    Public Async Function XmlAsync(sql As String, ParamArray parameters As SqlParameter()) As Task(Of String)
        Using cn As New SqlConnection(_connectionString)
            Dim cmd = CreateCommand(cn, Nothing, sql, CommandType.Text, parameters)
            Await cn.OpenAsync()
            Return Await JoinedAsync(cmd)
        End Using
    End Function

#End Region

#Region "Transactions"

    ''' <summary>
    ''' Commit runs only when work completes without an exception; any exception rolls the
    ''' transaction back and is rethrown to the caller. The connection is disposed after either
    ''' outcome, so the DbTransactionHelper given to work is usable only while work is running.
    ''' </summary>
    Public Async Function InTransactionAsync(work As Func(Of DbTransactionHelper, Task)) As Task
        Using cn As New SqlConnection(_connectionString)
            Dim tx As SqlTransaction = Nothing

            Await cn.OpenAsync()
            tx = cn.BeginTransaction()

            Try
                Await work(New DbTransactionHelper(cn, tx))

                tx.Commit()
            Catch
                tx.Rollback()
                Throw
            End Try
        End Using
    End Function

#End Region

#Region "Helpers"

    Friend Shared Function CreateCommand(cn As SqlConnection, transaction As SqlTransaction, commandText As String, commandType As CommandType, parameters As Common.DbParameter()) As SqlCommand
        If String.IsNullOrWhiteSpace(commandText) Then Throw New ArgumentException("SQL or procedure name is required.")
        ' SqlClient rejects a command on a connection with a pending transaction unless the
        ' command carries that transaction, which is why it is passed here.
        Dim cmd As New SqlCommand(commandText, cn, transaction) With {.CommandType = commandType, .CommandTimeout = 60}
        ' SqlParameter arrays are accepted here because VB arrays of a derived type convert to
        ' arrays of their base type.
        If parameters IsNot Nothing AndAlso parameters.Length > 0 Then cmd.Parameters.AddRange(parameters)
        Return cmd
    End Function

    ''' <summary>
    ''' The first column of all rows joined in order, because SQL Server sends output longer than
    ''' 2,033 characters in several rows. Only a missing row gives Nothing. A SQL NULL is DBNull,
    ''' whose ToString is an empty string.
    ''' </summary>
    Private Shared Async Function JoinedAsync(cmd As SqlCommand) As Task(Of String)
        Dim text As Object = Nothing
        Using rd = Await cmd.ExecuteReaderAsync()
            While Await rd.ReadAsync()
                ' String.Concat treats the Nothing start value as empty, so after the first row
                ' text always holds a String.
                text = String.Concat(text, rd(0))
            End While
        End Using
        Return If(text Is Nothing, Nothing, text.ToString())
    End Function

    Private Shared Function ConvertResult(Of T)(value As Object) As T
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
        ' Guid does not implement IConvertible, so Convert.ChangeType cannot produce it; the value
        ' is parsed from its text instead.
        If GetType(T) Is GetType(Guid) Then
            Return CType(CObj(Guid.Parse(value.ToString())), T)
        End If
        Return CType(Convert.ChangeType(value, GetType(T)), T)
    End Function

    ' Very small guard for “dynamic identifiers” (table/column names).
    Private Shared Function SafeIdentifier(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("Table/column name is required.")
        ' Each dot-separated part is checked on its own, so "dbo.Orders" passes while "Order
        ' Items" or "dbo..Orders" fails, because an empty part does not match the pattern.
        Dim parts = name.Split("."c)
        For Each part In parts
            If Not Regex.IsMatch(part, "^[A-Za-z_][A-Za-z0-9_]*$") Then
                Throw New ArgumentException($"Invalid SQL identifier: {name}")
            End If
        Next
        ' "dbo.Orders" is returned as "[dbo].[Orders]".
        Return String.Join(".", parts.Select(Function(x) "[" & x & "]"))
    End Function

#End Region

End Class

Partial Public NotInheritable Class DbTransactionHelper
    Private ReadOnly _connection As SqlConnection
    Private ReadOnly _transaction As SqlTransaction

    ''' <summary>
    ''' Only code in the same assembly can create this object, and InTransactionAsync does so with
    ''' its open connection and transaction.
    ''' </summary>
    Friend Sub New([connection] As SqlConnection, transaction As SqlTransaction)
        _connection = connection
        _transaction = transaction
    End Sub

    Public Async Function ProcedureExecuteAsync(procedureName As String, ParamArray parameters As SqlParameter()) As Task(Of Integer)
        ' Each command is built with the shared transaction, so its work is committed or rolled
        ' back together with the rest of the callback.
        Dim cmd = MSSQLDBHelperD.CreateCommand(_connection, _transaction, procedureName, CommandType.StoredProcedure, parameters)
        Return Await cmd.ExecuteNonQueryAsync()
    End Function

End Class
