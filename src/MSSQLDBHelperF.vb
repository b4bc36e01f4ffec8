' Wraps one lazily created SqlConnection and an optional SqlTransaction, and offers synchronous
' and Task-based helpers for SQL Server: text queries, stored procedures, generated INSERT, UPDATE
' and DELETE statements, aggregates, bulk copies, and JSON or XML output built from a DataTable.
' Each database helper opens the shared connection first if it is not already open. The connection
' then stays open between calls until Close is called. Commands take the shared CommandTimeout
' and, while one is pending, the shared transaction. Parameters travel as DBParameter objects
' whose names get an "@" prefix and whose Nothing values become DBNull. Commands meant to join a
' transaction must run after ds_BeginTransaction and before ds_Commit or ds_Rollback.
Imports Newtonsoft.Json
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading

Partial Public Class MSSQLDBHelperF
    ''' <summary>
    ''' Kept so the Connection property can build the SqlConnection on first use; being ReadOnly, an
    ''' instance stays bound to one database for its lifetime.
    ''' </summary>
    Private ReadOnly _ConnectionString As String
    ''' <summary>
    ''' Created on first read of Connection and reused by every command afterwards, so all calls on
    ''' an instance share one session.
    ''' </summary>
    Private _Connection As SqlConnection
    ''' <summary>
    ''' Holds a value only between ds_BeginTransaction and ds_Commit or ds_Rollback; while set,
    ''' CreateCommand, the stored procedure helpers and the bulk copies enlist in it.
    ''' </summary>
    Private _Transaction As SqlTransaction

    Public Sub New(ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' Builds the SqlConnection on the first read and returns the same object on every later read.
    ''' It does not open the connection, so helpers call Open or OpenAsync before running a command.
    ''' </summary>
    Public ReadOnly Property Connection As SqlConnection
        Get
            If _Connection Is Nothing Then
                _Connection = New SqlConnection(_ConnectionString)
            End If
            Return _Connection
        End Get
    End Property

    Public ReadOnly Property Transaction As SqlTransaction
        Get
            Return _Transaction
        End Get
    End Property

    ''' <summary>
    ''' Opens whenever the state is anything other than Open, so every helper can call it before
    ''' each command without tracking whether an earlier call already opened the shared connection.
    ''' </summary>
    Public Async Function OpenAsync() As Task

        If Connection.State <> ConnectionState.Open Then
            Await Connection.OpenAsync()
        End If

    End Function

    ''' <summary>
    ''' Blocking twin of OpenAsync with the same state check.
    ''' </summary>
    Public Sub Open()
        If Connection.State <> ConnectionState.Open Then
            Connection.Open()
        End If
    End Sub

    ''' <summary>
    ''' Closes the shared connection but leaves _Transaction as it is; a later helper call reopens
    ''' the same SqlConnection object through Open.
    ''' </summary>
    Public Sub Close()
        If Connection IsNot Nothing Then
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any exception from Open is turned into False. The Finally closes the connection in both
    ''' outcomes, so after this call the connection is closed even if it was open before.
    ''' </summary>
    Public Function TestConnection() As Boolean
        Try
            Open()
            Return True
        Catch
            Return False
        Finally
            Me.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens first because BeginTransaction needs an open connection; every command built after
    ''' this picks up the transaction from the field.
    ''' </summary>
    Public Sub ds_BeginTransaction()
        Open()
        _Transaction = Connection.BeginTransaction()
    End Sub

    ''' <summary>
    ''' Does nothing when no transaction is pending. The field is cleared after disposal so later
    ''' commands run on their own instead of referencing a finished transaction. If Commit throws,
    ''' the dispose and the reset are skipped and the field keeps its value.
    ''' </summary>
    Public Sub ds_Commit()
        If _Transaction IsNot Nothing Then
            _Transaction.Commit()
            _Transaction.Dispose()
            _Transaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Same shape as ds_Commit: a no-op without a pending transaction, otherwise roll back, dispose
    ''' and clear so later commands are not enlisted.
    ''' </summary>
    Public Sub ds_Rollback()
        If _Transaction IsNot Nothing Then
            _Transaction.Rollback()
            _Transaction.Dispose()
            _Transaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' One parameter, named without its "@". In ds_Insert, ds_Update and ds_BulkUpdate the same
    ''' name also serves as the column name in the generated SQL.
    ''' </summary>
    Public Class DBParameter
        Public Property Name As String
        Public Property Value As Object
        Public Property Type As SqlDbType
        Public Property Size As Integer
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Type defaults to VarChar and Size to 0; CreateCommand treats a Size of 0 as "leave the
        ''' SqlParameter size unset".
        ''' </summary>
        Public Sub New(Name As String, Value As Object, Optional Type As SqlDbType = SqlDbType.VarChar, Optional Size As Integer = 0)
            Me.Name = Name
            Me.Value = Value
            Me.Type = Type
            Me.Size = Size
        End Sub
    End Class

    ''' <summary>
    ''' Inline factory with the same defaults as the DBParameter constructor, so call sites can
    ''' write P("Id", 5, SqlDbType.Int) directly inside a ParamArray.
    ''' </summary>
    Public Shared Function P(Name As String, Value As Object, Optional [Type] As SqlDbType = SqlDbType.VarChar, Optional Size As Integer = 0) As DBParameter
        Return New DBParameter With {.Name = Name, .Value = Value, .Type = Type, .Size = Size}
    End Function

    ''' <summary>
    ''' Shared builder for every text-SQL helper. It binds the command to the shared connection,
    ''' copies CommandTimeout and enlists any pending transaction. The caller owns the returned
    ''' command and disposes it.
    ''' </summary>
    Private Function CreateCommand(SQL As String, ParamArray Params As DBParameter()) As SqlCommand
        Dim cmd As New SqlCommand(SQL, Connection)
        cmd.CommandTimeout = Me.CommandTimeout
        ' SqlClient rejects a command on a connection with a pending local transaction unless the
        ' command carries that transaction.
        If _Transaction IsNot Nothing Then cmd.Transaction = _Transaction

        For Each dbp In Params
            Dim p As New SqlParameter
            ' The "@" is added here, so P("Name", "x") binds to @Name in the SQL text; a name
            ' passed with its own "@" would end up as "@@Name".
            p.ParameterName = "@" & dbp.Name
            p.SqlDbType = dbp.Type
            ' A Size of 0 or less leaves the size for SqlClient to infer from the value.
            If dbp.Size > 0 Then p.Size = dbp.Size
            ' Both Nothing and DBNull are sent as DBNull.Value, because SqlClient treats a
            ' parameter whose Value is Nothing as not supplied.
            p.Value = If(dbp.Value Is Nothing OrElse IsDBNull(dbp.Value), DBNull.Value, dbp.Value)
            cmd.Parameters.Add(p)
        Next

        Return cmd
    End Function

    ''' <summary>
    ''' Open runs first, so the adapter finds the connection open and leaves it open afterwards. An
    ''' empty result gives an empty table named "Table", not Nothing.
    ''' </summary>
    Public Function ds_Select(SQL As String, ParamArray Params As DBParameter()) As DataTable
        Open()

        Dim dt As New DataTable("Table")
        Using cmd As SqlCommand = CreateCommand(SQL, Params)
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Only opening and executing are awaited; DataTable.Load then reads the rows synchronously
    ''' from the reader.
    ''' </summary>
    Public Async Function ds_SelectAsync(SQL As String, ParamArray Params As DBParameter()) As Task(Of DataTable)
        Await OpenAsync()

        Dim dt As New DataTable("Table")
        Using cmd As SqlCommand = CreateCommand(SQL, Params)
            Using reader As SqlDataReader = Await cmd.ExecuteReaderAsync()
                dt.Load(reader)
            End Using
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Runs the full query and keeps only the first row. It returns Nothing when there are no rows,
    ''' and the returned row is still attached to its DataTable.
    ''' </summary>
    Public Function ds_SelectRow(SQL As String, ParamArray Params As DBParameter()) As DataRow
        Dim dt As DataTable = ds_Select(SQL, Params)
        If dt.Rows.Count = 0 Then
            Return Nothing
        End If
        Return dt.Rows(0)
    End Function

    Public Async Function ds_SelectRowAsync(SQL As String, ParamArray Params As DBParameter()) As Task(Of DataRow)
        Dim dt As DataTable = Await ds_SelectAsync(SQL, Params)
        If dt.Rows.Count = 0 Then
            Return Nothing
        End If
        Return dt.Rows(0)
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row, Nothing when there are no rows, and
    ''' DBNull when that cell is NULL.
    ''' </summary>
    Public Function ds_SelectValue(SQL As String, ParamArray Params As DBParameter()) As Object
        Open()
        Using cmd As SqlCommand = CreateCommand(SQL, Params)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Async Function ds_SelectValueAsync(SQL As String, ParamArray Params As DBParameter()) As Task(Of Object)
        Await OpenAsync()
        Using cmd As SqlCommand = CreateCommand(SQL, Params)
            Return Await cmd.ExecuteScalarAsync()
        End Using
    End Function

    ''' <summary>
    ''' The command is not disposed because the returned reader still reads through it; the caller
    ''' disposes the reader. While the reader is open, the shared connection cannot run another
    ''' command unless MARS is enabled in the connection string.
    ''' </summary>
    Public Function ds_DataReader(SQL As String, ParamArray Params As DBParameter()) As SqlDataReader
        Open()
        Dim cmd As SqlCommand = CreateCommand(SQL, Params)
        Return cmd.ExecuteReader()
    End Function

    Public Async Function ds_DataReaderAsync(SQL As String, ParamArray Params As DBParameter()) As Task(Of SqlDataReader)
        Await OpenAsync()
        Dim cmd As SqlCommand = CreateCommand(SQL, Params)
        Return Await cmd.ExecuteReaderAsync()
    End Function

    Public Function ds_Insert(TableName As String, ParamArray Params As DBParameter()) As Integer
        Open()
        Dim cols As New StringBuilder
        Dim vals As New StringBuilder

        For i As Integer = 0 To Params.Length - 1
            ' Commas go only between entries, never before the first.
            If i > 0 Then
                cols.Append(",")
                vals.Append(",")
            End If
            cols.Append(Params(i).Name)
            vals.Append("@").Append(Params(i).Name)
        Next

        Dim sql As String = "INSERT INTO " & TableName & "(" & cols.ToString & ") VALUES(" & vals.ToString & ")"
        Using cmd As SqlCommand = CreateCommand(sql, Params)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Async Function ds_InsertAsync(TableName As String, ParamArray Params As DBParameter()) As Task(Of Integer)
        Await OpenAsync()
        Dim cols As New StringBuilder
        Dim vals As New StringBuilder

        For i As Integer = 0 To Params.Length - 1
            If i > 0 Then
                cols.Append(",")
                vals.Append(",")
            End If
            cols.Append(Params(i).Name)
            vals.Append("@").Append(Params(i).Name)
        Next

        Dim sql As String = "INSERT INTO " & TableName & "(" & cols.ToString & ") VALUES(" & vals.ToString & ")"
        Using cmd As SqlCommand = CreateCommand(sql, Params)
            Return Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    Public Function ds_Update(TableName As String, PKColumn As String, PKValue As Object, ParamArray Params As DBParameter()) As Integer
        Open()
        Dim sb As New StringBuilder
        For i As Integer = 0 To Params.Length - 1
            If i > 0 Then sb.Append(",")
            sb.Append(Params(i).Name)
            sb.Append("=@")
            sb.Append(Params(i).Name)
        Next

        Dim sql As String = "UPDATE " & TableName & " SET " & sb.ToString & " WHERE " & PKColumn & "=@PK"
        Dim l As New List(Of DBParameter)
        l.AddRange(Params)
        ' The key parameter takes the constructor's default VarChar type whatever PKValue's .NET
        ' type is. A caller parameter also named "PK" would add a second @PK.
        l.Add(New DBParameter("PK", PKValue))
        Using cmd As SqlCommand = CreateCommand(sql, l.ToArray)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Same SQL and parameter list as ds_Update, with the open and the execution awaited.
    ''' </summary>
    Public Async Function ds_UpdateAsync(TableName As String, PKColumn As String, PKValue As Object, ParamArray Params As DBParameter()) As Task(Of Integer)
        Await OpenAsync()
        Dim sb As New StringBuilder
        For i As Integer = 0 To Params.Length - 1
            If i > 0 Then sb.Append(",")
            sb.Append(Params(i).Name)
            sb.Append("=@")
            sb.Append(Params(i).Name)
        Next

        Dim sql As String = "UPDATE " & TableName & " SET " & sb.ToString & " WHERE " & PKColumn & "=@PK"
        Dim l As New List(Of DBParameter)
        l.AddRange(Params)
        l.Add(New DBParameter("PK", PKValue))
        Using cmd As SqlCommand = CreateCommand(sql, l.ToArray)
            Return Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    Public Function ds_UpdateColumn(TableName As String, PKColumn As String, PKValue As Object, ColumnName As String, ColumnValue As Object) As Integer
        Open()
        Dim sql As String = "UPDATE " & TableName & " SET " & ColumnName & "=@Value WHERE " & PKColumn & "=@PK"
        Using cmd As SqlCommand = CreateCommand(sql, P("Value", ColumnValue), P("PK", PKValue))
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Returns the number of rows removed, 0 when no row has the key.
    ''' </summary>
    Public Function ds_Delete(TableName As String, PKColumn As String, PKValue As Object) As Integer
        Open()
        Dim sql As String = "DELETE FROM " & TableName & " WHERE " & PKColumn & "=@PK"
        Using cmd As SqlCommand = CreateCommand(sql, P("PK", PKValue))
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Marks the row instead of removing it, by writing DeletedValue (default "D") into the status
    ''' column through ds_UpdateColumn.
    ''' </summary>
    Public Function ds_DeleteSoft(TableName As String, PKColumn As String, PKValue As Object, Optional StatusColumn As String = "Status", Optional DeletedValue As Object = "D") As Integer
        Return ds_UpdateColumn(TableName, PKColumn, PKValue, StatusColumn, DeletedValue)
    End Function

    ''' <summary>
    ''' Writes "A" into the status column; ds_Deactivate below writes "I" into the same default
    ''' column.
    ''' </summary>
    Public Function ds_Activate(TableName As String, PKColumn As String, PKValue As Object, Optional StatusColumn As String = "Status") As Integer
        Return ds_UpdateColumn(TableName, PKColumn, PKValue, StatusColumn, "A")
    End Function

    Public Function ds_Deactivate(TableName As String, PKColumn As String, PKValue As Object, Optional StatusColumn As String = "Status") As Integer
        Return ds_UpdateColumn(TableName, PKColumn, PKValue, StatusColumn, "I")
    End Function

    ''' <summary>
    ''' Writes True into the given column; ds_Reject writes False into the same default column.
    ''' </summary>
    Public Function ds_Approve(TableName As String, PKColumn As String, PKValue As Object, Optional ColumnName As String = "Approved") As Integer
        Return ds_UpdateColumn(TableName, PKColumn, PKValue, ColumnName, True)
    End Function

    Public Function ds_Reject(TableName As String, PKColumn As String, PKValue As Object, Optional ColumnName As String = "Approved") As Integer
        Return ds_UpdateColumn(TableName, PKColumn, PKValue, ColumnName, False)
    End Function

    ''' <summary>
    ''' Writes True; ds_Unlock writes False into the same default "IsLocked" column.
    ''' </summary>
    Public Function ds_Lock(TableName As String, PKColumn As String, PKValue As Object, Optional ColumnName As String = "IsLocked") As Integer
        Return ds_UpdateColumn(TableName, PKColumn, PKValue, ColumnName, True)
    End Function

    Public Function ds_Unlock(TableName As String, PKColumn As String, PKValue As Object, Optional ColumnName As String = "IsLocked") As Integer
        Return ds_UpdateColumn(TableName, PKColumn, PKValue, ColumnName, False)
    End Function

    ''' <summary>
    ''' Unlike ds_Count, there is no empty check here, so an empty WhereClause leaves a bare WHERE.
    ''' COUNT(*) always returns one row, so CInt never receives Nothing.
    ''' </summary>
    Public Function ds_Exists(TableName As String, WhereClause As String, ParamArray Params As DBParameter()) As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM " & TableName & " WHERE " & WhereClause
        Return CInt(ds_SelectValue(sql, Params)) > 0
    End Function

    ''' <summary>
    ''' Awaited counterpart of ds_Exists with the same SQL and the same required WhereClause.
    ''' </summary>
    Public Async Function ds_ExistsAsync(TableName As String, WhereClause As String, ParamArray Params As DBParameter()) As Task(Of Boolean)
        Dim sql As String = "SELECT COUNT(*) FROM " & TableName & " WHERE " & WhereClause
        Return CInt(Await ds_SelectValueAsync(sql, Params)) > 0
    End Function

    ''' <summary>
    ''' An empty or whitespace-only WhereClause drops the WHERE and counts the whole table; a
    ''' Nothing WhereClause throws at Trim.
    ''' </summary>
    Public Function ds_Count(TableName As String, WhereClause As String, ParamArray Params As DBParameter()) As Integer
        Dim sql As String = "SELECT COUNT(*) FROM " & TableName
        If WhereClause.Trim <> "" Then
            sql &= " WHERE " & WhereClause
        End If
        Return Convert.ToInt32(ds_SelectValue(sql, Params))
    End Function

    ''' <summary>
    ''' Awaited counterpart of ds_Count with the same empty-clause handling.
    ''' </summary>
    Public Async Function ds_CountAsync(TableName As String, WhereClause As String, ParamArray Params As DBParameter()) As Task(Of Integer)
        Dim sql As String = "SELECT COUNT(*) FROM " & TableName
        If WhereClause.Trim <> "" Then
            sql &= " WHERE " & WhereClause
        End If
        Return Convert.ToInt32(Await ds_SelectValueAsync(sql, Params))
    End Function

    ''' <summary>
    ''' MAX over no matching rows yields NULL, so this returns DBNull in that case; the result is
    ''' Object, and the caller checks and converts it.
    ''' </summary>
    Public Function ds_Max(TableName As String, ColumnName As String, WhereClause As String, ParamArray Params As DBParameter()) As Object
        Dim sql As String = "SELECT MAX(" & ColumnName & ") FROM " & TableName
        If WhereClause.Trim <> "" Then sql &= " WHERE " & WhereClause
        Return ds_SelectValue(sql, Params)
    End Function

    ''' <summary>
    ''' Same as ds_Max with MIN, including DBNull when no rows match.
    ''' </summary>
    Public Function ds_Min(TableName As String, ColumnName As String, WhereClause As String, ParamArray Params As DBParameter()) As Object
        Dim sql As String = "SELECT MIN(" & ColumnName & ") FROM " & TableName
        If WhereClause.Trim <> "" Then sql &= " WHERE " & WhereClause
        Return ds_SelectValue(sql, Params)
    End Function

    ''' <summary>
    ''' ISNULL(..., 0) turns the NULL that SUM gives for no rows into 0, so Convert.ToDecimal always
    ''' gets a number.
    ''' </summary>
    Public Function ds_Sum(TableName As String, ColumnName As String, WhereClause As String, ParamArray Params As DBParameter()) As Decimal
        Dim sql As String = "SELECT ISNULL(SUM(" & ColumnName & "),0) FROM " & TableName
        If WhereClause.Trim <> "" Then sql &= " WHERE " & WhereClause
        Return Convert.ToDecimal(ds_SelectValue(sql, Params))
    End Function

    ''' <summary>
    ''' SQL Server averages an integer column in integer arithmetic, so values 1 and 2 give 1, not
    ''' 1.5; no matching rows give 0 through ISNULL.
    ''' </summary>
    Public Function ds_Avg(TableName As String, ColumnName As String, WhereClause As String, ParamArray Params As DBParameter()) As Decimal
        Dim sql As String = "SELECT ISNULL(AVG(" & ColumnName & "),0) FROM " & TableName
        If WhereClause.Trim <> "" Then sql &= " WHERE " & WhereClause
        Return Convert.ToDecimal(ds_SelectValue(sql, Params))
    End Function

    ''' <summary>
    ''' COUNT(DISTINCT col) skips NULLs, so a column holding 1, 1, NULL counts as 1.
    ''' </summary>
    Public Function ds_DistinctCount(TableName As String, ColumnName As String, WhereClause As String, ParamArray Params As DBParameter()) As Integer
        Dim sql As String = "SELECT COUNT(DISTINCT " & ColumnName & ") FROM " & TableName
        If WhereClause.Trim <> "" Then sql &= " WHERE " & WhereClause
        Return Convert.ToInt32(ds_SelectValue(sql, Params))
    End Function

    ''' <summary>
    ''' Returns rows affected as reported by SQL Server, which is -1 for statements that report no
    ''' count, such as DDL or batches under SET NOCOUNT ON.
    ''' </summary>
    Public Function ds_ExecuteSQL(SQL As String, ParamArray Params As DBParameter()) As Integer
        Open()
        Using cmd As SqlCommand = CreateCommand(SQL, Params)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Async Function ds_ExecuteSQLAsync(SQL As String, ParamArray Params As DBParameter()) As Task(Of Integer)
        Await OpenAsync()
        Using cmd As SqlCommand = CreateCommand(SQL, Params)
            Return Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Builds its own StoredProcedure command instead of calling CreateCommand, applying the same
    ''' timeout, transaction and parameter rules; the Finally disposes it as a Using would. The
    ''' result is the affected-row count, not the procedure's RETURN value.
    ''' </summary>
    Public Function ds_ExecuteSP(ProcedureName As String, ParamArray Params As DBParameter()) As Integer
        Open()
        Dim cmd As New SqlCommand(ProcedureName, Connection)
        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = Me.CommandTimeout
            If Me.Transaction IsNot Nothing Then cmd.Transaction = Me.Transaction
            For Each p As DBParameter In Params
                Dim sp As New SqlParameter
                sp.ParameterName = "@" & p.Name
                sp.SqlDbType = p.Type
                If p.Size > 0 Then sp.Size = p.Size
                sp.Value = If(p.Value Is Nothing OrElse IsDBNull(p.Value), DBNull.Value, p.Value)
                cmd.Parameters.Add(sp)
            Next
            Return cmd.ExecuteNonQuery()
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same steps as ds_ExecuteSP, with a Using block in place of Try/Finally and the open and the
    ''' execution awaited.
    ''' </summary>
    Public Async Function ds_ExecuteSPAsync(ProcedureName As String, ParamArray Params As DBParameter()) As Task(Of Integer)
        Await OpenAsync()
        Using cmd As New SqlCommand(ProcedureName, Connection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = Me.CommandTimeout
            If Me.Transaction IsNot Nothing Then cmd.Transaction = Me.Transaction
            For Each p As DBParameter In Params
                Dim sp As New SqlParameter
                sp.ParameterName = "@" & p.Name
                sp.SqlDbType = p.Type
                If p.Size > 0 Then sp.Size = p.Size
                sp.Value = If(p.Value Is Nothing OrElse IsDBNull(p.Value), DBNull.Value, p.Value)
                cmd.Parameters.Add(sp)
            Next
            Return Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Fill(DataTable) loads only the procedure's first result set, into a table with no name,
    ''' unlike the "Table" that ds_Select uses.
    ''' </summary>
    Public Function ds_SPTable(ProcedureName As String, ParamArray Params As DBParameter()) As DataTable
        Open()

        Dim dt As New DataTable
        Dim cmd As New SqlCommand(ProcedureName, Connection)
        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = Me.CommandTimeout

            If Me.Transaction IsNot Nothing Then cmd.Transaction = Me.Transaction

            For Each p As DBParameter In Params
                Dim sp As New SqlParameter
                sp.ParameterName = "@" & p.Name
                sp.SqlDbType = p.Type
                If p.Size > 0 Then sp.Size = p.Size
                sp.Value = If(p.Value Is Nothing OrElse IsDBNull(p.Value), DBNull.Value, p.Value)
                cmd.Parameters.Add(sp)
            Next

            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using

        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns the first column of the first row the procedure selects. Every parameter keeps the
    ''' default Input direction, so OUTPUT values and the RETURN value are not read.
    ''' </summary>
    Public Function ds_SPValue(ProcedureName As String, ParamArray Params As DBParameter()) As Object
        Open()
        Dim cmd As New SqlCommand(ProcedureName, Connection)
        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = Me.CommandTimeout
            If Me.Transaction IsNot Nothing Then cmd.Transaction = Me.Transaction
            For Each p As DBParameter In Params
                Dim sp As New SqlParameter
                sp.ParameterName = "@" & p.Name
                sp.SqlDbType = p.Type
                If p.Size > 0 Then sp.Size = p.Size
                sp.Value = If(p.Value Is Nothing OrElse IsDBNull(p.Value), DBNull.Value, p.Value)
                cmd.Parameters.Add(sp)
            Next
            Return cmd.ExecuteScalar()
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Newtonsoft serializes a DataTable as an indented array of objects keyed by column name, for
    ''' example [{"Id": 1}].
    ''' </summary>
    Public Function ds_JSON(SQL As String, ParamArray Params As DBParameter()) As String
        Dim dt As DataTable = ds_Select(SQL, Params)
        Return JsonConvert.SerializeObject(dt, Formatting.Indented)
    End Function

    ''' <summary>
    ''' Same JSON output as ds_JSON, with the table loaded through ds_SelectAsync.
    ''' </summary>
    Public Async Function ds_JSONAsync(SQL As String, ParamArray Params As DBParameter()) As Task(Of String)
        Dim dt As DataTable = Await ds_SelectAsync(SQL, Params)
        Return JsonConvert.SerializeObject(dt, Formatting.Indented)
    End Function

    ''' <summary>
    ''' WriteSchema puts an inline XSD before the rows so DataTable.ReadXml can rebuild the column
    ''' types; WriteXml throws if the table has no name, which ds_Select avoids by naming it
    ''' "Table".
    ''' </summary>
    Public Function ds_XML(SQL As String, ParamArray Params As DBParameter()) As String
        Dim dt As DataTable = ds_Select(SQL, Params)
        Using sw As New IO.StringWriter()
            dt.WriteXml(sw, XmlWriteMode.WriteSchema)
            Return sw.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Same XML output as ds_XML, with the table loaded through ds_SelectAsync.
    ''' </summary>
    Public Async Function ds_XMLAsync(SQL As String, ParamArray Params As DBParameter()) As Task(Of String)
        Dim dt As DataTable = Await ds_SelectAsync(SQL, Params)
        Using sw As New IO.StringWriter()
            dt.WriteXml(sw, XmlWriteMode.WriteSchema)
            Return sw.ToString()
        End Using
    End Function

    ''' <summary>
    ''' This method and the converters below touch no database state; they only wrap Newtonsoft and
    ''' XmlSerializer.
    ''' </summary>
    Public Function ObjectToJSON(Value As Object) As String
        Return JsonConvert.SerializeObject(Value, Formatting.Indented)
    End Function

    Public Function JSONToObject(Of T)(JSON As String) As T
        Return JsonConvert.DeserializeObject(Of T)(JSON)
    End Function

    ''' <summary>
    ''' XmlSerializer needs T to have a public parameterless constructor and writes only its public
    ''' read/write members.
    ''' </summary>
    Public Function ObjectToXML(Of T)(Obj As T) As String
        Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(T))
        Using sw As New IO.StringWriter
            xs.Serialize(sw, Obj)
            Return sw.ToString()
        End Using
    End Function

    ''' <summary>
    ''' The XML root has to match what XmlSerializer expects for T; otherwise Deserialize throws
    ''' InvalidOperationException.
    ''' </summary>
    Public Function XMLToObject(Of T)(XML As String) As T
        Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(T))
        Using sr As New IO.StringReader(XML)
            Return CType(xs.Deserialize(sr), T)
        End Using
    End Function

    ''' <summary>
    ''' Same indented JSON format as ds_JSON, for a table the caller already has.
    ''' </summary>
    Public Function DataTableToJSON(dt As DataTable) As String
        Return JsonConvert.SerializeObject(dt, Formatting.Indented)
    End Function

    ''' <summary>
    ''' Same WriteSchema output as ds_XML; the table must have a name for WriteXml to succeed.
    ''' </summary>
    Public Function DataTableToXML(dt As DataTable) As String
        Using sw As New IO.StringWriter()
            dt.WriteXml(sw, XmlWriteMode.WriteSchema)
            Return sw.ToString()
        End Using
    End Function

    Public Function ds_BulkInsert(TableName As String, dt As DataTable, Optional BatchSize As Integer = 1000) As Integer
        Open()
        ' Columns are mapped by name, so every DataTable column must exist under the same name in
        ' the destination table.
        ' A pending transaction is handed on, because SqlClient refuses a bulk copy on its
        ' connection outside it.
        Using bc As New SqlBulkCopy(Connection, SqlBulkCopyOptions.Default, _Transaction)
            bc.DestinationTableName = TableName
            ' Rows go to the server in groups of BatchSize.
            bc.BatchSize = BatchSize
            ' A timeout of 0 lets the copy run without limit; CommandTimeout does not apply to
            ' bulk copies.
            bc.BulkCopyTimeout = 0
            For Each col As DataColumn In dt.Columns
                bc.ColumnMappings.Add(col.ColumnName, col.ColumnName)
            Next
            bc.WriteToServer(dt)
        End Using
        ' The count is taken from the DataTable, not reported by the server.
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Awaited counterpart of ds_BulkInsert with the same name-based column mapping, batch size,
    ''' timeout and transaction handling.
    ''' </summary>
    Public Async Function ds_BulkInsertAsync(TableName As String, dt As DataTable, Optional BatchSize As Integer = 1000) As Task(Of Integer)
        Await OpenAsync()
        Using bc As New SqlBulkCopy(Connection, SqlBulkCopyOptions.Default, _Transaction)
            bc.DestinationTableName = TableName
            bc.BatchSize = BatchSize
            bc.BulkCopyTimeout = 0
            For Each col As DataColumn In dt.Columns
                bc.ColumnMappings.Add(col.ColumnName, col.ColumnName)
            Next
            Await bc.WriteToServerAsync(dt)
        End Using
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Sends one UPDATE per row through ds_Update, keyed on PrimaryKey, writing every other column;
    ''' the statements join a pending transaction if there is one. Example: three rows that each
    ''' match one key return 3, and a row whose key matches nothing adds 0.
    ''' </summary>
    Public Function ds_BulkUpdate(TableName As String, dt As DataTable, PrimaryKey As String) As Integer
        Open()
        Dim updated As Integer = 0

        For Each dr As DataRow In dt.Rows

            ' A deleted row's values cannot be read, so it is left out.
            If dr.RowState = DataRowState.Deleted Then Continue For
            Dim params As New List(Of DBParameter)

            For Each col As DataColumn In dt.Columns

                ' The key column is matched without regard to case, so "id" excludes a column
                ' named "Id" from the SET list.
                If col.ColumnName.ToUpper = PrimaryKey.ToUpper Then
                    Continue For
                End If

                ' Each value goes through P with the default VarChar type, whatever the column's
                ' DataType is.
                params.Add(P(col.ColumnName, dr(col.ColumnName)))

            Next

            updated += ds_Update(TableName, PrimaryKey, dr(PrimaryKey), params.ToArray)

        Next

        Return updated

    End Function

    ''' <summary>
    ''' Awaited counterpart of ds_BulkUpdate that runs the rows one at a time in table order.
    ''' </summary>
    Public Async Function ds_BulkUpdateAsync(TableName As String, dt As DataTable, PrimaryKey As String) As Task(Of Integer)
        Await OpenAsync()
        Dim updated As Integer = 0

        For Each dr As DataRow In dt.Rows

            If dr.RowState = DataRowState.Deleted Then Continue For
            Dim params As New List(Of DBParameter)

            For Each col As DataColumn In dt.Columns

                If col.ColumnName.ToUpper = PrimaryKey.ToUpper Then
                    Continue For
                End If

                params.Add(P(col.ColumnName, dr(col.ColumnName)))

            Next

            updated += Await ds_UpdateAsync(TableName, PrimaryKey, dr(PrimaryKey), params.ToArray)

        Next

        Return updated

    End Function

    ''' <summary>
    ''' Seconds; every command built by CreateCommand and the stored procedure helpers gets this
    ''' value, 120 unless changed.
    ''' </summary>
    Private _CommandTimeout As Integer = 120
    Public Property CommandTimeout As Integer
        Get
            Return _CommandTimeout
        End Get
        Set(value As Integer)
            _CommandTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' In this class only Log and Clear write this value.
    ''' </summary>
    Private _LastSQL As String = ""
    Public Property LastSQL As String
        Get
            Return _LastSQL
        End Get
        Set(value As String)
            _LastSQL = value
        End Set
    End Property

    ''' <summary>
    ''' Written by Retry, LogError and Clear.
    ''' </summary>
    Private _LastError As String = ""
    Public Property LastError As String
        Get
            Return _LastError
        End Get
        Set(value As String)
            _LastError = value
        End Set
    End Property

    ''' <summary>
    ''' Applies the same Nothing-or-DBNull to DBNull.Value mapping that CreateCommand uses.
    ''' </summary>
    Public Function SafeValue(Value As Object) As Object
        If Value Is Nothing Then
            Return DBNull.Value
        End If
        If IsDBNull(Value) Then
            Return DBNull.Value
        End If
        Return Value
    End Function

    Public Function NewGuid() As Guid
        Return Guid.NewGuid()
    End Function

    ''' <summary>
    ''' Reads the database server's local clock rather than the client's; ServerUTCDate below reads
    ''' its UTC clock.
    ''' </summary>
    Public Function ServerDate() As Date
        Return Convert.ToDateTime(ds_SelectValue("SELECT GETDATE()"))
    End Function

    Public Function ServerUTCDate() As Date
        Return Convert.ToDateTime(ds_SelectValue("SELECT GETUTCDATE()"))
    End Function

    Public Function ds_Identity() As Integer
        Return Convert.ToInt32(ds_SelectValue("SELECT @@IDENTITY"))
    End Function

    ''' <summary>
    ''' Runs as its own batch on the shared connection; a NULL result throws in Convert.ToInt32, as
    ''' in ds_Identity.
    ''' </summary>
    Public Function ds_ScopeIdentity() As Integer
        Return Convert.ToInt32(ds_SelectValue("SELECT SCOPE_IDENTITY()"))
    End Function

    ''' <summary>
    ''' Calls Action up to RetryCount times, blocking 500 ms between attempts and keeping each
    ''' failure message in LastError. With the default 3, failures on attempts 1 and 2 sleep, and a
    ''' third failure rethrows with its original stack. A RetryCount of 1 or less means a single
    ''' attempt.
    ''' </summary>
    Public Function Retry(Action As Func(Of Integer), Optional RetryCount As Integer = 3) As Integer
        Dim Attempt As Integer = 0

        Do
            Attempt += 1
            Try
                Return Action()
            Catch ex As Exception
                LastError = ex.Message
                If Attempt >= RetryCount Then
                    Throw
                End If
                Thread.Sleep(500)
            End Try
        Loop

    End Function

    ''' <summary>
    ''' Only stores the text in LastSQL; nothing is written anywhere else.
    ''' </summary>
    Public Sub Log(SQL As String)
        LastSQL = SQL
    End Sub

    Public Sub LogError(ex As Exception)
        LastError = ex.Message
    End Sub

    ''' <summary>
    ''' Resets both diagnostics to empty strings, their initial values.
    ''' </summary>
    Public Sub Clear()
        LastSQL = ""
        LastError = ""
    End Sub
End Class
