Imports System.Text.RegularExpressions

''' <summary>
''' Stored procedures: kept as their CREATE text in the table __procedures of the database file, and
''' run statement by statement with their parameters and variables.
''' </summary>
Partial Public Class Session

    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    ''' <summary>A procedure's parts, parsed from its CREATE text.</summary>
    Private Class Procedure
        Public Name As String
        Public Text As SqlText
        Public Body As String
        Public ReadOnly Parameters As New List(Of ProcedureParameter)
    End Class

    Private Class ProcedureParameter
        Public Name As String
        Public Type As String
        Public DefaultValue As String
        Public IsOutput As Boolean
    End Class

    ''' <summary>The name of a procedure without [dbo]. and brackets.</summary>
    Private Function ProcedureName(name As String) As String
        Dim plain = name.Replace("[", "").Replace("]", "")
        Return Regex.Replace(plain, "^dbo\.", "", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function Parse(text As SqlText) As Procedure
        ' A CREATE FUNCTION is parsed and stored as a procedure, with its RETURNS clause skipped,
        ' so it can only be run by EXEC; SQL Server keeps a function as its own kind of object,
        ' called from expressions.
        Dim m = Regex.Match(text.Masked, "^\s*(?:CREATE(?:\s+OR\s+ALTER)?|ALTER)\s+(?:PROC(?:EDURE)?|FUNCTION)\s+(\x02\d+\x02|[\w.]+)(.*?)(?:\bRETURNS\b.*?)?\bAS\b(.*)$", Opts)
        If Not m.Success Then Throw New SqlError(102, "Incorrect syntax near 'PROCEDURE'.")
        Dim proc As New Procedure With {.Text = text}
        proc.Name = Regex.Replace(text.Unmask(m.Groups(1).Value).Replace("[", "").Replace("]", ""), "^dbo\.", "", RegexOptions.IgnoreCase)
        Dim declarations = m.Groups(2).Value.Trim()
        If declarations.StartsWith("(") AndAlso declarations.EndsWith(")") Then declarations = declarations.Substring(1, declarations.Length - 2)
        For Each part In SplitTopLevel(declarations)
            Dim p = Regex.Match(part.Trim(), "^(@\w+)\s+(?:AS\s+)?(\w+(?:\s*\([^)]*\))?)(?:\s*=\s*(\S+))?(\s+OUT(?:PUT)?)?(?:\s+READONLY)?$", Opts)
            If Not p.Success Then Throw New SqlError(102, $"Incorrect syntax near '{text.Unmask(part.Trim())}'.")
            proc.Parameters.Add(New ProcedureParameter With {.Name = p.Groups(1).Value, .Type = p.Groups(2).Value,
                                .DefaultValue = If(p.Groups(3).Success, p.Groups(3).Value, Nothing), .IsOutput = p.Groups(4).Success})
        Next
        Dim body = Regex.Match(m.Groups(3).Value, "^\s*BEGIN\b(.*)\bEND\s*;?\s*$", Opts)
        proc.Body = If(body.Success, body.Groups(1).Value, m.Groups(3).Value)
        Return proc
    End Function

    ''' <summary>Splits at the commas that stand outside parentheses.</summary>
    Private Shared Function SplitTopLevel(s As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0, start = 0
        For i = 0 To s.Length - 1
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then depth -= 1
            If s(i) = ","c AndAlso depth = 0 Then parts.Add(s.Substring(start, i - start)) : start = i + 1
        Next
        If s.Trim() <> "" Then parts.Add(s.Substring(start))
        Return parts
    End Function

    Private Sub CreateProcedure(text As SqlText)
        Dim proc = Parse(text)
        ' ALTER of a procedure that does not exist simply creates it here, where SQL Server raises
        ' an error.
        Dim replace = Regex.IsMatch(text.Masked, "^\s*(CREATE\s+OR\s+)?ALTER\b", Opts)
        If Not replace AndAlso FindProcedure(proc.Name) IsNot Nothing Then
            Throw New SqlError(2714, $"There is already an object named '{proc.Name}' in the database.")
        End If
        Using cmd = Db.CreateCommand()
            cmd.CommandTimeout = 1
            cmd.CommandText = "INSERT OR REPLACE INTO __procedures (name, definition) VALUES ($name, $definition)"
            cmd.Parameters.AddWithValue("$name", proc.Name)
            ' Masking has dropped comments, so the stored text lacks them; SQL Server keeps a
            ' module's definition as it was sent.
            cmd.Parameters.AddWithValue("$definition", text.Unmask(text.Masked))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function FindProcedure(name As String) As Procedure
        Using cmd = Db.CreateCommand()
            cmd.CommandText = "SELECT definition FROM __procedures WHERE name = $name"
            cmd.Parameters.AddWithValue("$name", ProcedureName(name))
            Dim definition = TryCast(cmd.ExecuteScalar(), String)
            Return If(definition Is Nothing, Nothing, Parse(New SqlText(definition)))
        End Using
    End Function

    ''' <summary>
    ''' Runs a procedure with the caller's arguments: its statements each end in DONEINPROC, then
    ''' come a RETURNVALUE for each OUTPUT argument, RETURNSTATUS and DONEPROC. Arguments that are
    ''' OUTPUT get their values back.
    ''' </summary>
    Private Sub RunProcedure(name As String, args As List(Of RpcArgument), w As TdsWriter)
        Dim proc = FindProcedure(name)
        If proc Is Nothing Then Throw New SqlError(2812, $"Could not find stored procedure '{ProcedureName(name)}'.")
        Dim vars = NewVariables()
        For Each a In args
            If Not proc.Parameters.Any(Function(p) p.Name.Equals(a.Name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SqlError(8145, $"{a.Name} is not a parameter for procedure {proc.Name}.")
            End If
            ' Argument values are kept as sent, not converted to the parameter's declared type as
            ' SQL Server does.
            vars(a.Name) = a.Value
        Next
        For Each p In proc.Parameters.Where(Function(x) Not vars.ContainsKey(x.Name))
            If p.DefaultValue Is Nothing Then
                Throw New SqlError(201, $"Procedure or function '{proc.Name}' expects parameter '{p.Name}', which was not supplied.")
            End If
            vars(p.Name) = Evaluate(proc.Text, p.DefaultValue, vars)
        Next
        Dim outerNoCount = NoCount, outerScopeIdentity = ScopeIdentity
        Dim status As Integer?
        ScopeIdentity = Nothing
        Try
            status = RunStatements(proc.Text, proc.Body, vars, w, TdsWriter.TokenDoneInProc)
        Finally
            NoCount = outerNoCount
            ScopeIdentity = outerScopeIdentity
        End Try
        For i = 0 To args.Count - 1
            Dim arg = args(i)
            If Not arg.IsOutput Then Continue For
            Dim declared = proc.Parameters.First(Function(p) p.Name.Equals(arg.Name, StringComparison.OrdinalIgnoreCase))
            Dim column = If(ColumnInfo.FromDeclared(declared.Name, declared.Type), ColumnInfo.FromValues(declared.Name, {vars(declared.Name)}))
            args(i).Value = column.Convert(vars(declared.Name))
            w.U8(&HAC) : w.U16(i) : w.BVarChar(declared.Name) : w.U8(1) : w.I32(0) : w.U16(9)
            column.WriteTypeInfo(w)
            column.WriteValue(w, args(i).Value)
        Next
        w.ReturnStatus(status.GetValueOrDefault())
        w.Done(TdsWriter.TokenDoneProc, 0, 0, 0)
    End Sub

    ''' <summary>The value of an expression: a variable, a literal or anything SELECT takes.</summary>
    Private Function Evaluate(text As SqlText, expression As String, vars As Dictionary(Of String, Object)) As Object
        Dim result As New QueryResult()
        Execute(text, Translate("SELECT " & expression), vars, Nothing, result)
        Return result.Rows(0)(0)
    End Function

    ''' <summary>
    ''' The statements that only procedures and their callers use: DECLARE, SET @v, SELECT @v =,
    ''' RETURN, EXEC and DROP PROCEDURE. False for any other statement.
    ''' </summary>
    Private Function RunProcedureStatement(text As SqlText, statement As String, vars As Dictionary(Of String, Object), w As TdsWriter, doneToken As Integer, ByRef returned As Integer?) As Boolean
        ' Only one variable per DECLARE is recognised, and its value keeps its own type; SQL
        ' Server also takes a comma-separated list and converts each value to the declared type.
        Dim m = Regex.Match(statement, "^DECLARE\s+(@\w+)\s+(?:AS\s+)?\w+(?:\s*\([^)]*\))?(?:\s*=\s*(.+))?$", Opts)
        If m.Success Then
            vars(m.Groups(1).Value) = If(m.Groups(2).Success, Evaluate(text, m.Groups(2).Value, vars), DBNull.Value)
            Return True
        End If
        m = Regex.Match(statement, "^SET\s+(@\w+)\s*=\s*(.+)$", Opts)
        If m.Success Then
            vars(m.Groups(1).Value) = Evaluate(text, m.Groups(2).Value, vars)
            Return True
        End If
        m = Regex.Match(statement, "^RETURN\b\s*(.*)$", Opts)
        If m.Success Then
            returned = If(m.Groups(1).Value.Trim() = "", 0, Convert.ToInt32(Evaluate(text, m.Groups(1).Value, vars)))
            Return True
        End If
        m = Regex.Match(statement, "^SELECT\s+(@\w+\s*=.*)$", Opts)
        If m.Success Then
            AssignFromSelect(text, m.Groups(1).Value, vars, w, doneToken)
            Return True
        End If
        m = Regex.Match(statement, "^DROP\s+PROC(?:EDURE)?\s+(IF\s+EXISTS\s+)?(\x02\d+\x02|[\w.]+)$", Opts)
        If m.Success Then
            Dim name = ProcedureName(text.Unmask(m.Groups(2).Value))
            If FindProcedure(name) Is Nothing AndAlso Not m.Groups(1).Success Then
                Throw New SqlError(3701, $"Cannot drop the procedure '{name}', because it does not exist.")
            End If
            Using cmd = Db.CreateCommand()
                cmd.CommandText = "DELETE FROM __procedures WHERE name = $name"
                cmd.Parameters.AddWithValue("$name", name)
                cmd.ExecuteNonQuery()
            End Using
            w.Done(doneToken, 0, 0, 0)
            Return True
        End If
        ' EXEC @status = name is not recognised here, because the name must follow EXEC directly;
        ' SQL Server accepts that form to capture the return status.
        m = Regex.Match(statement, "^EXEC(?:UTE)?\s+(\x02\d+\x02|[\w.]+)(.*)$", Opts)
        If m.Success Then
            Dim proc = FindProcedure(text.Unmask(m.Groups(1).Value))
            Dim args As New List(Of RpcArgument)
            Dim sources As New List(Of String)
            For Each part In SplitTopLevel(m.Groups(2).Value)
                Dim a = Regex.Match(part.Trim(), "^(?:(@\w+)\s*=\s*)?(.+?)(\s+OUT(?:PUT)?)?$", Opts)
                ' A positional argument past the last parameter gets a made-up name, so
                ' RunProcedure reports error 8145, where SQL Server reports 8144 for too many
                ' arguments.
                Dim name = If(a.Groups(1).Success, a.Groups(1).Value, If(proc IsNot Nothing AndAlso args.Count < proc.Parameters.Count, proc.Parameters(args.Count).Name, "@" & args.Count))
                args.Add(New RpcArgument With {.Name = name, .IsOutput = a.Groups(3).Success, .Value = Evaluate(text, a.Groups(2).Value, vars)})
                sources.Add(a.Groups(2).Value.Trim())
            Next
            RunProcedure(text.Unmask(m.Groups(1).Value), args, w)
            For i = 0 To args.Count - 1
                If args(i).IsOutput AndAlso sources(i).StartsWith("@") Then vars(sources(i)) = ColumnInfo.ToSqlite(args(i).Value)
            Next
            Return True
        End If
        Return False
    End Function

    ''' <summary>SELECT @a = x, @b = y [FROM ...]: the variables take the values of the last row.</summary>
    Private Sub AssignFromSelect(text As SqlText, rest As String, vars As Dictionary(Of String, Object), w As TdsWriter, doneToken As Integer)
        ' Only a FROM at the outer level counts.
        Dim from = Regex.Match(OuterLevel(rest), "\sFROM\s", RegexOptions.IgnoreCase)
        Dim list = If(from.Success, rest.Substring(0, from.Index), rest)
        Dim names As New List(Of String), expressions As New List(Of String)
        For Each item In SplitTopLevel(list)
            Dim a = Regex.Match(item.Trim(), "^(@\w+)\s*=\s*(.+)$", Opts)
            names.Add(a.Groups(1).Value) : expressions.Add(a.Groups(2).Value)
        Next
        Dim result As New QueryResult()
        Dim count = Execute(text, Translate("SELECT " & String.Join(", ", expressions) & If(from.Success, rest.Substring(from.Index), "")), vars, Nothing, result)
        If result.Rows.Count > 0 Then
            For i = 0 To names.Count - 1
                vars(names(i)) = result.Rows.Last()(i)
            Next
        End If
        w.Done(doneToken, If(NoCount, 0, TdsWriter.DoneCount), &HC1, count)
    End Sub

End Class
