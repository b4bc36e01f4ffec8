Imports System.Text.RegularExpressions

''' <summary>
''' SqlBulkCopy: the batch that asks for the destination's columns, "insert bulk", and the BULK LOAD
''' message of COLMETADATA and ROW tokens, whose rows go into the table.
''' </summary>
Partial Public Class Session

    Private Const Ci As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    ''' <summary>
    ''' Answers SqlBulkCopy's own statements: the columns of the destination (@@trancount, its
    ''' columns under FMTONLY, sp_tablecollations_100) and "insert bulk". False for any other batch.
    ''' </summary>
    Private Function RunBulkStatement(sql As String, w As TdsWriter) As Boolean
        Dim m = Regex.Match(sql, "^\s*select @@trancount;\s*SET FMTONLY ON select \* from (.+?)\s+SET FMTONLY OFF\s*(exec\s.*)?$", Ci)
        If m.Success Then
            Dim table = TableName(m.Groups(1).Value)
            Dim trancount As New ColumnInfo With {.Name = "", .Kind = SqlKind.Int}
            ' @@trancount is answered with 0 or 1, depending on whether a transaction is open,
            ' whereas SQL Server reports the nesting depth, which can exceed 1.
            WriteResult(New List(Of ColumnInfo) From {trancount}, New List(Of Object()) From {New Object() {If(InTransaction(), 1L, 0L)}}, w)
            w.Done(TdsWriter.TokenDone, TdsWriter.DoneCount, &HC1, 1)
            Dim text As New SqlText($"SELECT * FROM [{table}] LIMIT 0")
            Dim names As New QueryResult()
            Execute(text, text.Masked, NewVariables(), Nothing, names)
            WriteResult(names.Columns, names.Rows, w)
            w.Done(TdsWriter.TokenDone, 0, &HC1, 0)
            If m.Groups(2).Success Then
                Dim collations = {New ColumnInfo With {.Name = "colid", .Kind = SqlKind.Int}, New ColumnInfo With {.Name = "name", .Kind = SqlKind.NVarChar},
                                  New ColumnInfo With {.Name = "tds_collation_100", .Kind = SqlKind.VarBinary}, New ColumnInfo With {.Name = "collation_name", .Kind = SqlKind.NVarChar}}.ToList()
                ' collation_name is always NULL, and a collation is given only for nvarchar
                ' columns, whereas SQL Server's sp_tablecollations_100 names a collation for every
                ' character column.
                Dim rows = names.Columns.Select(Function(c, i) New Object() {CLng(i + 1), c.Name, If(c.Kind = SqlKind.NVarChar, ColumnInfo.Collation, Nothing), DBNull.Value}).ToList()
                WriteResult(collations, rows, w)
                w.Done(TdsWriter.TokenDoneInProc, TdsWriter.DoneCount, &HC1, rows.Count)
                w.ReturnStatus(0)
                w.Done(TdsWriter.TokenDoneProc, 0, 0, 0)
            End If
            Return True
        End If
        ' Only the table name is read from "insert bulk"; the column list and WITH hints that SQL
        ' Server honours are ignored.
        m = Regex.Match(sql, "^\s*insert bulk\s+(\S+)", Ci)
        If m.Success Then
            _bulkTable = TableName(m.Groups(1).Value)
            w.Done(TdsWriter.TokenDone, 0, 0, 0)
            Return True
        End If
        Return False
    End Function

    Private _bulkTable As String

    Private Shared Function TableName(name As String) As String
        ' Database and schema parts are dropped, so tables with the same name in different schemas
        ' are one table here, unlike SQL Server.
        Dim parts = name.Split("."c).Select(Function(p) p.Trim().Trim("["c, "]"c)).Where(Function(p) p <> "").ToArray()
        Return parts.Last()
    End Function

    ''' <summary>Inserts the rows of a BULK LOAD message into the table that "insert bulk" named.</summary>
    Private Function BulkLoad(data As Byte(), status As Byte) As Byte()
        Dim w = Response(status)
        Guarded(w, TdsWriter.TokenDone, "",
                Sub()
                    Dim r As New TdsReader(data)
                    If r.U8() <> &H81 Then Throw New SqlError(4804, "A bulk load starts with COLMETADATA.")
                    Dim count = r.U16()
                    Dim types As New List(Of WireType), names As New List(Of String)
                    For i = 1 To count
                        r.I32() : r.U16()
                        types.Add(ColumnInfo.ReadTypeInfo(r))
                        names.Add(r.BVarChar())
                    Next
                    Dim rows = 0
                    Using cmd = Db.CreateCommand()
                        cmd.CommandTimeout = 1
                        cmd.CommandText = $"INSERT INTO [{_bulkTable}] ({String.Join(", ", names.Select(Function(n) "[" & n & "]"))}) VALUES ({String.Join(", ", names.Select(Function(n, i) "$p" & i))})"
                        While Not r.AtEnd AndAlso r.Data(r.Position) = &HD1
                            r.U8()
                            cmd.Parameters.Clear()
                            For i = 0 To count - 1
                                cmd.Parameters.AddWithValue("$p" & i, ColumnInfo.ToSqlite(ColumnInfo.ReadValue(r, types(i))))
                            Next
                            rows += cmd.ExecuteNonQuery()
                        End While
                    End Using
                    w.Done(TdsWriter.TokenDone, TdsWriter.DoneCount, &HC3, rows)
                End Sub)
        Return w.EndMessage()
    End Function

End Class
