Imports System.Threading
Imports DevExpress.PelvoVik
Imports Xunit
Imports DB = DevExpress.PelvoVik.MSSQLDBHelperE
Imports Q = DevExpress.PelvoVik.DB24JUL2026_2

''' <summary>What the library asks the server about itself, and the JSON and XML it has the server make.</summary>
<Collection("db")>
Public Class CatalogTests
    Private ReadOnly cs As String

    ''' <summary>
    ''' As in the other test classes, the static helper is pointed back at the shared server before
    ''' each test.
    ''' </summary>
    Public Sub New(server As StandIn)
        cs = server.ConnectionString
        DB.ConnectionString = cs
    End Sub

    ''' <summary>
    ''' Builds a table whose identity gives its two rows Ids 1 and 2. Row 1 has a name with a
    ''' less-than sign and a NULL Note. Row 2 leaves Note and Made NULL. Later asserts rely on those
    ''' Ids and NULLs.
    ''' </summary>
    Private Sub MakeTable(name As String)
        DB.Execute($"CREATE TABLE {name} (Id INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(20) NOT NULL, Note NVARCHAR(MAX), Made DATETIME, Ok BIT)")
        ' Both inserts go in one batch, separated by a semicolon.
        DB.Execute($"INSERT INTO {name} (Name, Note, Made, Ok) VALUES ('a<b', NULL, '2026-07-24 10:30:00.000', 1); INSERT INTO {name} (Name, Ok) VALUES ('c', 0)")
    End Sub

    <Fact>
    Public Async Function HelperB_ReadsJsonAndXmlMadeByTheServer() As Task
        MakeTable("C8")
        Dim b As New MSSQLDBHelperB(cs)
        ' FOR JSON PATH drops NULL columns, so Note never appears and row 2 has no Made. The
        ' datetime is written in ISO form without milliseconds, and the less-than sign stays
        ' unescaped in JSON.
        Assert.Equal("[{""Id"":1,""Name"":""a<b"",""Made"":""2026-07-24T10:30:00"",""Ok"":true},{""Id"":2,""Name"":""c"",""Ok"":false}]",
                     Await b.JsonText("SELECT Id, Name, Note, Made, Ok FROM C8 ORDER BY Id FOR JSON PATH"))
        ' P builds the parameter. Only row 2 matches, so the result is a single Item element with
        ' no root around it.
        Assert.Equal("<Item><Name>c</Name></Item>", Await b.XmlText("SELECT Name FROM C8 WHERE Id = @Id FOR XML PATH('Item')", MSSQLDBHelperB.P("@Id", 2)))
        DB.Execute("CREATE PROCEDURE C8Json AS SELECT Name FROM C8 ORDER BY Id FOR JSON PATH")
        DB.Execute("CREATE PROCEDURE C8Xml @Id INT AS SELECT Name, Ok FROM C8 WHERE Id = @Id FOR XML PATH, ROOT('Items')")
        Assert.Equal("[{""Name"":""a<b""},{""Name"":""c""}]", Await b.JsonSP("C8Json"))
        ' In XML the less-than sign becomes an entity, and the BIT column shows as 1.
        Assert.Equal("<Items><row><Name>a&lt;b</Name><Ok>1</Ok></row></Items>", Await b.XmlSP("C8Xml", MSSQLDBHelperB.P("@Id", 1)))
        ' Output longer than 2,033 characters comes in several rows, which are read whole.
        Dim longNote = New String("n"c, 3000)
        ' The 3,000-character note is longer than 2,033 characters, so every read below has to
        ' join at least two rows to get the text back whole.
        DB.Execute("UPDATE C8 SET Note = @N WHERE Id = 2", DB.P("@N", longNote))
        Assert.Equal("[{""Note"":""" & longNote & """}]", Await b.JsonText("SELECT Note FROM C8 WHERE Id = 2 FOR JSON PATH"))
        Assert.Equal("<row><Note>" & longNote & "</Note></row>", Await b.XmlText("SELECT Note FROM C8 WHERE Id = 2 FOR XML PATH"))
        ' The same long output is read through stored procedures, so both the text path and the
        ' procedure path must join the rows.
        DB.Execute("CREATE PROCEDURE C8LongJson AS SELECT Note FROM C8 WHERE Id = 2 FOR JSON PATH")
        DB.Execute("CREATE PROCEDURE C8LongXml AS SELECT Note FROM C8 WHERE Id = 2 FOR XML PATH")
        Assert.Equal("[{""Note"":""" & longNote & """}]", Await b.JsonSP("C8LongJson"))
        Assert.Equal("<row><Note>" & longNote & "</Note></row>", Await b.XmlSP("C8LongXml"))
    End Function

    <Fact>
    Public Async Function HelperD_ReadsJsonAndXmlMadeByTheServer() As Task
        MakeTable("C13")
        Dim d As New MSSQLDBHelperD(cs)
        ' The BIT parameter is False, which selects only row 2.
        Assert.Equal("[{""Name"":""c""}]", Await d.JsonAsync("SELECT Name FROM C13 WHERE Ok = @Ok FOR JSON PATH", MSSQLDBHelperD.P("@Ok", False)))
        ' There is no ORDER BY, and the expected text lists Ids in insert order.
        Assert.Equal("<row><Id>1</Id></row><row><Id>2</Id></row>", Await d.XmlAsync("SELECT Id FROM C13 FOR XML PATH"))
        Assert.Equal("[{""Id"":1,""Name"":""a<b""},{""Id"":2,""Name"":""c""}]", Await d.JsonAsync("SELECT Id, Name FROM C13 ORDER BY Id FOR JSON AUTO"))
        ' INCLUDE_NULL_VALUES keeps Note as null, and WITHOUT_ARRAY_WRAPPER drops the brackets, so
        ' one row gives a bare object.
        Assert.Equal("{""Name"":""c"",""Note"":null}", Await d.JsonAsync("SELECT Name, Note FROM C13 WHERE Id = 2 FOR JSON AUTO, INCLUDE_NULL_VALUES, WITHOUT_ARRAY_WRAPPER"))
        ' ROOT wraps the array in an object under the given key.
        Assert.Equal("{""items"":[{""Id"":1},{""Id"":2}]}", Await d.JsonAsync("SELECT Id FROM C13 FOR JSON PATH, ROOT('items')"))
        ' RAW puts columns in attributes, and both Notes are still NULL here, so no Note attribute
        ' appears.
        Assert.Equal("<row Id=""1""/><row Id=""2""/>", Await d.XmlAsync("SELECT Id, Note FROM C13 FOR XML RAW"))
        Assert.Equal("<items><item Name=""a&lt;b""/></items>", Await d.XmlAsync("SELECT Name FROM C13 WHERE Id = 1 FOR XML RAW('item'), ROOT('items')"))
        ' AUTO names each element after the table alias, here t.
        Assert.Equal("<t Id=""2""/>", Await d.XmlAsync("SELECT Id FROM C13 t WHERE Id = 2 FOR XML AUTO"))
        ' ELEMENTS turns columns into child elements. With no alias, the element is named after
        ' the table.
        Assert.Equal("<C13><Id>2</Id><Name>c</Name></C13>", Await d.XmlAsync("SELECT Id, Name FROM C13 WHERE Id = 2 FOR XML AUTO, ELEMENTS"))
        ' EXPLICIT mode is refused, and the error message names the mode.
        Assert.Contains("EXPLICIT", (Await Assert.ThrowsAnyAsync(Of Exception)(Function() d.XmlAsync("SELECT Id FROM C13 FOR XML EXPLICIT"))).Message)
        ' Output longer than 2,033 characters comes in several rows, which are read whole.
        Dim longNote = New String("n"c, 3000)
        DB.Execute("UPDATE C13 SET Note = @N WHERE Id = 2", DB.P("@N", longNote))
        Assert.Equal("[{""Note"":""" & longNote & """}]", Await d.JsonAsync("SELECT Note FROM C13 WHERE Id = 2 FOR JSON PATH"))
        Assert.Equal("<row><Note>" & longNote & "</Note></row>", Await d.XmlAsync("SELECT Note FROM C13 WHERE Id = 2 FOR XML PATH"))
    End Function

    <Fact>
    Public Sub HelperE_ReadsTheSchema()
        MakeTable("C24")
        ' The name is given in lower case and still found, so table lookup ignores case. The same
        ' holds for the column "note" below.
        Assert.True(DB.TableExists("c24"))
        Assert.False(DB.TableExists("C24x"))
        Assert.True(DB.ColumnExists("C24", "note"))
        Assert.False(DB.ColumnExists("C24", "Other"))
        Assert.Contains("C24", DB.GetTables().Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
        Dim columns = DB.GetColumns("C24")
        ' Columns come back in their declared order, which the index-based checks below depend on.
        Assert.Equal({"Id", "Name", "Note", "Made", "Ok"}, columns.Rows.Cast(Of DataRow)().Select(Function(r) r("COLUMN_NAME")))
        ' An INT has no maximum length, so that cell is DBNull and ToString gives an empty string.
        ' The primary key makes Id not nullable.
        Assert.Equal({"int", "NO", ""}, {columns.Rows(0)("DATA_TYPE"), columns.Rows(0)("IS_NULLABLE"), columns.Rows(0)("CHARACTER_MAXIMUM_LENGTH").ToString()})
        Assert.Equal({"nvarchar", "NO", "20"}, {columns.Rows(1)("DATA_TYPE"), columns.Rows(1)("IS_NULLABLE"), columns.Rows(1)("CHARACTER_MAXIMUM_LENGTH").ToString()})
        ' NVARCHAR(MAX) reports its maximum length as -1.
        Assert.Equal({"YES", "-1"}, {columns.Rows(2)("IS_NULLABLE"), columns.Rows(2)("CHARACTER_MAXIMUM_LENGTH").ToString()})
        Assert.Equal({"datetime", "bit"}, {columns.Rows(3)("DATA_TYPE"), columns.Rows(4)("DATA_TYPE")})
    End Sub

    <Fact>
    Public Sub HelperE_Diagnoses()
        ' The session list is expected to include the test's own running session under the sa
        ' login, while no session is blocked at rest.
        Assert.True(DB.Ping())
        Assert.Contains("SQLite", DB.GetServerVersion())
        Dim sessions = DB.GetActiveConnections()
        Assert.Contains("sa", sessions.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("login_name"))))
        Assert.Contains("running", sessions.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("status"))))
        Assert.Empty(DB.GetBlockingSessions().Rows)
        DB.Execute("CREATE TABLE C28 (Id INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(20))")
        ' On a fresh table, InsertAndGetId returns the new identity as a Long: 1, then 2.
        Assert.Equal(1L, DB.InsertAndGetId("C28", New Dictionary(Of String, Object) From {{"Name", "a"}}))
        Assert.Equal(2L, DB.InsertAndGetId("C28", New Dictionary(Of String, Object) From {{"Name", "b"}}))
        ' Outside Begin, GetLastIdentity gives DBNull even right after an insert. Inside Begin, it
        ' reports the identity of the previous Exec, 3 and then 4.
        Assert.Equal(DBNull.Value, DB.GetLastIdentity())
        DB.Begin()
        DB.Exec("INSERT INTO C28 (Name) VALUES ('c')")
        Assert.Equal(3L, DB.GetLastIdentity())
        DB.Exec("INSERT INTO C28 (Name) VALUES (@N)", DB.P("@N", "d"))
        Assert.Equal(4L, DB.GetLastIdentity())
        DB.Commit()
        ' A write that waits for another session's open transaction shows who blocks it.
        Dim locked As New ManualResetEventSlim(), release As New ManualResetEventSlim()
        ' The thread opens a transaction, inserts, signals, and then holds its lock for up to 5
        ' seconds until released. The insert run through Task.Run is expected to wait on that
        ' lock, so it must not share this transaction.
        Dim holder As New Thread(Sub()
                                     DB.Begin()
                                     DB.Execute("INSERT INTO C28 (Name) VALUES ('held')")
                                     locked.Set()
                                     release.Wait(5000)
                                     DB.Commit()
                                 End Sub)
        holder.Start()
        ' The writer starts only after the row is in and the lock is held. Otherwise it could
        ' finish before any block exists.
        locked.Wait()
        Dim waiter = Task.Run(Function() DB.Execute("INSERT INTO C28 (Name) VALUES ('waits')"))
        Dim blocked As DataTable
        ' Polls until a blocked session shows up. The IsCompleted exit ends the loop if the writer
        ' finishes without ever being blocked.
        Do
            blocked = DB.GetBlockingSessions()
        Loop Until blocked.Rows.Count > 0 OrElse waiter.IsCompleted
        ' Releasing lets the holder commit, and the waiting insert then completes with one row.
        release.Set()
        holder.Join()
        Assert.Equal(1, waiter.Result)
        ' The wait is for an exclusive lock, and the blocking session differs from the waiting
        ' one.
        Assert.Equal("LCK_M_X", blocked.Rows(0)("wait_type"))
        Assert.NotEqual(blocked.Rows(0)("session_id"), blocked.Rows(0)("blocking_session_id"))
        ' Port 1 with a one-second timeout cannot be reached, and Ping reports that as False
        ' rather than throwing. The next test's constructor restores the connection string.
        DB.ConnectionString = "Server=127.0.0.1,1;Connect Timeout=1"
        Assert.False(DB.Ping())
    End Sub

    <Fact>
    Public Async Function SharedQueries_ReadTheSchema() As Task
        MakeTable("C43")
        DB.Execute("CREATE VIEW C43View AS SELECT Name FROM C43")
        DB.Execute("CREATE TABLE C43Line (C43Id INT REFERENCES C43 (Id), Line INT, PRIMARY KEY (C43Id, Line))")
        DB.Execute("CREATE PROCEDURE C43Proc AS SELECT 1")
        DB.Execute("CREATE FUNCTION dbo.C43Twice (@n INT) RETURNS INT AS BEGIN RETURN @n * 2 END")
        ' Takes the first column of each row as text, in order.
        Dim names = Function(dt As DataTable) dt.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()).ToList()
        Dim tables = names(Await Q.GetTablesAsync(cs))
        Assert.Contains("C43", tables)
        ' The view is not listed with the tables, and the table names come sorted without regard
        ' to case.
        Assert.DoesNotContain("C43View", tables)
        Assert.Equal(tables.OrderBy(Function(t) t, StringComparer.OrdinalIgnoreCase), tables)
        Assert.Contains("C43View", names(Await Q.GetViewsAsync(cs)))
        Assert.Contains("C43Proc", names(Await Q.GetProceduresAsync(cs)))
        ' The function is not listed among procedures, and it is the only name GetFunctionsAsync
        ' returns.
        Assert.DoesNotContain("C43Twice", names(Await Q.GetProceduresAsync(cs)))
        Assert.Equal({"C43Twice"}, names(Await Q.GetFunctionsAsync(cs)))
        Assert.Equal({"Id", "Name", "Note", "Made", "Ok"}, names(Await Q.GetColumnsAsync(cs, "C43")))
        ' The order of a composite key's columns is not fixed by this query, so both sides are
        ' sorted before comparing.
        Assert.Equal({"C43Id", "Line"}, names(Await Q.GetPrimaryKeysAsync(cs, "C43Line")).OrderBy(Function(c) c))
        Assert.Equal({"Id"}, names(Await Q.GetPrimaryKeysAsync(cs, "C43")))
        ' The table name matches in lower case, and a table without an identity column gives an
        ' empty string.
        Assert.Equal("Id", Await Q.GetIdentityColumnAsync(cs, "c43"))
        Assert.Equal("", Await Q.GetIdentityColumnAsync(cs, "C43Line"))
    End Function

    <Fact>
    Public Async Function SharedQueries_ReadServerFacts() As Task
        Assert.Equal("backend", Await Q.GetDatabaseNameAsync(cs))
        Assert.Equal(Environment.MachineName, Await Q.GetServerNameAsync(cs))
        Assert.Contains("SQLite", Await Q.GetServerVersionAsync(cs))
        Assert.Equal("sa", Await Q.GetUserNameAsync(cs))
        ' The server's current date must lie within a minute of the local clock on either side.
        Assert.InRange(Await Q.GetCurrentDateAsync(cs), Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
    End Function

End Class
