Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text

''' <summary>
''' Instance wrapper around one connection string. Every Execute method opens its own SqlConnection
''' inside Using, so nothing stays open between calls, and the CRUD helpers at the end all go
''' through ExecuteQuery or ExecuteNonQuery.
''' </summary>
Public Class MSSQLDBHelper
    Private _connectionString As String
    Public Sub New(ByVal connectionString As String)
        _connectionString = connectionString
    End Sub
    Public Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
        Set(ByVal value As String)
            _connectionString = value
        End Set
    End Property
    ''' <summary>
    ''' The field is read on each call, so a new ConnectionString value affects only later calls;
    ''' the connection comes back closed, and the caller opens and disposes it.
    ''' </summary>
    Private Function GetConnection() As SqlConnection
        Return New SqlConnection(_connectionString)
    End Function

    Public Function ExecuteQuery(ByVal sqlText As String, Optional ByVal parameters As SqlParameter() = Nothing) As DataTable
        Dim dt As New DataTable()
        ' GetConnection runs before the Try, so a malformed connection string throws from the
        ' SqlConnection constructor unwrapped, while open, command and fill errors are rewrapped
        ' below.
        Using conn As SqlConnection = GetConnection()
            Try
                Using cmd As New SqlCommand(sqlText, conn)
                    cmd.CommandType = CommandType.Text
                    If parameters IsNot Nothing Then
                        ' AddRange attaches the caller's own SqlParameter objects. A SqlParameter
                        ' can belong to only one command's collection, so each call needs freshly
                        ' built parameters.
                        cmd.Parameters.AddRange(parameters)
                    End If
                    conn.Open()
                    Using da As New SqlDataAdapter(cmd)
                        ' Fill creates the columns from the result set, so a query that matches no
                        ' rows still returns a DataTable with columns and zero rows, never
                        ' Nothing.
                        da.Fill(dt)
                    End Using
                End Using
            Catch ex As Exception
                ' The original exception is kept as InnerException and the method name is prefixed
                ' to its message; the new exception is a plain Exception, so callers cannot catch
                ' SqlException directly.
                Throw New Exception("ExecuteQuery Error: " & ex.Message, ex)
            End Try
        End Using
        Return dt
    End Function
    Public Function ExecuteNonQuery(ByVal sqlText As String, Optional ByVal parameters As SqlParameter() = Nothing) As Integer
        Dim result As Integer = 0
        Using conn As SqlConnection = GetConnection()
            Try
                Using cmd As New SqlCommand(sqlText, conn)
                    cmd.CommandType = CommandType.Text
                    If parameters IsNot Nothing Then
                        cmd.Parameters.AddRange(parameters)
                    End If
                    conn.Open()
                    ' Returns the rows affected for INSERT, UPDATE and DELETE, and -1 for other
                    ' statement types.
                    result = cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New Exception("ExecuteNonQuery Error: " & ex.Message, ex)
            End Try
        End Using
        Return result
    End Function

    Public Function ExecuteScalar(ByVal sqlText As String, Optional ByVal parameters As SqlParameter() = Nothing) As Object
        Dim result As Object = Nothing
        Using conn As SqlConnection = GetConnection()
            Try
                Using cmd As New SqlCommand(sqlText, conn)
                    cmd.CommandType = CommandType.Text
                    If parameters IsNot Nothing Then
                        cmd.Parameters.AddRange(parameters)
                    End If
                    conn.Open()
                    ' Returns the first column of the first row; this is Nothing when no row comes
                    ' back and DBNull.Value when that column is NULL.
                    result = cmd.ExecuteScalar()
                End Using
            Catch ex As Exception
                Throw New Exception("ExecuteScalar Error: " & ex.Message, ex)
            End Try
        End Using
        Return result
    End Function


    Public Function ExecuteStoredProcedure(ByVal procName As String, Optional ByVal parameters As SqlParameter() = Nothing) As DataTable
        Dim dt As New DataTable()
        Using conn As SqlConnection = GetConnection()
            Try
                Using cmd As New SqlCommand(procName, conn)
                    ' With CommandType.StoredProcedure the first argument is the procedure name,
                    ' not SQL text, and parameter names must match the procedure's.
                    cmd.CommandType = CommandType.StoredProcedure
                    If parameters IsNot Nothing Then
                        cmd.Parameters.AddRange(parameters)
                    End If
                    conn.Open()
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            Catch ex As Exception
                Throw New Exception("ExecuteStoredProcedure Error: " & ex.Message, ex)
            End Try
        End Using
        Return dt
    End Function
    Public Function ExecuteStoredProcedureNonQuery(ByVal procName As String, Optional ByVal parameters As SqlParameter() = Nothing) As Integer
        Dim result As Integer = 0
        Using conn As SqlConnection = GetConnection()
            Try
                Using cmd As New SqlCommand(procName, conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    If parameters IsNot Nothing Then
                        cmd.Parameters.AddRange(parameters)
                    End If
                    conn.Open()
                    result = cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New Exception("ExecuteStoredProcedureNonQuery Error: " & ex.Message, ex)
            End Try
        End Using
        Return result
    End Function

    Public Function Insert(ByVal tableName As String, ByVal entity As Object) As Integer
        ' Every public property of the entity's runtime type becomes both a column and a
        ' same-named parameter, so the object's shape must match the table. Example: an entity
        ' with Name = "A" and Age = Nothing yields INSERT INTO T (Name,Age) VALUES (@Name,@Age),
        ' with @Age sent as DBNull.
        Dim properties As PropertyInfo() = entity.GetType().GetProperties()
        Dim colStr As New StringBuilder()
        Dim paramStr As New StringBuilder()
        Dim parameters As New List(Of SqlParameter)

        For Each prop As PropertyInfo In properties
            colStr.Append(prop.Name & ",")
            paramStr.Append("@" & prop.Name & ",")
            Dim value As Object = prop.GetValue(entity)
            ' A SqlParameter whose Value is Nothing counts as not supplied, so NULL has to be
            ' passed as DBNull.Value.
            If value Is Nothing Then value = DBNull.Value
            parameters.Add(New SqlParameter("@" & prop.Name, value))
        Next

        Dim effectiveColumns As String = colStr.ToString().TrimEnd(","c)
        Dim effectiveParams As String = paramStr.ToString().TrimEnd(","c)

        ' tableName is placed into the SQL text as written and must be a valid table identifier;
        ' only the values are parameterized.
        Dim sql As String = $"INSERT INTO {tableName} ({effectiveColumns}) VALUES ({effectiveParams})"
        Return ExecuteNonQuery(sql, parameters.ToArray())
    End Function

    Public Function Update(ByVal tableName As String, ByVal entity As Object, ByVal whereCondition As String) As Integer
        ' Sets every property, key properties included. Because each parameter is named
        ' @PropertyName, whereCondition can refer to them; for example, "Id=@Id" matches the row
        ' by the entity's own Id.
        Dim properties As PropertyInfo() = entity.GetType().GetProperties()
        Dim setStr As New StringBuilder()
        Dim parameters As New List(Of SqlParameter)
        For Each prop As PropertyInfo In properties
            setStr.Append(prop.Name & "=@" & prop.Name & ",")
            Dim value As Object = prop.GetValue(entity)
            If value Is Nothing Then value = DBNull.Value
            parameters.Add(New SqlParameter("@" & prop.Name, value))
        Next
        Dim effectiveSet As String = setStr.ToString().TrimEnd(","c)

        Dim sql As String = $"UPDATE {tableName} SET {effectiveSet} WHERE {whereCondition}"
        Return ExecuteNonQuery(sql, parameters.ToArray())
    End Function
    ''' <summary>
    ''' Sends no parameters, so whereCondition must hold literal values. An empty condition leaves
    ''' "WHERE " with nothing after it, and the statement fails instead of deleting every row.
    ''' </summary>
    Public Function Delete(ByVal tableName As String, ByVal whereCondition As String) As Integer
        Dim sql As String = $"DELETE FROM {tableName} WHERE {whereCondition}"
        Return ExecuteNonQuery(sql, Nothing)
    End Function

    Public Function Selectx(ByVal tableName As String, Optional ByVal whereCondition As String = "") As DataTable
        Dim sql As String = $"SELECT * FROM {tableName}"
        ' The WHERE clause is added only for a non-blank condition, so the default "" returns
        ' every row of the table.
        If Not String.IsNullOrWhiteSpace(whereCondition) Then
            sql &= " WHERE " & whereCondition
        End If
        Return ExecuteQuery(sql, Nothing)
    End Function

End Class
