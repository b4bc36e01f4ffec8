' Provides Guid-keyed insert, read, update, delete and existence checks on a named table, plus
' stored-procedure and transaction helpers, for MSSQLDBHelperD. The keyed methods build SQL text
' from names passed through SafeIdentifier or QuoteColumn, bind every value as a parameter made by
' P, and run it through ExecuteAsync, QueryAsync or ScalarAsync. Each stored-procedure method
' opens its own connection from _connectionString and builds its command with CreateCommand and no
' transaction. RunTransactionAsync instead lends one open connection and transaction to caller
' code.
Imports System.Data.SqlClient

Partial Public NotInheritable Class MSSQLDBHelperD

    Public Async Function InsertAsync(tableName As String, values As IDictionary(Of String, Object), keyColumn As String) As Task(Of Guid)
        If values Is Nothing OrElse values.Count = 0 Then
            Throw New ArgumentException("Insert values are required.")
        End If

        Dim id As Guid = Guid.NewGuid()
        ' The case-insensitive copy lets a key column supplied as "ID" match keyColumn "Id". Keys
        ' in values that differ only by case make this constructor throw.
        Dim data As New Dictionary(Of String, Object)(values, StringComparer.OrdinalIgnoreCase)
        ' When the caller omits the key, the generated Guid is inserted and returned. When the
        ' caller supplies it, the returned id comes from that value instead.
        If Not data.ContainsKey(keyColumn) Then
            data.Add(keyColumn, id)
        Else
            id = CType(data(keyColumn), Guid)
        End If

        Dim columns As List(Of String) = data.Keys.ToList()
        Dim paramNames As New List(Of String)()
        Dim parameters As New List(Of SqlParameter)()
        ' Parameter i always belongs to column i. For example, columns Name, Age, Id get @p0, @p1,
        ' @p2 in that order.
        For i As Integer = 0 To columns.Count - 1
            Dim name As String = "@p" & i
            paramNames.Add(name)
            parameters.Add(P(name, data(columns(i))))
        Next

        ' Column names go through QuoteColumn, while the table name goes through SafeIdentifier.
        Dim sql As String = "INSERT INTO " & SafeIdentifier(tableName) & " (" & String.Join(", ", columns.Select(AddressOf QuoteColumn)) & ") VALUES (" & String.Join(", ", paramNames) & ")"
        Await ExecuteAsync(sql, parameters.ToArray())
        Return id
    End Function

    Public Async Function GetByIdAsync(tableName As String, keyColumn As String, id As Guid) As Task(Of DataTable)
        Dim sql As String = "SELECT * FROM " & SafeIdentifier(tableName) & " WHERE " & SafeIdentifier(keyColumn) & "=@Id"
        Return Await QueryAsync(sql, P("@Id", id))
    End Function

    Public Async Function UpdateAsync(tableName As String, keyColumn As String, id As Guid, values As IDictionary(Of String, Object)) As Task(Of Integer)
        If values Is Nothing OrElse values.Count = 0 Then
            Throw New ArgumentException("Update values are required.")
        End If

        Dim setClauses As New List(Of String)()
        Dim parameters As New List(Of SqlParameter)()
        Dim index As Integer = 0
        For Each kv In values
            ' The key column is left out of SET so the row's key is never rewritten. index grows
            ' only for included columns, so the names stay contiguous. For example, {Id, Name}
            ' with keyColumn "id" yields "Name=@p0".
            If Not kv.Key.Equals(keyColumn, StringComparison.OrdinalIgnoreCase) Then
                Dim name As String = "@p" & index
                setClauses.Add(SafeIdentifier(kv.Key) & "=" & name)
                parameters.Add(P(name, kv.Value))
                index += 1
            End If
        Next

        ' A dictionary holding only the key column leaves nothing to set.
        If setClauses.Count = 0 Then
            Throw New ArgumentException("At least one non-primary-key field is required.")
        End If

        ' "@Id" is added last and cannot collide with the generated @pN names.
        parameters.Add(P("@Id", id))
        Dim sql As String = "UPDATE " & SafeIdentifier(tableName) & " SET " & String.Join(", ", setClauses) & " WHERE " & SafeIdentifier(keyColumn) & "=@Id"
        Return Await ExecuteAsync(sql, parameters.ToArray())
    End Function

    Public Async Function DeleteAsync(tableName As String, keyColumn As String, id As Guid) As Task(Of Integer)
        Dim sql As String = "DELETE FROM " & SafeIdentifier(tableName) & " WHERE " & SafeIdentifier(keyColumn) & "=@Id"
        Return Await ExecuteAsync(sql, P("@Id", id))
    End Function

    Public Async Function ExistsAsync(tableName As String, keyColumn As String, id As Guid) As Task(Of Boolean)
        Dim sql As String = "SELECT COUNT(1) FROM " & SafeIdentifier(tableName) & " WHERE " & SafeIdentifier(keyColumn) & "=@Id"
        ' The count covers every matching row, so any count above zero reports that the row
        ' exists.
        Return Await ScalarAsync(Of Integer)(sql, P("@Id", id)) > 0
    End Function

    Public Async Function QueryStoredProcAsync(procedureName As String, ParamArray args As SqlParameter()) As Task(Of DataTable)
        Dim table As New DataTable()
        Using connection As New SqlConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = CreateCommand(connection, Nothing, procedureName, CommandType.StoredProcedure, args)
                Using reader = Await command.ExecuteReaderAsync()
                    ' Load reads all rows before the reader and connection are disposed. The
                    ' returned table therefore stays usable after the connection closes.
                    table.Load(reader)
                End Using
            End Using
        End Using
        Return table
    End Function

    Public Async Function ExecuteStoredProcAsync(procedureName As String, ParamArray args As SqlParameter()) As Task(Of Integer)
        Using connection As New SqlConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = CreateCommand(connection, Nothing, procedureName, CommandType.StoredProcedure, args)
                Return Await command.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    Public Async Function ScalarStoredProcAsync(Of T)(procedureName As String, ParamArray args As SqlParameter()) As Task(Of T)
        Using connection As New SqlConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = CreateCommand(connection, Nothing, procedureName, CommandType.StoredProcedure, args)
                Return ConvertResult(Of T)(Await command.ExecuteScalarAsync())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the first column of the first row converted to String.
    ''' </summary>
    Public Async Function ScalarStringAsync(sql As String, ParamArray args As SqlParameter()) As Task(Of String)
        Return Await ScalarAsync(Of String)(sql, args)
    End Function

    ''' <summary>
    ''' Despite its name, this runs a scalar query exactly like ScalarStringAsync rather than
    ''' returning a result set.
    ''' </summary>
    Public Async Function QueryStringAsync(sql As String, ParamArray args As SqlParameter()) As Task(Of String)
        Return Await ScalarAsync(Of String)(sql, args)
    End Function

    Public Async Function RunTransactionAsync(work As Func(Of ISqlDialect, Task)) As Task
        If work Is Nothing Then
            Throw New ArgumentNullException("work")
        End If

        Using connection = New SqlConnection(_connectionString)
            Await connection.OpenAsync()
            Using transaction = connection.BeginTransaction()
                Try
                    ' work receives a helper bound to this connection and transaction. Commit
                    ' happens only after the returned task completes without error.
                    Await work.Invoke(New DbTransactionHelper(connection, transaction))
                    transaction.Commit()
                Catch
                    ' Any failure in work or in Commit rolls back. The bare Throw then rethrows
                    ' the original exception.
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

End Class
