Imports DevExpress.PelvoVik
Imports Xunit
Imports F = DevExpress.PelvoVik.MSSQLDBHelperF

''' <summary>MSSQLDBHelperF (one kept connection, DBParameter) against the stand-in.</summary>
<Collection("db")>
Public Class HelperFTests
    Implements IDisposable

    Private ReadOnly cs As String
    ''' <summary>
    ''' Each test gets its own helper because xUnit builds a new instance per test; Dispose closes
    ''' it.
    ''' </summary>
    Private ReadOnly f As MSSQLDBHelperF

    Public Sub New(server As StandIn)
        cs = server.ConnectionString
        f = New MSSQLDBHelperF(cs)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Close()
    End Sub

    ''' <summary>
    ''' Parameter names are given without the @ sign. The rows are pen 3 and ink 5, while Status,
    ''' Approved and IsLocked start as NULL.
    ''' </summary>
    Private Sub MakeItems(name As String)
        f.ds_ExecuteSQL($"CREATE TABLE {name} (Id INT PRIMARY KEY, Name NVARCHAR(50), Qty INT, Status NVARCHAR(1), Approved BIT, IsLocked BIT)")
        f.ds_Insert(name, F.P("Id", 1, SqlDbType.Int), F.P("Name", "pen"), F.P("Qty", 3, SqlDbType.Int))
        f.ds_Insert(name, F.P("Id", 2, SqlDbType.Int), F.P("Name", "ink"), F.P("Qty", 5, SqlDbType.Int))
    End Sub

    <Fact>
    Public Async Function OpensAndCloses() As Task
        f.Open()
        ' Connection exposes the kept connection so its state can be checked.
        Assert.Equal(ConnectionState.Open, f.Connection.State)
        f.Close()
        Await f.OpenAsync()
        Assert.Equal(ConnectionState.Open, f.Connection.State)
        ' TestConnection is expected to leave the connection closed. For a server that cannot be
        ' reached it returns False instead of throwing.
        Assert.True(f.TestConnection())
        Assert.Equal(ConnectionState.Closed, f.Connection.State)
        Assert.False(New MSSQLDBHelperF("Server=127.0.0.1,1;Connect Timeout=1").TestConnection())
    End Function

    <Fact>
    Public Sub CommitsAndRollsBack()
        MakeItems("F32")
        f.ds_BeginTransaction()
        ' The rolled-back delete restores pen and the committed one removes ink, leaving only pen.
        f.ds_Delete("F32", "Id", 1)
        f.ds_Rollback()
        f.ds_BeginTransaction()
        f.ds_Delete("F32", "Id", 2)
        f.ds_Commit()
        Assert.Equal({"pen"}, f.ds_Select("SELECT Name FROM F32").Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub CloseEndsAPendingTransaction()
        MakeItems("F32c")
        f.ds_BeginTransaction()
        f.ds_Delete("F32c", "Id", 1)
        ' Closing with the transaction open must not commit it. A second helper can then delete Id
        ' 2, and the count of 1 shows Id 1 is still there.
        f.Close()
        Dim other As New MSSQLDBHelperF(cs)
        Assert.Equal(1, other.ds_Delete("F32c", "Id", 2))
        Assert.Equal(1, other.ds_Count("F32c", ""))
        other.Close()
    End Sub

    <Fact>
    Public Async Function Reads() As Task
        MakeItems("F33")
        Dim byQty = F.P("Q", 4, SqlDbType.Int)
        Assert.Equal(2, f.ds_Select("SELECT * FROM F33").Rows.Count)
        ' Only ink has Qty above 4.
        Assert.Equal("ink", (Await f.ds_SelectAsync("SELECT Name FROM F33 WHERE Qty > @Q", F.P("Q", 4, SqlDbType.Int))).Rows(0)(0))
        Assert.Equal("pen", f.ds_SelectRow("SELECT * FROM F33 ORDER BY Id")("Name"))
        ' A query with no rows gives Nothing from the row readers.
        Assert.Null(Await f.ds_SelectRowAsync("SELECT * FROM F33 WHERE Id = 9"))
        Assert.Equal("ink", (Await f.Get_SingleAsync("SELECT * FROM F33 WHERE Id = @Id", {F.P("Id", 2, SqlDbType.Int)}))("Name"))
        ' The larger of 3 and 5.
        Assert.Equal(5, f.ds_SelectValue("SELECT MAX(Qty) FROM F33"))
        Assert.Equal("pen", Await f.ds_SelectValueAsync("SELECT Name FROM F33 WHERE Id = 1"))
        Using r = f.ds_DataReader("SELECT Name FROM F33 ORDER BY Id")
            Assert.True(r.Read()) : Assert.Equal("pen", r(0))
        End Using
        Using r = Await f.ds_DataReaderAsync("SELECT Name FROM F33 ORDER BY Id DESC")
            Assert.True(r.Read()) : Assert.Equal("ink", r(0))
        End Using
        Using r = Await f.ds_SqlDataReaderAsync("SELECT COUNT(*) FROM F33", {})
            Assert.True(r.Read()) : Assert.Equal(2, r(0))
        End Using
    End Function

    <Fact>
    Public Async Function Writes() As Task
        MakeItems("F34")
        Assert.Equal(1, Await f.ds_InsertAsync("F34", F.P("Id", 3, SqlDbType.Int), F.P("Name", "cap")))
        Assert.Equal(1, f.ds_Update("F34", "Id", 3, F.P("Name", "lid")))
        Assert.Equal(1, Await f.ds_UpdateAsync("F34", "Id", 3, F.P("Qty", 8, SqlDbType.Int)))
        Assert.Equal(1, f.ds_UpdateColumn("F34", "Id", 2, "Qty", 0))
        f.ds_DeleteSoft("F34", "Id", 1)
        Assert.Equal("D", f.ds_SelectValue("SELECT Status FROM F34 WHERE Id = 1"))
        f.ds_Activate("F34", "Id", 1)
        Assert.Equal("A", f.ds_SelectValue("SELECT Status FROM F34 WHERE Id = 1"))
        f.ds_Deactivate("F34", "Id", 1)
        Assert.Equal("I", f.ds_SelectValue("SELECT Status FROM F34 WHERE Id = 1"))
        f.ds_Approve("F34", "Id", 1) : f.ds_Lock("F34", "Id", 1)
        Assert.Equal({True, True}, {f.ds_SelectValue("SELECT Approved FROM F34 WHERE Id = 1"), f.ds_SelectValue("SELECT IsLocked FROM F34 WHERE Id = 1")})
        f.ds_Reject("F34", "Id", 1) : f.ds_Unlock("F34", "Id", 1)
        Assert.Equal({False, False}, {f.ds_SelectValue("SELECT Approved FROM F34 WHERE Id = 1"), f.ds_SelectValue("SELECT IsLocked FROM F34 WHERE Id = 1")})
        ' Row 3 ends as lid with Qty 8 after the insert and the two updates.
        Assert.Equal(1, f.ds_Delete("F34", "Id", 2))
        Assert.Equal({"lid", "8"}, {f.ds_SelectValue("SELECT Name FROM F34 WHERE Id = 3"), f.ds_SelectValue("SELECT Qty FROM F34 WHERE Id = 3").ToString()})
    End Function

    <Fact>
    Public Async Function Aggregates() As Task
        MakeItems("F35")
        Dim none = Array.Empty(Of MSSQLDBHelperF.DBParameter)()
        ' The match on "PEN" depends on the server comparing text without regard to case.
        Assert.True(f.ds_Exists("F35", "Name = @N", F.P("N", "PEN")))
        Assert.False(Await f.ds_ExistsAsync("F35", "Qty > 9"))
        Assert.True(Await f.ds_SelectExistAsync("F35", "Qty = 5", none))
        Assert.Equal(2, f.ds_Count("F35", ""))
        Assert.Equal(1, Await f.ds_CountAsync("F35", "Qty > 4"))
        ' A blank condition counts every row.
        Assert.Equal(2, Await f.GetRecordCountAsync("F35", " ", none))
        Assert.Equal({5, 3}, {f.ds_Max("F35", "Qty", ""), f.ds_Min("F35", "Qty", "")})
        ' 3 plus 5 is 8; with no matching row the sum is 0 rather than NULL.
        Assert.Equal(8D, f.ds_Sum("F35", "Qty", ""))
        Assert.Equal(0D, f.ds_Sum("F35", "Qty", "Id = 9"))
        ' AVG over the INT column Id gives (1 + 2) / 2, truncated to 1 by the server's integer
        ' arithmetic.
        Assert.Equal(1D, f.ds_Avg("F35", "Id", ""))
        ' The distinct quantities are 3 and 5.
        Assert.Equal(2, f.ds_DistinctCount("F35", "Qty", "Qty > 0"))
    End Function

    <Fact>
    Public Async Function RunsStatements() As Task
        MakeItems("F36")
        ' The first update touches both rows, the delete removes Id 1, and the last update touches
        ' the one row left.
        Assert.Equal(2, f.ds_ExecuteSQL("UPDATE F36 SET Qty = Qty + 1"))
        Assert.Equal(1, Await f.ds_ExecuteSQLAsync("DELETE FROM F36 WHERE Id = @Id", F.P("Id", 1, SqlDbType.Int)))
        Assert.Equal(1, Await f.ExecuteNonQueryAsync("UPDATE F36 SET Name = @N", {F.P("N", "x")}))
        Assert.Equal("x", f.ds_SelectValue("SELECT Name FROM F36"))
    End Function

    <Fact>
    Public Async Function WritesJsonAndXmlFromTheDatabase() As Task
        MakeItems("F37")
        Dim sql = "SELECT Id, Name FROM F37 WHERE Id = 1"
        ' The JSON is an array of objects keyed by column name.
        Dim rows = f.JSONToObject(Of List(Of Dictionary(Of String, Object)))(f.ds_JSON(sql))
        Assert.Equal("pen", rows(0)("Name"))
        Assert.Equal(f.ds_JSON(sql), Await f.ds_JSONAsync(sql))
        Assert.Equal(f.ds_JSON(sql), Await f.ds_SelectJSONAsync(sql, {}))
        Dim table As New DataTable()
        ' The Id column reads back as Integer, so the XML carries its schema along with the rows.
        table.ReadXml(New IO.StringReader(f.ds_XML(sql)))
        Assert.Equal(GetType(Integer), table.Columns("Id").DataType)
        Assert.Contains("<Name>pen</Name>", Await f.ds_XMLAsync(sql))
        Assert.Contains("<Name>pen</Name>", Await f.ds_SelectXMLAsync(sql, {}))
    End Function

    <Fact>
    Public Sub ReadsServerValuesAndRetries()
        f.ds_ExecuteSQL("CREATE TABLE F39 (Id INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(10))")
        ' Both server clocks are checked against this machine's clock, allowing a minute either
        ' way.
        Assert.InRange(f.ServerDate(), Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
        Assert.InRange(f.ServerUTCDate(), Date.UtcNow.AddMinutes(-1), Date.UtcNow.AddMinutes(1))
        f.ds_ExecuteSQL("INSERT INTO F39 (Name) VALUES ('a'); INSERT INTO F39 (Name) VALUES ('b')")
        ' After two inserts in one batch, both identity readings give 2.
        Assert.Equal(2, f.ds_Identity())
        Assert.Equal(2, f.ds_ScopeIdentity())
        f.ds_Insert("F39", F.P("Name", "c"))
        ' After the parameterized insert of c the readings differ: one gives 3 and the other stays
        ' at 2.
        Assert.Equal({3, 2}, {f.ds_Identity(), f.ds_ScopeIdentity()})
        Dim calls = 0
        ' The first call throws on the missing table and the second returns 7, so Retry runs the
        ' function twice.
        Assert.Equal(7, f.Retry(Function()
                                    calls += 1
                                    If calls < 2 Then f.ds_ExecuteSQL("INSERT INTO Missing VALUES (1)")
                                    Return 7
                                End Function))
        Assert.Equal(2, calls)
        ' With a limit of 2 and every attempt failing, the error escapes and LastError names the
        ' table.
        Assert.ThrowsAny(Of Exception)(Function() f.Retry(Function() f.ds_ExecuteSQL("INSERT INTO Missing VALUES (1)"), 2))
        Assert.Contains("Missing", f.LastError)
    End Sub

End Class
