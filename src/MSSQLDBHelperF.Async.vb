Imports System.IO
Partial Public Class MSSQLDBHelperF

#Region "Async drop-in replacements — all DB methods"

    ''' <summary>
    '''Async replacement for Get_Single.
    '''Expected return is only 1 record.
    '''If your query is only to Return 1 Record
    '''Eg: 
    '''    Dim dr As DataRow = Await db.Get_SingleAsync("SELECT * FROM Customers", param)
    ''' </summary>
    Public Async Function Get_SingleAsync(selectStr As String, ByVal param As DBParameter()) As Task(Of DataRow)
        Dim dt As DataTable = Await ds_SelectAsync(selectStr, param)
        ' An empty result gives Nothing, and rows after the first are loaded but ignored.
        Return If(dt.Rows.Count <> 0, dt.Rows(0), Nothing)
    End Function

    ''' <summary>
    ''' Async replacement for <c>ds_SqlDataReader()</c>.
    ''' Use <see cref="ds_SelectAsync"/> when you need a populated DataTable resultset;
    ''' use this only when you need the reader directly so you can read rows forward-only
    ''' without loading all rows with Load()
    ''' </summary>
    Public Async Function ds_SqlDataReaderAsync(selectStr As String, param() As DBParameter) As Task(Of SqlClient.SqlDataReader)
        Await OpenAsync()
        Dim cmd As SqlClient.SqlCommand = CreateCommand(selectStr, param)
        ' The reader is returned still open and the caller owns it and must dispose it. While it
        ' stays open, other commands on this connection fail unless the connection string enables
        ' MARS.
        Return Await cmd.ExecuteReaderAsync()
    End Function

    ''' <summary>
    ''' Async replacement for <c>ds_SelectExist()</c>.
    ''' Uses COUNT(*)
    ''' </summary>
    Public Async Function ds_SelectExistAsync(tblName As String, tblCriteria As String, param() As DBParameter) As Task(Of Boolean)
        ' COUNT(*) always returns one row, so the value is never Nothing.
        Return CInt(Await ds_SelectValueAsync("SELECT COUNT(*) FROM " & tblName & " WHERE " & tblCriteria, param)) > 0
    End Function

    ''' <summary>
    ''' Async replacement for <c>GetRecordCount()</c>.
    ''' Returns the integer result of <c>SELECT COUNT(*) FROM tblName [WHERE sqlFilter]</c>.
    ''' </summary>
    Public Async Function GetRecordCountAsync(ByVal tblName As String, ByVal sqlFilter As String, ByVal param() As DBParameter) As Task(Of Integer)
        Dim CmdStr = "SELECT COUNT(*) FROM " + tblName
        ' sqlFilter must not be Nothing; an empty or blank filter counts every row.
        If sqlFilter.Trim <> "" Then CmdStr = CmdStr & " WHERE " & sqlFilter
        Return Convert.ToInt32(Await ds_SelectValueAsync(CmdStr, param))
    End Function

    ''' <summary>
    ''' Async replacement for <c>ExecuteNonQuery()</c>.
    ''' Executes any SQL statement and returns the number of affected rows.
    ''' </summary>
    Public Async Function ExecuteNonQueryAsync(ByVal CmdStr As String, ByVal param() As DBParameter) As Task(Of Integer)
        Await OpenAsync()
        Using cmd As SqlClient.SqlCommand = CreateCommand(CmdStr, param)
            Return Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Async replacement for <c>ExecuteStoredProc()</c>.
    ''' Executes a stored procedure with named DBParam parameters and returns the
    ''' affected row count.
    ''' </summary>
    Public Async Function ExecuteStoredProcAsync(ByVal spName As String, ByVal param() As DBParameter) As Task(Of Integer)
        Await OpenAsync()
        Using cmd As New SqlClient.SqlCommand(spName, Connection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = CommandTimeout
            ' SqlClient rejects a command on a connection with a pending local transaction unless
            ' the command is enlisted in it.
            If Transaction IsNot Nothing Then cmd.Transaction = Transaction
            For Each p As DBParameter In param
                Dim dbp As New SqlClient.SqlParameter()
                dbp.ParameterName = "@" & p.Name
                dbp.SqlDbType = p.Type
                ' With Size 0 or less, SqlClient infers the size from the value.
                If p.Size > 0 Then dbp.Size = p.Size
                ' SqlClient treats a parameter whose Value is Nothing as not supplied, so both
                ' Nothing and DBNull are sent as DBNull.Value to pass SQL NULL.
                dbp.Value = If(p.Value Is Nothing OrElse IsDBNull(p.Value), DBNull.Value, p.Value)
                cmd.Parameters.Add(dbp)
            Next
            Return Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Async replacement for <c>ds_SelectJSON()</c>.
    ''' Executes a SQL SELECT and returns the result as a pretty-printed JSON string.
    ''' </summary>
    Public Async Function ds_SelectJSONAsync(selectStr As String, param() As DBParameter) As Task(Of String)
        Dim dt As DataTable = Await ds_SelectAsync(selectStr, param)
        ' The DataTable is serialised as an array of objects keyed by column name.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(dt, Newtonsoft.Json.Formatting.Indented)
    End Function

    ''' <summary>
    ''' Async replacement for <c>ds_SelectXML()</c>.
    ''' Executes a SQL SELECT and returns the result as an XML string with inline schema.
    ''' </summary>
    Public Async Function ds_SelectXMLAsync(selectStr As String, param() As DBParameter) As Task(Of String)
        Dim dt As DataTable = Await ds_SelectAsync(selectStr, param)
        Using sw As New StringWriter()
            ' The inline schema keeps the column types so ReadXml can restore them.
            dt.WriteXml(sw, XmlWriteMode.WriteSchema)
            Return sw.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Async replacement for <c>Bulk_Insert()</c>.
    ''' Performs a high-performance bulk copy of <paramref name="dt"/> into
    ''' <paramref name="tblName"/> using SqlBulkCopy.
    ''' Returns the row count of the source DataTable.
    ''' </summary>
    Public Async Function Bulk_InsertAsync(dt As DataTable, tblName As String, batchsize As Integer) As Task(Of Integer)
        Await OpenAsync()
        ' A pending transaction is handed on, because SqlClient refuses a bulk copy on its
        ' connection outside it.
        Using bulkCopy = New SqlClient.SqlBulkCopy(Connection, SqlClient.SqlBulkCopyOptions.Default, Transaction)
            bulkCopy.DestinationTableName = tblName
            bulkCopy.BatchSize = batchsize
            ' Zero removes the time limit, so large tables are not cut off by a timeout.
            bulkCopy.BulkCopyTimeout = 0
            ' Columns are mapped by name, so their order in dt need not match the table, but each
            ' dt column must exist in the destination.
            For Each dc As DataColumn In dt.Columns
                bulkCopy.ColumnMappings.Add(dc.ColumnName, dc.ColumnName)
            Next
            Await bulkCopy.WriteToServerAsync(dt)
        End Using
        ' This is the source row count, not a count reported by the server.
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Async replacement for <c>Save_Source_Changes_To_DB()</c>.
    ''' Iterates rows of an in-memory DataTable and issues a parameterised UPDATE
    ''' for each row using every column except the primary key as the SET list.
    ''' Returns the total number of affected rows across all updates.
    ''' </summary>
    Public Async Function Save_Source_Changes_To_DBAsync(dt As DataTable, tblName As String, PrimaryKeyColumn As String) As Task(Of Integer)
        Await OpenAsync()
        Dim rowsAffected As Integer = 0
        ' Every row but a deleted one, whose values cannot be read, is written whatever its
        ' RowState, with one UPDATE per row, awaited in turn.
        For Each dr As DataRow In dt.Rows
            If dr.RowState = DataRowState.Deleted Then Continue For
            Dim updateList As New List(Of DBParameter)
            For Each col As DataColumn In dt.Columns
                ' The key column is matched case-insensitively and kept out of the SET list.
                If col.ColumnName.ToUpper <> PrimaryKeyColumn.ToUpper Then
                    ' Every value is sent as VarChar and the server converts it to the column
                    ' type.
                    updateList.Add(MSSQLDBHelperF.P(col.ColumnName, dr(col.ColumnName), SqlDbType.VarChar, 0))
                End If
            Next
            rowsAffected += Await ds_UpdateAsync(tblName, PrimaryKeyColumn, dr(PrimaryKeyColumn), updateList.ToArray)
        Next
        Return rowsAffected
    End Function

#End Region

End Class
