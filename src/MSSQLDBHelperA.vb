Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Text

''' <summary>
''' Static-only utility: the private constructor blocks instances, and each method takes the
''' connection string per call and opens and disposes its own connection.
''' </summary>
Public NotInheritable Class MSSQLDBHelperA
    Private Sub New()
    End Sub

    ' Execute SELECT - returns DataTable
    Public Shared Function ExecuteQuery(ByVal connStr As String, ByVal sql As String, Optional ByVal params As List(Of SqlParameter) = Nothing) As DataTable
        Dim dt As New DataTable()
        Try
            Using cn As New SqlConnection(connStr)
                cn.Open()
                Using cmd As New SqlCommand(sql, cn)
                    ' The list is copied to an array for AddRange, but the SqlParameter objects
                    ' themselves are attached and cannot then be added to another command.
                    If params IsNot Nothing Then cmd.Parameters.AddRange(params.ToArray())
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            ' Only SqlException is rewrapped as ApplicationException, with the original kept as
            ' InnerException; other failures, such as a malformed connection string, propagate
            ' unchanged.
            Throw New System.ApplicationException("Database read error: " & ex.Message, ex)
        End Try
        Return dt
    End Function

    ' Execute INSERT/UPDATE/DELETE - returns affected rows
    Public Shared Function ExecuteNonQuery(ByVal connStr As String, ByVal sql As String, Optional ByVal params As List(Of SqlParameter) = Nothing) As Integer
        Try
            Using cn As New SqlConnection(connStr)
                cn.Open()
                Using cmd As New SqlCommand(sql, cn)
                    If params IsNot Nothing Then cmd.Parameters.AddRange(params.ToArray())
                    ' Returning inside the Using blocks still disposes the command and connection
                    ' before the count reaches the caller; the count is -1 for statements other
                    ' than INSERT, UPDATE and DELETE.
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As SqlException
            Throw New System.ApplicationException("Database write error: " & ex.Message, ex)
        End Try
    End Function

    ' Execute scalar - returns single value
    Public Shared Function ExecuteScalar(ByVal connStr As String, ByVal sql As String, Optional ByVal params As List(Of SqlParameter) = Nothing) As Object
        Try
            Using cn As New SqlConnection(connStr)
                cn.Open()
                Using cmd As New SqlCommand(sql, cn)
                    If params IsNot Nothing Then cmd.Parameters.AddRange(params.ToArray())
                    ' Returns Nothing when no row comes back, and DBNull.Value when the first
                    ' column is NULL.
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        Catch ex As SqlException
            Throw New System.ApplicationException("Database scalar error: " & ex.Message, ex)
        End Try
    End Function

    ' Convert DataTable to JSON string
    Public Shared Function ToJson(ByVal dt As DataTable) As String
        Try
            ' Each row becomes a dictionary keyed by column name, with DBNull turned into Nothing,
            ' and the list serializes as a JSON array of objects. Example: a row with Id 1 and a
            ' NULL Name gives [{"Id":1,"Name":null}]; an empty table gives [].
            ' JavaScriptSerializer writes DateTime values in its \/Date(...)\/ form.
            Dim rows As New List(Of Dictionary(Of String, Object))
            For Each dr As DataRow In dt.Rows
                Dim row As New Dictionary(Of String, Object)
                For Each dc As DataColumn In dt.Columns
                    row(dc.ColumnName) = If(dr(dc) Is DBNull.Value, Nothing, dr(dc))
                Next
                rows.Add(row)
            Next
            Dim js As New JavaScriptSerializer()
            Return js.Serialize(rows)
        Catch ex As Exception
            Throw New ApplicationException("JSON conversion error: " & ex.Message, ex)
        End Try
    End Function

    ' Convert DataTable to XML string
    Public Shared Function ToXml(ByVal dt As DataTable, Optional ByVal rootName As String = "Root", Optional ByVal rowName As String = "Row") As String
        Try
            Dim originalTableName As String = dt.TableName
            ' WriteXml names the root element after the DataSet and each row element after the
            ' table, so the table name is set to rowName before copying. Example: the defaults
            ' give <Root><Row><Id>1</Id></Row></Root>, and NULL columns get no element.
            dt.TableName = If(String.IsNullOrWhiteSpace(rowName), "Row", rowName)
            Using ds As New DataSet(rootName)
                ' A copy is added because a DataTable can belong to only one DataSet. The copy
                ' carries the temporary name, and the caller's table is renamed back after
                ' writing.
                ds.Tables.Add(dt.Copy())
                Using sw As New StringWriter()
                    ds.WriteXml(sw, XmlWriteMode.IgnoreSchema)
                    dt.TableName = originalTableName
                    Return sw.ToString()
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException("XML conversion error: " & ex.Message, ex)
        End Try
    End Function

    ' Convert DataTable to HTML table string
    Public Shared Function ToHtml(ByVal dt As DataTable, Optional ByVal tableCssClass As String = "") As String
        Try
            Dim sb As New StringBuilder()
            ' Column names become the header row and each DataRow becomes one body row. Values use
            ' ToString, so dates and numbers follow the current culture, and NULL becomes an empty
            ' cell.
            sb.Append("<table")
            ' The class attribute is written only for a non-blank class name.
            If Not String.IsNullOrWhiteSpace(tableCssClass) Then sb.Append(" class=""" & HttpEncode(tableCssClass) & """")
            sb.Append(">")
            sb.Append("<thead><tr>")
            For Each dc As DataColumn In dt.Columns
                sb.Append("<th>" & HttpEncode(dc.ColumnName) & "</th>")
            Next
            sb.Append("</tr></thead>")
            sb.Append("<tbody>")
            For Each dr As DataRow In dt.Rows
                sb.Append("<tr>")
                For Each dc As DataColumn In dt.Columns
                    Dim val As String = If(dr(dc) Is DBNull.Value, "", dr(dc).ToString())
                    sb.Append("<td>" & HttpEncode(val) & "</td>")
                Next
                sb.Append("</tr>")
            Next
            sb.Append("</tbody>")
            sb.Append("</table>")
            Return sb.ToString()
        Catch ex As Exception
            Throw New ApplicationException("HTML conversion error: " & ex.Message, ex)
        End Try
    End Function

    ' Simple HTML encode for text values
    Private Shared Function HttpEncode(ByVal value As String) As String
        ' Blank input returns "". The ampersand is replaced first; otherwise the & in entities
        ' produced by later replacements would be encoded again, e.g. "<" would end up as
        ' "&amp;lt;" instead of "&lt;". Quotes are encoded too, so a value cannot end the class
        ' attribute early.
        If String.IsNullOrEmpty(value) Then Return ""
        Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&#39;")
    End Function

End Class
