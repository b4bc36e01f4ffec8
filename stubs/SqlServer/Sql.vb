Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' The T-SQL that the library and its tests send, made SQLite's and run on the session's
''' connection, with its results written as TDS tokens.
''' </summary>
Partial Public Class Session

#Region "Masking: literals and bracketed names out of the way of the rewrites"

    ''' <summary>
    ''' SQL with its string literals (marked \x01n\x01) and bracketed names (\x02n\x02) taken out,
    ''' and its comments dropped, so that rewrites never touch them.
    ''' </summary>
    Friend Class SqlText
        Public ReadOnly Parts As New List(Of String)
        Public ReadOnly Masked As String

        Public Sub New(sql As String)
            Dim sb As New StringBuilder()
            Dim i = 0
            While i < sql.Length
                Dim c = sql(i)
                Dim nextChar = If(i + 1 < sql.Length, sql(i + 1), ControlChars.NullChar)
                Dim wordBefore = i > 0 AndAlso (Char.IsLetterOrDigit(sql(i - 1)) OrElse sql(i - 1) = "_"c)
                If c = "'"c OrElse (Char.ToUpperInvariant(c) = "N"c AndAlso nextChar = "'"c AndAlso Not wordBefore) Then
                    Dim start = If(c = "'"c, i, i + 1)
                    Dim j = start + 1
                    While j < sql.Length
                        If sql(j) = "'"c Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 1 Else Exit While
                        End If
                        j += 1
                    End While
                    sb.Append(Mark(1, sql.Substring(start, Math.Min(j, sql.Length - 1) - start + 1)))
                    i = j + 1
                ElseIf c = "["c Then
                    Dim j = sql.IndexOf("]"c, i)
                    If j < 0 Then j = sql.Length - 1
                    Dim name = sql.Substring(i, j - i + 1)
                    i = j + 1
                    If name.Equals("[dbo]", StringComparison.OrdinalIgnoreCase) AndAlso i < sql.Length AndAlso sql(i) = "."c Then
                        i += 1
                    Else
                        sb.Append(Mark(2, name))
                    End If
                ElseIf c = "-"c AndAlso nextChar = "-"c Then
                    While i < sql.Length AndAlso sql(i) <> ControlChars.Lf
                        i += 1
                    End While
                ElseIf c = "/"c AndAlso nextChar = "*"c Then
                    Dim j = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    i = If(j < 0, sql.Length, j + 2)
                    sb.Append(" "c)
                Else
                    sb.Append(c)
                    i += 1
                End If
            End While
            Masked = sb.ToString()
        End Sub

        Private Function Mark(kind As Integer, text As String) As String
            Parts.Add(text)
            Return ChrW(kind) & (Parts.Count - 1).ToString() & ChrW(kind)
        End Function

        Public Function Unmask(s As String) As String
            Return Regex.Replace(s, "[\x01\x02](\d+)[\x01\x02]", Function(m) Parts(CInt(m.Groups(1).Value)))
        End Function

        ''' <summary>The text of a marked string literal, without its quotes.</summary>
        Public Function Literal(marker As String) As String
            Dim s = Parts(CInt(marker.Trim(ChrW(1))))
            Return s.Substring(1, s.Length - 2).Replace("''", "'")
        End Function
    End Class

#End Region

#Region "Batches and statements"

    ''' <summary>Runs each statement of a batch, each ending in its DONE token.</summary>
    Private Sub RunBatch(sql As String, vars As Dictionary(Of String, Object), w As TdsWriter, doneToken As Integer)
        Dim text As New SqlText(sql)
        If Regex.IsMatch(text.Masked, "^\s*(CREATE(\s+OR\s+ALTER)?|ALTER)\s+(PROC(EDURE)?|FUNCTION)\b", RegexOptions.IgnoreCase) Then
            CreateProcedure(text)
            w.Done(doneToken, 0, 0, 0)
            Return
        End If
        RunStatements(text, text.Masked, vars, w, doneToken)
    End Sub

    ''' <summary>Runs the statements of masked text in turn; a RETURN ends them with its status.</summary>
    Private Function RunStatements(text As SqlText, masked As String, vars As Dictionary(Of String, Object), w As TdsWriter, doneToken As Integer) As Integer?
        For Each statement In SplitStatements(masked)
            If statement.Trim() = "" Then Continue For
            Dim returned = RunStatement(text, statement.Trim(), vars, w, doneToken)
            If returned.HasValue Then Return returned
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The statements of masked text. T-SQL needs no semicolons: a statement also ends where a line
    ''' outside parentheses starts with a word that starts a statement.
    ''' </summary>
    Private Shared Function SplitStatements(masked As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim start = 0, depth = 0
        For i = 0 To masked.Length - 1
            Select Case masked(i)
                Case "("c : depth += 1
                Case ")"c : depth -= 1
                Case ";"c, ControlChars.Lf
                    If masked(i) = ";"c OrElse (depth = 0 AndAlso StartsStatement(masked.Substring(start, i - start), masked.Substring(i + 1))) Then
                        statements.Add(masked.Substring(start, i - start))
                        start = i + 1
                    End If
            End Select
        Next
        statements.Add(masked.Substring(start))
        Return statements
    End Function

    Private Shared ReadOnly StatementWords As String() = {"DECLARE", "SET", "SELECT", "INSERT", "UPDATE", "DELETE", "EXEC", "EXECUTE", "RETURN"}

    ''' <summary>
    ''' True where the next line starts a new statement: it begins with a word that starts one, and
    ''' the word does not go on with the statement before it (SET after an UPDATE with no SET yet;
    ''' SELECT after an INSERT or WITH with no VALUES or SELECT yet, or after UNION, EXCEPT or INTERSECT).
    ''' </summary>
    Private Shared Function StartsStatement(before As String, nextLine As String) As Boolean
        Dim word = Regex.Match(nextLine, "^[ \t\r]*(\w+)").Groups(1).Value.ToUpperInvariant()
        If Not StatementWords.Contains(word) Then Return False
        Dim outer = OuterLevel(before)
        Dim opts = RegexOptions.IgnoreCase
        If word = "SET" Then Return Not (Regex.IsMatch(outer, "^\s*UPDATE\b", opts) AndAlso Not Regex.IsMatch(outer, "\bSET\b", opts))
        If word = "SELECT" Then
            If Regex.IsMatch(outer, "\b(UNION(\s+ALL)?|EXCEPT|INTERSECT)\s*$", opts) Then Return False
            Return Not (Regex.IsMatch(outer, "^\s*(INSERT|WITH)\b", opts) AndAlso Not Regex.IsMatch(outer, "\b(VALUES|SELECT)\b", opts))
        End If
        Return True
    End Function

    ''' <summary>Text with its parenthesised parts blanked out, innermost first, so that only its outer level is seen.</summary>
    Private Shared Function OuterLevel(s As String) As String
        Dim previous As String
        Do
            previous = s
            s = Regex.Replace(s, "\([^()]*\)", Function(x) New String(" "c, x.Length))
        Loop While s <> previous
        Return s
    End Function

    ''' <summary>Runs one statement; returns the status of a RETURN, else Nothing.</summary>
    Private Function RunStatement(text As SqlText, statement As String, vars As Dictionary(Of String, Object), w As TdsWriter, doneToken As Integer) As Integer?
        Dim m = Regex.Match(statement, "^SET\s+NOCOUNT\s+(ON|OFF)$", RegexOptions.IgnoreCase)
        If m.Success Then
            NoCount = m.Groups(1).Value.Equals("ON", StringComparison.OrdinalIgnoreCase)
            Return Nothing
        End If
        Dim returned As Integer? = Nothing
        If RunProcedureStatement(text, statement, vars, w, doneToken, returned) OrElse RunForClause(text, statement, vars, w, doneToken) Then Return returned
        Dim keyword = Regex.Match(statement, "^\w+").Value.ToUpperInvariant()
        Dim curCmd = If(keyword = "SELECT", &HC1, If(keyword = "INSERT", &HC3, If(keyword = "UPDATE", &HC5, If(keyword = "DELETE", &HC4, 0))))
        Dim rows = Execute(text, Translate(statement), vars, w)
        If curCmd = &HC3 AndAlso rows > 0 Then
            ScopeIdentity = SQLitePCL.raw.sqlite3_last_insert_rowid(Db.Handle)
            LastIdentity = ScopeIdentity
        End If
        Dim status = If(curCmd <> 0 AndAlso Not NoCount, TdsWriter.DoneCount, 0)
        w.Done(doneToken, status, curCmd, rows)
        Return Nothing
    End Function

    ''' <summary>T-SQL made SQLite's, on masked text.</summary>
    Private Function Translate(s As String) As String
        Dim opts = RegexOptions.IgnoreCase
        s = Regex.Replace(s, "\bdbo\.", "", opts)
        s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", opts)
        s = Regex.Replace(s, "@@IDENTITY\b", "LAST_IDENTITY()", opts)
        s = Regex.Replace(s, "\(\s*MAX\s*\)", "(-1)", opts)
        ' A case-sensitive collation compares as SQLite's BINARY, a case-insensitive one as NOCASE.
        s = Regex.Replace(s, "\bCOLLATE\s+\w*_CS_\w*", "COLLATE BINARY", opts)
        s = Regex.Replace(s, "\bCOLLATE\s+\w*_CI_\w*", "COLLATE NOCASE", opts)
        ' String concatenation next to a string literal.
        s = Regex.Replace(s, "(\x01\d+\x01)\s*\+", "$1 ||")
        s = Regex.Replace(s, "\+\s*(\x01\d+\x01)", "|| $1")
        ' AVG of an int column is an int, cut towards zero, as SQL Server's is.
        Dim statement = s
        s = Regex.Replace(s, "\bAVG\s*\(\s*(?:\w+\.)?(\w+)\s*\)", Function(x) If(IsIntColumn(statement, x.Groups(1).Value), "CAST(" & x.Value & " AS INTEGER)", x.Value), opts)
        s = Regex.Replace(s, "\bOFFSET\s+(\S+)\s+ROWS?\s+FETCH\s+(?:NEXT|FIRST)\s+(\S+)\s+ROWS?\s+ONLY", "LIMIT $2 OFFSET $1", opts)
        Dim top = Regex.Match(s, "^(SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+|@\w+)\s*\)?", opts)
        If top.Success Then s = top.Groups(1).Value & s.Substring(top.Length) & " LIMIT " & top.Groups(2).Value
        Dim output = Regex.Match(s, "\bOUTPUT\s+(INSERTED\.\S+(?:\s*,\s*INSERTED\.\S+)*)", opts)
        If output.Success Then
            s = s.Remove(output.Index, output.Length) & " RETURNING " & Regex.Replace(output.Groups(1).Value, "INSERTED\.", "", opts)
        End If
        If Regex.IsMatch(s, "^CREATE\s+TABLE\b", opts) Then
            s = Regex.Replace(s, "\b(?:BIG)?INT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?\s+PRIMARY\s+KEY(\s+(?:NON)?CLUSTERED)?", "INTEGER PRIMARY KEY AUTOINCREMENT", opts)
            s = Regex.Replace(s, "\b(?:NON)?CLUSTERED\b", "", opts)
            s = Regex.Replace(s, "\bDEFAULT\s+(\w+\s*\(\s*\))", "DEFAULT ($1)", opts)
            ' Text and uniqueidentifier columns compare without regard to case, as under SQL Server's default collation.
            s = Regex.Replace(s, "\b(N?VARCHAR|N?CHAR|N?TEXT|UNIQUEIDENTIFIER|SYSNAME)\b(\s*\(\s*-?\d+\s*\))?", "$0 COLLATE NOCASE", opts)
        End If
        Return TranslateCatalog(s)
    End Function

    ''' <summary>True where a table that the statement reads declares the column as an integer type.</summary>
    Private Function IsIntColumn(statement As String, column As String) As Boolean
        For Each t In Regex.Matches(statement, "\b(?:FROM|JOIN)\s+(\w+)", RegexOptions.IgnoreCase).Cast(Of Match)()
            Using cmd = Db.CreateCommand()
                cmd.CommandText = "SELECT type FROM pragma_table_info($table) WHERE name = $column COLLATE NOCASE"
                cmd.Parameters.AddWithValue("$table", t.Groups(1).Value)
                cmd.Parameters.AddWithValue("$column", column)
                If Regex.IsMatch(If(TryCast(cmd.ExecuteScalar(), String), ""), "^\w*INT(EGER)?\b", RegexOptions.IgnoreCase) Then Return True
            End Using
        Next
        Return False
    End Function

    ''' <summary>
    ''' Runs one translated statement with the variables it names; a result set goes out as
    ''' COLMETADATA and ROW tokens, or into captured. Returns the rows it read or changed.
    ''' </summary>
    Private Function Execute(text As SqlText, statement As String, vars As Dictionary(Of String, Object), w As TdsWriter, Optional captured As QueryResult = Nothing) As Long
        _waitingSince = 0
        RefreshLiveViews(statement)
        Using cmd = Db.CreateCommand()
            cmd.CommandTimeout = 1
            For Each name In Regex.Matches(statement, "(?<![@\w])@\w+").Cast(Of Match)().Select(Function(x) x.Value).Distinct()
                If Not vars.ContainsKey(name) Then Throw New SqlError(137, $"Must declare the scalar variable ""{name}"".")
                cmd.Parameters.AddWithValue(name, ColumnInfo.ToSqlite(vars(name)))
            Next
            cmd.CommandText = text.Unmask(statement)
            Dim rows As New List(Of Object())
            Dim changed As Integer
            Using reader = cmd.ExecuteReader()
                If reader.FieldCount > 0 Then
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        rows.Add(values)
                    End While
                    Dim columns = Describe(reader, rows)
                    If captured Is Nothing Then
                        WriteResult(columns, rows, w)
                    Else
                        captured.Columns = columns
                        captured.Rows = rows
                    End If
                End If
                reader.Close()
                changed = reader.RecordsAffected
            End Using
            Return If(Regex.IsMatch(statement, "^SELECT\b", RegexOptions.IgnoreCase), rows.Count, Math.Max(changed, rows.Count))
        End Using
    End Function

    ''' <summary>The columns of a result: from their declared types, else from their values.</summary>
    Private Function Describe(reader As SqliteDataReader, rows As List(Of Object())) As List(Of ColumnInfo)
        Dim columns As New List(Of ColumnInfo)
        For i = 0 To reader.FieldCount - 1
            Dim ordinal = i
            Dim values = rows.Select(Function(r) r(ordinal))
            Dim c = ColumnInfo.FromDeclared(reader.GetName(i), reader.GetDataTypeName(i))
            If c IsNot Nothing AndAlso c.Kind = SqlKind.Decimal Then c.Scale = DeclaredScale(reader, i)
            If c Is Nothing Then c = ColumnInfo.FromValues(reader.GetName(i), values) Else c.FitTo(values)
            columns.Add(c)
        Next
        Return columns
    End Function

    ''' <summary>The scale s of a column declared DECIMAL(p,s), which SQLite keeps only in the table's definition.</summary>
    Private Function DeclaredScale(reader As SqliteDataReader, ordinal As Integer) As Integer
        Dim column = reader.GetSchemaTable().Rows(ordinal)
        If column("BaseTableName") Is DBNull.Value Then Return 0
        Using cmd = Db.CreateCommand()
            cmd.CommandText = "SELECT type FROM pragma_table_info($table) WHERE name = $column"
            cmd.Parameters.AddWithValue("$table", column("BaseTableName"))
            cmd.Parameters.AddWithValue("$column", column("BaseColumnName"))
            Dim m = Regex.Match(If(TryCast(cmd.ExecuteScalar(), String), ""), ",\s*(\d+)\s*\)")
            Return If(m.Success, Integer.Parse(m.Groups(1).Value), 0)
        End Using
    End Function

    ''' <summary>A result set kept instead of sent.</summary>
    Private Class QueryResult
        Public Columns As New List(Of ColumnInfo)
        Public Rows As New List(Of Object())
    End Class

    Private Shared Sub WriteResult(columns As List(Of ColumnInfo), rows As List(Of Object()), w As TdsWriter)
        w.U8(&H81) : w.U16(columns.Count)
        For Each c In columns
            ' UserType, then Flags: nullable (SqlClient reads a value of a column not flagged nullable
            ' as the fixed-length type) and updateable, as a table's column is.
            w.I32(0) : w.U16(9)
            c.WriteTypeInfo(w)
            w.BVarChar(c.Name)
        Next
        For Each row In rows
            w.U8(&HD1)
            For i = 0 To columns.Count - 1
                columns(i).WriteValue(w, columns(i).Convert(row(i)))
            Next
        Next
    End Sub

#End Region

End Class
