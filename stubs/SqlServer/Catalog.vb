Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' What the library asks the server about itself: INFORMATION_SCHEMA and sys views (temporary
''' views over SQLite's schema, and tables filled from the stand-in's live sessions), the server
''' functions, and SELECT ... FOR JSON PATH / FOR XML PATH.
''' </summary>
Partial Public Class Session

    Private Sub RegisterServerFunctions(conn As SqliteConnection)
        ' DB_NAME and SUSER_SNAME take no argument here, so a call with a database id or login sid
        ' fails, though SQL Server accepts one.
        conn.CreateFunction("DB_NAME", Function() Database, isDeterministic:=False)
        conn.CreateFunction("SUSER_SNAME", Function() UserName, isDeterministic:=False)
        conn.CreateFunction("SERVERNAME", Function() Environment.MachineName, isDeterministic:=False)
        conn.CreateFunction("SERVERVERSION", Function() "SQL Server stand-in (stubs/SqlServer) on SQLite " & conn.ServerVersion, isDeterministic:=False)
        conn.CreateFunction("DATA_TYPE_NAME", Function(declared As String) DataTypeName(declared))
        conn.CreateFunction("CHAR_LENGTH", Function(declared As String) CharLength(declared))
        conn.CreateFunction("ROUTINE_TYPE", Function(definition As String) If(Regex.IsMatch(definition, "^\s*(CREATE(\s+OR\s+ALTER)?|ALTER)\s+FUNCTION\b", RegexOptions.IgnoreCase), "FUNCTION", "PROCEDURE"))
        ' An object's id is its kind and name: U:table, V:view, P:procedure, PK:table, F:table:n.
        conn.CreateFunction("OBJECT_ID", Function(name As String) ObjectId(conn, name), isDeterministic:=False)
        ' Ids are strings such as U:Orders, not the integers SQL Server returns. For a key, the
        ' part after the kind is the table name, so OBJECT_NAME of a primary or foreign key gives
        ' its table, whereas SQL Server gives the constraint's name.
        conn.CreateFunction("OBJECT_NAME", Function(id As String) If(id Is Nothing, Nothing, id.Split(":"c)(1).ToString()))
        conn.CreateFunction("OBJECTPROPERTY", Function(id As String, prop As String) As Object
                                                  If id Is Nothing Then Return Nothing
                                                  Dim kind = id.Split(":"c)(0)
                                                  Select Case prop.ToUpperInvariant()
                                                      Case "ISPRIMARYKEY" : Return If(kind = "PK", 1L, 0L)
                                                      Case "ISFOREIGNKEY" : Return If(kind = "F", 1L, 0L)
                                                      Case "ISTABLE", "ISUSERTABLE" : Return If(kind = "U", 1L, 0L)
                                                      Case "ISVIEW" : Return If(kind = "V", 1L, 0L)
                                                      Case "ISPROCEDURE" : Return If(kind = "P", 1L, 0L)
                                                      Case Else : Return Nothing
                                                  End Select
                                              End Function)
        Const UserTables = "m.type IN ('table','view') AND m.name NOT LIKE 'sqlite!_%' ESCAPE '!' AND m.name NOT LIKE '!_!_%' ESCAPE '!'"
        Using cmd = conn.CreateCommand()
            ' Every schema is reported as dbo. Primary keys are named PK_ plus the table, and
            ' foreign keys FK_ plus the table and a number, rather than their declared names.
            ' Identity columns are only AUTOINCREMENT integer keys.
            cmd.CommandText = $"
CREATE TEMP VIEW INFORMATION_SCHEMA_TABLES AS SELECT 'dbo' AS TABLE_SCHEMA, m.name COLLATE NOCASE AS TABLE_NAME,
  CASE m.type WHEN 'table' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE FROM main.sqlite_master m WHERE {UserTables};
CREATE TEMP VIEW INFORMATION_SCHEMA_VIEWS AS SELECT 'dbo' AS TABLE_SCHEMA, m.name AS TABLE_NAME, m.sql AS VIEW_DEFINITION
  FROM main.sqlite_master m WHERE m.type = 'view';
CREATE TEMP VIEW INFORMATION_SCHEMA_COLUMNS AS SELECT 'dbo' AS TABLE_SCHEMA, m.name COLLATE NOCASE AS TABLE_NAME, c.name COLLATE NOCASE AS COLUMN_NAME,
  c.cid + 1 AS ORDINAL_POSITION, c.dflt_value AS COLUMN_DEFAULT, CASE WHEN c.""notnull"" OR c.pk > 0 THEN 'NO' ELSE 'YES' END AS IS_NULLABLE,
  DATA_TYPE_NAME(c.type) AS DATA_TYPE, CHAR_LENGTH(c.type) AS CHARACTER_MAXIMUM_LENGTH
  FROM main.sqlite_master m JOIN pragma_table_info(m.name) c WHERE {UserTables};
CREATE TEMP VIEW INFORMATION_SCHEMA_ROUTINES AS SELECT 'dbo' AS ROUTINE_SCHEMA, name COLLATE NOCASE AS ROUTINE_NAME, ROUTINE_TYPE(definition) AS ROUTINE_TYPE,
  definition AS ROUTINE_DEFINITION FROM main.__procedures;
CREATE TEMP VIEW INFORMATION_SCHEMA_KEY_COLUMN_USAGE AS
  SELECT 'dbo' AS CONSTRAINT_SCHEMA, 'PK_' || m.name AS CONSTRAINT_NAME, 'dbo' AS TABLE_SCHEMA, m.name COLLATE NOCASE AS TABLE_NAME, c.name AS COLUMN_NAME, c.pk AS ORDINAL_POSITION
  FROM main.sqlite_master m JOIN pragma_table_info(m.name) c WHERE m.type = 'table' AND c.pk > 0 AND {UserTables}
  UNION ALL
  SELECT 'dbo', 'FK_' || m.name || '_' || f.id, 'dbo', m.name, f.""from"", f.seq + 1
  FROM main.sqlite_master m JOIN pragma_foreign_key_list(m.name) f WHERE m.type = 'table' AND {UserTables};
CREATE TEMP VIEW SYS_IDENTITY_COLUMNS AS SELECT 'U:' || m.name AS object_id, c.name AS name
  FROM main.sqlite_master m JOIN pragma_table_info(m.name) c WHERE m.type = 'table' AND c.pk = 1 AND m.sql LIKE '%AUTOINCREMENT%';
CREATE TEMP TABLE SYS_DM_EXEC_SESSIONS (session_id INT, login_name NVARCHAR(128), host_name NVARCHAR(128), program_name NVARCHAR(128), status NVARCHAR(30), is_user_process BIT);
CREATE TEMP TABLE SYS_DM_EXEC_REQUESTS (session_id INT, blocking_session_id INT, wait_type NVARCHAR(60), wait_time INT, wait_resource NVARCHAR(256));"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>SQL Server's name of a declared type: NVARCHAR(50) is nvarchar, INTEGER (an identity) is int.</summary>
    Private Shared Function DataTypeName(declared As String) As String
        Dim name = Regex.Match(If(declared, ""), "^\s*(\w+)").Groups(1).Value.ToLowerInvariant()
        Return If(name = "integer", "int", name)
    End Function

    ''' <summary>The declared length of a character type, -1 for (max); NULL for other types.</summary>
    Private Shared Function CharLength(declared As String) As Object
        Dim m = Regex.Match(If(declared, ""), "^\s*(\w*(?:CHAR|TEXT)\w*)\s*(?:\(\s*(-?\d+)\s*\))?", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        ' TEXT-like types without a length report -1, which SQL Server gives only for (max) types;
        ' SQL Server reports a fixed large length for text and ntext.
        Return If(m.Groups(2).Success, Long.Parse(m.Groups(2).Value), If(m.Groups(1).Value.ToUpperInvariant().Contains("TEXT"), -1L, 1L))
    End Function

    Private Shared Function ObjectId(conn As SqliteConnection, name As String) As String
        If name Is Nothing Then Return Nothing
        ' Only a dbo prefix is removed, so a name qualified with another schema or a database
        ' finds nothing.
        name = Regex.Replace(name.Replace("[", "").Replace("]", ""), "^dbo\.", "", RegexOptions.IgnoreCase)
        Using cmd = conn.CreateCommand()
            cmd.Parameters.AddWithValue("$name", name)
            cmd.CommandText = "SELECT CASE type WHEN 'table' THEN 'U:' ELSE 'V:' END || name FROM main.sqlite_master WHERE type IN ('table','view') AND name = $name COLLATE NOCASE
UNION ALL SELECT 'P:' || name FROM main.__procedures WHERE name = $name
UNION ALL SELECT constraint_id FROM (SELECT 'PK:' || TABLE_NAME AS constraint_id, CONSTRAINT_NAME FROM INFORMATION_SCHEMA_KEY_COLUMN_USAGE WHERE CONSTRAINT_NAME LIKE 'PK!_%' ESCAPE '!'
    UNION ALL SELECT 'F:' || TABLE_NAME || ':' || substr(CONSTRAINT_NAME, length(TABLE_NAME) + 5), CONSTRAINT_NAME FROM INFORMATION_SCHEMA_KEY_COLUMN_USAGE WHERE CONSTRAINT_NAME LIKE 'FK!_%' ESCAPE '!')
  WHERE CONSTRAINT_NAME = $name COLLATE NOCASE"
            Return TryCast(cmd.ExecuteScalar(), String)
        End Using
    End Function

    Private Function TranslateCatalog(s As String) As String
        s = Regex.Replace(s, "\bINFORMATION_SCHEMA\.(\w+)", "INFORMATION_SCHEMA_$1", RegexOptions.IgnoreCase)
        ' Only the sys views created in RegisterServerFunctions exist, so any other sys view, such
        ' as sys.tables, fails as an unknown table.
        s = Regex.Replace(s, "\bsys\.(\w+)", "SYS_$1", RegexOptions.IgnoreCase)
        ' Object names compare without regard to case.
        s = Regex.Replace(s, "\bOBJECT_NAME\s*\(([^()]*)\)", "(OBJECT_NAME($1) COLLATE NOCASE)", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "@@VERSION\b", "SERVERVERSION()", RegexOptions.IgnoreCase)
        Return Regex.Replace(s, "@@SERVERNAME\b", "SERVERNAME()", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>Fills sys.dm_exec_sessions and sys.dm_exec_requests from the live sessions when a statement reads them.</summary>
    Private Sub RefreshLiveViews(statement As String)
        If statement.IndexOf("SYS_DM_EXEC_", StringComparison.OrdinalIgnoreCase) < 0 Then Return
        Using cmd = Db.CreateCommand()
            cmd.CommandText = "DELETE FROM temp.SYS_DM_EXEC_SESSIONS; DELETE FROM temp.SYS_DM_EXEC_REQUESTS"
            cmd.ExecuteNonQuery()
            For Each s In Sessions.Values.ToList()
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("$id", s.Id)
                cmd.Parameters.AddWithValue("$login", s.UserName)
                cmd.Parameters.AddWithValue("$host", s.HostName)
                cmd.Parameters.AddWithValue("$program", s.ProgramName)
                cmd.Parameters.AddWithValue("$status", If(s.Running, "running", "sleeping"))
                cmd.CommandText = "INSERT INTO temp.SYS_DM_EXEC_SESSIONS VALUES ($id, $login, $host, $program, $status, 1)"
                cmd.ExecuteNonQuery()
                If s.Running Then
                    ' A request that waits for a lock is blocked by the session whose open transaction holds it.
                    Dim since = s._waitingSince
                    ' The blocker is the first other session with any open transaction, not
                    ' necessarily the one holding the lock. The wait type is always LCK_M_X,
                    ' whatever lock is awaited, unlike SQL Server.
                    Dim blocker = If(since = 0, Nothing, Sessions.Values.FirstOrDefault(Function(o) o IsNot s AndAlso o._transaction <> 0))
                    cmd.Parameters.AddWithValue("$blocking", If(blocker Is Nothing, 0, blocker.Id))
                    cmd.Parameters.AddWithValue("$type", If(blocker Is Nothing, DBNull.Value, "LCK_M_X"))
                    cmd.Parameters.AddWithValue("$time", If(blocker Is Nothing, 0L, (Date.UtcNow.Ticks - since) \ TimeSpan.TicksPerMillisecond))
                    cmd.CommandText = "INSERT INTO temp.SYS_DM_EXEC_REQUESTS VALUES ($id, $blocking, $type, $time, '')"
                    cmd.ExecuteNonQuery()
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' SELECT ... FOR JSON PATH or AUTO [, ROOT('name')] [, WITHOUT_ARRAY_WRAPPER] [, INCLUDE_NULL_VALUES]
    ''' and FOR XML PATH[('row')], RAW[('row')] or AUTO [, ROOT('name')] [, ELEMENTS]: the rows as one
    ''' JSON array of objects, or as one XML element a row, in one column, cut into rows of 2,033
    ''' characters as SQL Server sends output longer than that. PATH and ELEMENTS
    ''' give a child element a column, RAW and AUTO an attribute; AUTO, on one table, names the rows
    ''' after the table or its alias. NULL columns are left out, as SQL Server leaves them out. Any other
    ''' mode or option is refused.
    ''' </summary>
    Private Function RunForClause(text As SqlText, statement As String, vars As Dictionary(Of String, Object), w As TdsWriter, doneToken As Integer) As Boolean
        Dim m = Regex.Match(statement, "\s+FOR\s+(JSON|XML)\s+(\w+)\s*(?:\(\s*(\x01\d+\x01)\s*\))?(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return False
        Dim isJson = m.Groups(1).Value.Equals("JSON", StringComparison.OrdinalIgnoreCase)
        Dim refuse = Function(what As String) New SqlError(102, $"Incorrect syntax near '{what}': the stand-in takes no FOR {m.Groups(1).Value.ToUpperInvariant()} {what}.")
        Dim mode = m.Groups(2).Value.ToUpperInvariant()
        If Not If(isJson, {"PATH", "AUTO"}, {"PATH", "RAW", "AUTO"}).Contains(mode) Then Throw refuse(m.Groups(2).Value)
        Dim query = statement.Substring(0, m.Index)
        If mode = "AUTO" AndAlso Regex.IsMatch(OuterLevel(query), "\bJOIN\b", RegexOptions.IgnoreCase) Then Throw refuse("AUTO over a join")
        Dim root As String = Nothing, elements = mode = "PATH", withoutArray = False, includeNulls = False
        For Each part In SplitTopLevel(Regex.Replace(m.Groups(4).Value, "^\s*,", ""))
            Dim o = Regex.Match(part.Trim(), "^(\w+)\s*(?:\(\s*(\x01\d+\x01)\s*\))?$")
            Dim name = o.Groups(1).Value.ToUpperInvariant()
            If Not o.Success OrElse Not If(isJson, {"ROOT", "WITHOUT_ARRAY_WRAPPER", "INCLUDE_NULL_VALUES"}, {"ROOT", "ELEMENTS"}).Contains(name) Then Throw refuse(text.Unmask(part.Trim()))
            If name = "ROOT" Then root = If(o.Groups(2).Success, text.Literal(o.Groups(2).Value), "root")
            elements = elements OrElse name = "ELEMENTS"
            withoutArray = withoutArray OrElse name = "WITHOUT_ARRAY_WRAPPER"
            includeNulls = includeNulls OrElse name = "INCLUDE_NULL_VALUES"
        Next
        Dim result As New QueryResult()
        Execute(text, Translate(query), vars, Nothing, result)
        Dim rows = result.Rows.Select(Function(r) result.Columns.Select(Function(c, i) (c.Name, c.Convert(r(i)))).Where(Function(x) includeNulls OrElse x.Item2 IsNot DBNull.Value).ToList()).ToList()
        Dim output As String
        If isJson Then
            ' Column names go out verbatim as keys, so a dotted alias such as a.b, which SQL
            ' Server's FOR JSON PATH nests, stays one flat key.
            output = String.Join(",", rows.Select(Function(r) "{" & String.Join(",", r.Select(Function(x) JsonString(x.Name) & ":" & JsonValue(x.Item2))) & "}"))
            If Not withoutArray Then output = "[" & output & "]"
            If root IsNot Nothing Then output = "{" & JsonString(root) & ":" & output & "}"
        Else
            Dim rowName = If(m.Groups(3).Success, text.Literal(m.Groups(3).Value), "row")
            If mode = "AUTO" Then
                Dim from = Regex.Match(OuterLevel(query), "\bFROM\s+(\x02\d+\x02|[\w.]+)(?:\s+(?:AS\s+)?(?!(?:WHERE|GROUP|HAVING|ORDER|UNION|EXCEPT|INTERSECT|OPTION)\b)(\w+))?", RegexOptions.IgnoreCase)
                rowName = If(from.Groups(2).Success, from.Groups(2).Value, text.Unmask(from.Groups(1).Value).Trim("["c, "]"c))
            End If
            Dim sb As New StringBuilder()
            For Each r In rows
                If Not elements Then
                    sb.Append("<" & rowName & String.Concat(r.Select(Function(x) " " & x.Name & "=""" & XmlEscape(XmlText(x.Item2)).Replace("""", "&quot;") & """")) & "/>")
                    Continue For
                End If
                sb.Append(If(rowName = "", "", "<" & rowName & ">"))
                For Each x In r
                    ' Column names are written verbatim as element names, so aliases such as @id
                    ' or a/b, which SQL Server's FOR XML PATH turns into attributes or nesting,
                    ' are not mapped.
                    sb.Append("<" & x.Name & ">" & XmlEscape(XmlText(x.Item2)) & "</" & x.Name & ">")
                Next
                sb.Append(If(rowName = "", "", "</" & rowName & ">"))
            Next
            output = If(root Is Nothing, sb.ToString(), "<" & root & ">" & sb.ToString() & "</" & root & ">")
        End If
        Dim column As New ColumnInfo With {.Name = If(isJson, "JSON", "XML") & "_F52E2B61-18A1-11d1-B105-00805F49916B", .Kind = SqlKind.NVarChar}
        Dim chunks = Enumerable.Range(0, Math.Max(1, (output.Length + 2032) \ 2033)).Select(Function(i) New Object() {output.Substring(i * 2033, Math.Min(2033, output.Length - i * 2033))}).ToList()
        WriteResult(New List(Of ColumnInfo) From {column}, chunks, w)
        w.Done(doneToken, If(NoCount, 0, TdsWriter.DoneCount), &HC1, 1)
        Return True
    End Function

    Private Shared Function JsonString(s As String) As String
        Dim sb As New StringBuilder("""")
        For Each c In s
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case ControlChars.Lf : sb.Append("\n")
                Case ControlChars.Cr : sb.Append("\r")
                Case ControlChars.Tab : sb.Append("\t")
                Case Else
                    If c < " "c Then sb.Append("\u" & AscW(c).ToString("x4")) Else sb.Append(c)
            End Select
        Next
        Return sb.Append(""""c).ToString()
    End Function

    Private Shared Function JsonValue(v As Object) As String
        If v Is DBNull.Value Then Return "null"
        If TypeOf v Is Boolean Then Return If(CBool(v), "true", "false")
        If TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal Then Return Convert.ToString(v, CultureInfo.InvariantCulture)
        Return JsonString(XmlText(v))
    End Function

    ''' <summary>A value as SQL Server writes it into FOR JSON and FOR XML text.</summary>
    Private Shared Function XmlText(v As Object) As String
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-ddTHH:mm:ss.FFF", CultureInfo.InvariantCulture).TrimEnd("."c)
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
        If TypeOf v Is Byte() Then Return Convert.ToBase64String(CType(v, Byte()))
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function XmlEscape(s As String) As String
        Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

End Class
