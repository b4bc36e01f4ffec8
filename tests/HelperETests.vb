Imports System.Data.Common
Imports System.IO
Imports System.Threading
Imports DevExpress.PelvoVik
Imports Xunit
Imports DB = DevExpress.PelvoVik.MSSQLDBHelperE

''' <summary>MSSQLDBHelperE (shared, SqlClientFactory) and its SQLBuilder against the stand-in.</summary>
<Collection("db")>
Public Class HelperETests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test here first points the shared
    ''' ConnectionString at the fixture's server. Tests in one collection do not run in parallel, so
    ''' another class cannot change this value mid-test.
    ''' </summary>
    Public Sub New(server As StandIn)
        DB.ConnectionString = server.ConnectionString
    End Sub

    ''' <summary>
    ''' Makes a table with three rows: pen 3, ink 0 and cap 7. Each caller passes its own name
    ''' because no test drops its tables and all tests in the collection share one server.
    ''' </summary>
    Private Shared Sub MakeStock(name As String)
        DB.Execute($"CREATE TABLE {name} (Id INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(50), Qty INT)")
        DB.Execute($"INSERT INTO {name} (Name, Qty) VALUES ('pen', 3); INSERT INTO {name} (Name, Qty) VALUES ('ink', 0); INSERT INTO {name} (Name, Qty) VALUES ('cap', 7)")
    End Sub

    <Fact>
    Public Sub Reads()
        MakeStock("E15")
        ' Only pen (3) and cap (7) pass Qty > 0, so the filtered table has 2 rows.
        Assert.Equal(2, DB.Table("SELECT * FROM E15 WHERE Qty > @Q", DB.P("@Q", 0)).Rows.Count)
        ' Two statements in one batch come back as two tables: three names, then the single COUNT
        ' row.
        Dim ds = DB.GetDataSet("SELECT Name FROM E15; SELECT COUNT(*) FROM E15")
        Assert.Equal({3, 1}, {ds.Tables(0).Rows.Count, ds.Tables(1).Rows.Count})
        ' Ordered by Id, the first row read is the first insert, pen.
        Using r = DB.Reader("SELECT Name FROM E15 ORDER BY Id")
            Assert.True(r.Read())
            Assert.Equal("pen", r.GetString(0))
        End Using
        Assert.Equal(3, DB.Scalar("SELECT COUNT(*) FROM E15"))
        ' The INT column is converted by Value(Of Long), so cap's 7 compares equal to 7L.
        Assert.Equal(7L, DB.Value(Of Long)("SELECT Qty FROM E15 WHERE Name = @N", DB.P("@N", "cap")))
        Assert.True(DB.Exists("SELECT 1 FROM E15 WHERE Name = 'ink'"))
        Assert.False(DB.Exists("SELECT 1 FROM E15 WHERE Name = 'none'"))
    End Sub

    <Fact>
    Public Sub WritesAndReportsFailures()
        MakeStock("E16")
        ' The update touches pen and cap but not ink, whose Qty is 0, so it reports 2 rows.
        Assert.Equal(2, DB.Exec("UPDATE E16 SET Qty = Qty + 1 WHERE Qty > 0"))
        ' A failing statement surfaces as a plain Exception whose message starts with "DB Error: "
        ' and repeats the SQL. LastSql and LastError keep the statement and the server's message
        ' afterwards.
        Dim ex = Assert.Throws(Of Exception)(Sub() DB.Execute("INSERT INTO Nowhere VALUES (1)"))
        Assert.StartsWith("DB Error: ", ex.Message)
        Assert.Contains("SQL: INSERT INTO Nowhere VALUES (1)", ex.Message)
        Assert.Equal("INSERT INTO Nowhere VALUES (1)", DB.LastSql)
        Assert.Contains("Nowhere", DB.LastError)
    End Sub

    <Fact>
    Public Sub CommitsAndRollsBack()
        DB.Execute("CREATE TABLE E18 (Name NVARCHAR(50))")
        DB.Begin()
        DB.Execute("INSERT INTO E18 VALUES ('kept')")
        ' A second Begin on a thread that already holds a transaction is rejected rather than
        ' nested.
        Assert.Throws(Of InvalidOperationException)(Sub() DB.Begin())
        DB.Commit()
        DB.Begin()
        DB.Execute("INSERT INTO E18 VALUES ('lost')")
        DB.RollBack()
        ' Only 'kept' survives: it was committed, while 'lost' was rolled back.
        Assert.Equal(1, DB.Value(Of Integer)("SELECT COUNT(*) FROM E18"))
        ' A Begin that cannot connect leaves no transaction behind on the thread.
        Dim good = DB.ConnectionString
        DB.ConnectionString = "Server=127.0.0.1,1;Connect Timeout=1"
        ' Port 1 with a one-second timeout makes the connect fail quickly.
        Assert.ThrowsAny(Of Exception)(Sub() DB.Begin())
        DB.ConnectionString = good
        ' Had the failed Begin left a transaction on the thread, this Begin would throw
        ' InvalidOperationException, as it does above.
        DB.Begin()
        DB.RollBack()
    End Sub

    <Fact>
    Public Sub RetriesAStatementThatMeetsALock()
        DB.Execute("CREATE TABLE E19 (Name NVARCHAR(50))")
        ' Clearing the history first means only this test's attempts are counted below.
        DB.ClearHistory()
        Dim locked As New ManualResetEventSlim()
        ' The holder opens its own transaction on its own thread, inserts a row, signals, and
        ' keeps the transaction open for 1.5 seconds.
        Dim holder As New Thread(Sub()
                                     DB.Begin()
                                     DB.Execute("INSERT INTO E19 VALUES ('first')")
                                     locked.Set()
                                     Thread.Sleep(1500)
                                     DB.Commit()
                                 End Sub)
        holder.Start()
        ' Waiting for the signal makes the insert below meet the open transaction instead of
        ' running before it.
        locked.Wait()
        Dim oldDelay = DB.RetryDelayMs
        ' A 50 ms delay fits several retries inside the 1.5-second hold. The Finally block
        ' restores the delay and joins the holder so its commit lands before the count.
        DB.RetryDelayMs = 50
        Try
            Assert.Equal(1, DB.Execute("INSERT INTO E19 VALUES (@N)", DB.P("@N", "second")))
        Finally
            DB.RetryDelayMs = oldDelay
            holder.Join()
        End Try
        ' The first logged attempt of this statement is expected to fail and the last to succeed,
        ' with both rows present at the end.
        Dim tries = DB.SqlHistory.Where(Function(e) e.Sql = "INSERT INTO E19 VALUES (@N)").ToList()
        Assert.False(tries(0).Success)
        Assert.True(tries.Last().Success)
        Assert.Equal(2, DB.Value(Of Integer)("SELECT COUNT(*) FROM E19"))
    End Sub

    <Fact>
    Public Sub DoesNotRetryOtherErrors()
        DB.ClearHistory()
        ' A missing table is not a lock, so a single history entry shows the statement ran once.
        Assert.Throws(Of Exception)(Sub() DB.Execute("SELECT * FROM NotThere"))
        Assert.Single(DB.SqlHistory)
    End Sub

    <Fact>
    Public Sub WritesJsonXmlAndCsv()
        DB.Execute("CREATE TABLE E21 (Name NVARCHAR(50), Qty INT, Ok BIT)")
        ' The name holds double quotes and a comma to exercise escaping in each format.
        DB.Execute("INSERT INTO E21 VALUES (@N, 2, 1)", DB.P("@N", "a ""b"", c"))
        ' JSON escapes the quotes with backslashes and writes the BIT as true.
        Assert.Equal("[{""Name"":""a \""b\"", c"",""Qty"":2,""Ok"":true}]", DB.Json("SELECT * FROM E21"))
        Assert.Equal("[{""T"":""x\u0009y""}]", DB.Json("SELECT @T AS T", DB.P("@T", "x" & vbTab & "y")))
        Assert.Contains("<Qty>2</Qty>", DB.Xml("SELECT * FROM E21"))
        ' CSV wraps the field containing the comma in quotes, doubles its inner quotes, and writes
        ' the BIT as True. The Replace calls bring either line ending to CRLF: "x\r\n" becomes
        ' "x\r\r\n" and then "x\r\n" again, while "x\n" becomes "x\r\n".
        Assert.Equal("Name,Qty,Ok" & vbCrLf & """a """"b"""", c"",2,True" & vbCrLf, DB.Csv("SELECT * FROM E21").Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
        Dim file = Path.GetTempFileName()
        DB.SaveCsv("SELECT Qty FROM E21", file)
        Assert.Equal("Qty", IO.File.ReadAllLines(file)(0))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub LogsStatements()
        DB.Execute("CREATE TABLE E22 (Name NVARCHAR(50))")
        DB.ClearHistory()
        ' A 0 ms threshold flags the insert as slow; 1000 ms keeps the failing statement
        ' unflagged.
        DB.SlowQueryThresholdMs = 0
        DB.Execute("INSERT INTO E22 VALUES (@N)", DB.P("@N", Nothing))
        DB.SlowQueryThresholdMs = 1000
        Assert.Throws(Of Exception)(Sub() DB.Execute("BAD SQL"))
        ' With logging off the DELETE is not recorded, which leaves two entries.
        DB.EnableLogging = False
        DB.Execute("DELETE FROM E22")
        DB.EnableLogging = True
        Dim log = DB.SqlHistory
        Assert.Equal(2, log.Count)
        ' A null parameter is logged as "@N=; ", with an empty value followed by the separator.
        Assert.Equal({"@N=; ", "True", "True"}, {log(0).Params, log(0).Success.ToString(), log(0).IsSlow.ToString()})
        Assert.False(log(1).Success)
        Assert.False(log(1).IsSlow)
        Assert.NotEmpty(log(1).ErrorMessage)
        ' After 505 more statements the history holds 500, so at most that many entries are kept.
        For i = 1 To 505
            DB.Scalar("SELECT 1")
        Next
        Assert.Equal(500, DB.SqlHistory.Count)
        DB.ClearHistory()
        Assert.Empty(DB.SqlHistory)
    End Sub

    ''' <summary>
    ''' The class is named like the table created below and its properties like its columns; the
    ''' object methods below are given only this class.
    ''' </summary>
    Public Class E23
        Public Property Id As Integer
        Public Property Name As String
    End Class

    <Fact>
    Public Sub WritesObjectsAndDictionaries()
        DB.Execute("CREATE TABLE E23 (Id INT PRIMARY KEY, Name NVARCHAR(50))")
        Assert.Equal(1, DB.Save(New E23 With {.Id = 1, .Name = "a"}))
        Assert.Equal(1, DB.Update(New E23 With {.Id = 1, .Name = "b"}))
        Assert.Equal("b", DB.GetById("E23", "Id", 1)("Name"))
        Assert.Equal(1, DB.InsertDict("E23", New Dictionary(Of String, Object) From {{"Id", 2}, {"Name", "c"}}))
        Assert.Equal(1, DB.UpdateDict("E23", New Dictionary(Of String, Object) From {{"Id", 2}, {"Name", "d"}}, "Id"))
        ' An Upsert on the existing Id 2 updates it to e, and on the new Id 3 inserts f; each
        ' reports one row.
        Assert.Equal(1, DB.Upsert("E23", New Dictionary(Of String, Object) From {{"Id", 2}, {"Name", "e"}}, "Id"))
        Assert.Equal(1, DB.Upsert("E23", New Dictionary(Of String, Object) From {{"Id", 3}, {"Name", "f"}}, "Id"))
        Assert.Equal("e", DB.GetById("E23", "Id", 2)("Name"))
        Assert.Equal(1, DB.Delete(New E23 With {.Id = 1}))
        ' A missing row comes back as Nothing.
        Assert.Null(DB.GetById("E23", "Id", 1))
        ' Rows 2 and 3 remain after Id 1 is deleted.
        Assert.Equal(2, DB.Value(Of Integer)("SELECT COUNT(*) FROM E23"))
    End Sub

    <Fact>
    Public Sub Pages()
        MakeStock("E25")
        ' Sorted by Name the rows are cap, ink, pen, and the expected single row, ink, is the
        ' second.
        Assert.Equal({"ink"}, DB.Page("SELECT Name FROM E25", "Name", 2, 1).Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
        ' The filter leaves cap and pen, and the first of these in name order is cap.
        Assert.Equal({"cap"}, DB.PageMySql("SELECT Name FROM E25 WHERE Qty > @Q ORDER BY Name", 1, 1, DB.P("@Q", 0)).Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub CachesTables()
        MakeStock("E26")
        ' The first call runs the query and keeps 3 rows under the key "e26" for 60 seconds.
        Assert.Equal(3, DB.CachedTable("SELECT * FROM E26", "e26", 60).Rows.Count)
        DB.Execute("DELETE FROM E26 WHERE Name = 'pen'")
        ' The deleted row still shows because the result comes from the cache.
        Assert.Equal(3, DB.CachedTable("SELECT * FROM E26", "e26", 60).Rows.Count)
        ' Clearing the key makes the next call read 2 rows. That call caches for 0 seconds, so
        ' after ink is deleted the following call reads again and gets 1.
        DB.ClearCache("e26")
        Assert.Equal(2, DB.CachedTable("SELECT * FROM E26", "e26", 0).Rows.Count)
        DB.Execute("DELETE FROM E26 WHERE Name = 'ink'")
        Assert.Equal(1, DB.CachedTable("SELECT * FROM E26", "e26", 60).Rows.Count)
    End Sub

    <Fact>
    Public Sub RunsScripts()
        ' Lines holding only GO, in any case and with spaces around it, split the text into three
        ' batches; the result expected is 2.
        Assert.Equal(2, DB.RunScript("CREATE TABLE E27 (Name NVARCHAR(50))" & vbLf & "GO" & vbLf & "INSERT INTO E27 VALUES ('a');" & vbCrLf & " go " & vbCrLf & "INSERT INTO E27 VALUES ('b')"))
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, "INSERT INTO E27 VALUES ('c')" & vbLf & "GO" & vbLf & "INSERT INTO Missing VALUES (1)")
        Assert.StartsWith("DB.RunScript Error: ", Assert.Throws(Of Exception)(Sub() DB.RunScriptFile(file)).Message)
        IO.File.Delete(file)
        ' Only a and b remain, so the c from the failed file's first batch did not stay.
        Assert.Equal(2, DB.Value(Of Integer)("SELECT COUNT(*) FROM E27"))
    End Sub

    <Fact>
    Public Sub BuildsAndRunsQueries()
        MakeStock("E29")
        ' Qty >= 3 keeps pen (3) and cap (7), and ordering by Name gives cap, then pen.
        Dim q = DB.From("E29").Select("Name").Where("Qty >= @Q", DB.P("@Q", 3)).OrderBy("Name")
        Assert.Equal({"cap", "pen"}, q.ToTable().Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
        ' The same builder runs again after ToTable and gives the same two rows.
        Assert.Equal(2, q.Execute().Rows.Count)
        Assert.Equal(2, DB.Query.From("E29").Where("Qty > 0").Execute().Rows.Count)
    End Sub

    <Fact>
    Public Async Function RunsAsync() As Task
        MakeStock("E30")
        Assert.Equal(3, (Await DB.TableAsync("SELECT * FROM E30")).Rows.Count)
        Assert.Equal(1, Await DB.ExecuteAsync("DELETE FROM E30 WHERE Name = @N", DB.P("@N", "pen")))
        ' Deleting pen leaves ink and cap, so the count is 2.
        Assert.Equal(2, Await DB.ScalarAsync("SELECT COUNT(*) FROM E30"))
        Assert.Equal(2, (Await DB.QueryAsync("SELECT * FROM E30")).Rows.Count)
        Assert.StartsWith("DB.ExecuteAsync Error: ", (Await Assert.ThrowsAsync(Of Exception)(Function() DB.ExecuteAsync("DELETE FROM Missing"))).Message)
    End Function

End Class
