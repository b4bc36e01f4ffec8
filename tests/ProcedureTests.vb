Imports System.Data.SqlClient
Imports DevExpress.PelvoVik
Imports Xunit
Imports DB = DevExpress.PelvoVik.MSSQLDBHelperE
Imports F = DevExpress.PelvoVik.MSSQLDBHelperF
Imports Q = DevExpress.PelvoVik.DB24JUL2026_2

''' <summary>Stored procedures through each class of the library, against the stand-in.</summary>
<Collection("db")>
Public Class ProcedureTests
    ''' <summary>
    ''' The connection string of the shared fixture, used by every helper below.
    ''' </summary>
    Private ReadOnly cs As String

    Public Sub New(server As StandIn)
        cs = server.ConnectionString
    End Sub

    ''' <summary>A table of items and three procedures on it: one that selects, one that adds, one that counts.</summary>
    Private Sub MakeProcedures(prefix As String)
        Dim h As New MSSQLDBHelper(cs)
        h.ExecuteNonQuery($"CREATE TABLE {prefix}Item (Id INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(50), Qty INT)")
        ' Add inserts a row, writes its identity to @NewId and returns that value plus 100, so the
        ' first row gives 1 and returns 101. Qty defaults to 1.
        h.ExecuteNonQuery($"CREATE PROCEDURE [dbo].[{prefix}Add] @Name NVARCHAR(50), @Qty INT = 1, @NewId INT OUTPUT AS
BEGIN
    INSERT INTO {prefix}Item (Name, Qty) VALUES (@Name, @Qty);
    SET @NewId = SCOPE_IDENTITY();
    RETURN @NewId + 100;
END")
        ' List defaults @MinQty to 0, so a call without arguments returns every row, sorted by
        ' Name.
        h.ExecuteNonQuery($"CREATE PROCEDURE {prefix}List @MinQty INT = 0 AS SELECT Name, Qty FROM {prefix}Item WHERE Qty >= @MinQty ORDER BY Name")
        ' Count returns one value through its last SELECT; NOCOUNT keeps row counts out of the
        ' results.
        h.ExecuteNonQuery($"CREATE PROCEDURE {prefix}Count @Name NVARCHAR(50) AS
    SET NOCOUNT ON;
    DECLARE @n INT = 0;
    SELECT @n = COUNT(*) FROM {prefix}Item WHERE Name = @Name;
    SELECT @n")
    End Sub

    <Fact>
    Public Sub Helper_RunsProcedures()
        MakeProcedures("P2")
        Dim h As New MSSQLDBHelper(cs)
        ' The output parameter's Value is read back after the call.
        Dim id As New SqlParameter("@NewId", SqlDbType.Int) With {.Direction = ParameterDirection.Output}
        Assert.Equal(1, h.ExecuteStoredProcedureNonQuery("P2Add", {New SqlParameter("@Name", "pen"), New SqlParameter("@Qty", 4), id}))
        Assert.Equal(1, id.Value)
        ' The lowercase @minqty is accepted for @MinQty.
        Assert.Equal("pen", h.ExecuteStoredProcedure("P2List", {New SqlParameter("@minqty", 2)}).Rows(0)("Name"))
        ' Server errors pass through under the "ExecuteStoredProcedure Error: " prefix and keep
        ' the server's text.
        Dim ex = Assert.Throws(Of Exception)(Sub() h.ExecuteStoredProcedure("P2List", {New SqlParameter("@Nope", 2)}))
        Assert.StartsWith("ExecuteStoredProcedure Error: ", ex.Message)
        Assert.Contains("@Nope is not a parameter", ex.Message)
        ' Add with no parameters fails on the missing @Name, and an unknown procedure is reported
        ' by its name.
        Assert.Contains("expects parameter '@Name'", Assert.Throws(Of Exception)(Sub() h.ExecuteStoredProcedureNonQuery("P2Add")).Message)
        Assert.Contains("Could not find stored procedure 'Missing'", Assert.Throws(Of Exception)(Sub() h.ExecuteStoredProcedureNonQuery("Missing")).Message)
    End Sub

    <Fact>
    Public Async Function HelperB_RunsProcedures() As Task
        MakeProcedures("P7")
        Dim b As New MSSQLDBHelperB(cs)
        ' Passing Nothing for the output parameter sends NULL in, which Add overwrites.
        Assert.Equal(1, Await b.ExecuteSP("P7Add", MSSQLDBHelperB.P("@Name", "ink"), MSSQLDBHelperB.P("@NewId", Nothing)))
        Assert.Equal("ink", (Await b.SelectSP("P7List")).Rows(0)("Name"))
        Assert.Equal(1, Await b.ScalarSP(Of Integer)("P7Count", MSSQLDBHelperB.P("@Name", "INK")))
    End Function

    <Fact>
    Public Async Function HelperB_RunsStatementsWrittenWithoutSemicolons() As Task
        Dim b As New MSSQLDBHelperB(cs)
        Await b.ExecuteText("CREATE TABLE P6Fruit (Name NVARCHAR(20), Qty INT)")
        Await b.ExecuteText("CREATE TABLE P6Big (Name NVARCHAR(20))")
        ' Two INSERTs on separate lines with no semicolon run as one batch and report 2 rows.
        Assert.Equal(2, Await b.ExecuteText("INSERT INTO P6Fruit VALUES ('kiwi', 3)" & vbCrLf & "INSERT INTO P6Fruit VALUES ('fig', 5)"))
        ' kiwi goes from 3 to 4.
        Assert.Equal(1, Await b.ExecuteText("UPDATE P6Fruit" & vbCrLf & "SET Qty = Qty + 1" & vbCrLf & "WHERE Name = 'kiwi'"))
        ' kiwi (4) and fig (5) both pass Qty > 3, so both are copied.
        Assert.Equal(2, Await b.ExecuteText("INSERT INTO P6Big (Name)" & vbLf & "SELECT Name FROM P6Fruit WHERE Qty > 3"))
        ' UNION drops the duplicates, leaving two names.
        Assert.Equal(2, (Await b.SelectText("SELECT Name FROM P6Fruit" & vbLf & "UNION" & vbLf & "SELECT Name FROM P6Big")).Rows.Count)
        Await b.ExecuteText("CREATE PROCEDURE P6AtLeast @Min INT AS BEGIN" & vbCrLf & "SET NOCOUNT ON" & vbCrLf & "DECLARE @m INT" & vbCrLf &
                            "SET @m = @Min" & vbCrLf & "SELECT Name FROM P6Fruit WHERE Qty >= @m ORDER BY Name" & vbCrLf & "END")
        ' With @Min 4 both fruits qualify and come back sorted: fig, kiwi.
        Assert.Equal({"fig", "kiwi"}, (Await b.SelectSP("P6AtLeast", MSSQLDBHelperB.P("@Min", 4))).Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
    End Function

    <Fact>
    Public Async Function HelperD_RunsProceduresWithOutAndReturnValue() As Task
        MakeProcedures("P12")
        Dim d As New MSSQLDBHelperD(cs)
        ' Out and ReturnValue build parameters filled in by the call: @NewId becomes 1 and the
        ' return value 1 + 100 = 101.
        Dim newId = MSSQLDBHelperD.Out("@NewId", SqlDbType.Int)
        Dim status = MSSQLDBHelperD.ReturnValue()
        Assert.Equal(1, Await d.ProcedureExecuteAsync("P12Add", MSSQLDBHelperD.P("@Name", "cap"), newId, status))
        Assert.Equal({1, 101}, {newId.Value, status.Value})
        ' A schema-qualified name also works.
        Assert.Equal(1, Await d.ExecuteStoredProcAsync("dbo.P12Add", MSSQLDBHelperD.P("@Name", "lid"), MSSQLDBHelperD.P("@NewId", Nothing)))
        ' cap and lid both have the default Qty 1, so List gives two rows; with @MinQty 1 the
        ' second by name is lid.
        Assert.Equal(2, (Await d.ProcedureTableAsync("P12List")).Rows.Count)
        Assert.Equal("lid", (Await d.QueryStoredProcAsync("P12List", MSSQLDBHelperD.P("@MinQty", 1))).Rows(1)("Name"))
        Assert.Equal(1, Await d.ProcedureScalarAsync(Of Integer)("P12Count", MSSQLDBHelperD.P("@Name", "cap")))
        Assert.Equal(0, Await d.ScalarStoredProcAsync(Of Integer)("P12Count", MSSQLDBHelperD.P("@Name", "none")))
    End Function

    <Fact>
    Public Async Function HelperD_RunsProceduresInTransactions() As Task
        MakeProcedures("P14")
        Dim d As New MSSQLDBHelperD(cs)
        ' Both transactions that succeed commit their row.
        Await d.InTransactionAsync(Function(tx) tx.ProcedureExecuteAsync("P14Add", MSSQLDBHelperD.P("@Name", "kept"), MSSQLDBHelperD.P("@NewId", Nothing)))
        Await d.RunTransactionAsync(Function(dialect) dialect.ExecuteStoredProcAsync("P14Add", MSSQLDBHelperD.P("@Name", "kept too"), MSSQLDBHelperD.P("@NewId", Nothing)))
        ' When the delegate throws, the exception reaches the caller with its own type and 'lost'
        ' is rolled back, so List sees only the two kept rows.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(
            Function() d.RunTransactionAsync(Async Function(dialect)
                                                 Await dialect.ExecuteStoredProcAsync("P14Add", MSSQLDBHelperD.P("@Name", "lost"), MSSQLDBHelperD.P("@NewId", Nothing))
                                                 Throw New InvalidOperationException()
                                             End Function))
        Assert.Equal(2, (Await d.ProcedureTableAsync("P14List")).Rows.Count)
    End Function

    <Fact>
    Public Sub HelperE_RunsProcedures()
        MakeProcedures("P17")
        ' MSSQLDBHelperE is shared, so its connection string is set here before use.
        DB.ConnectionString = cs
        Assert.Equal(1, DB.SPExec("P17Add", DB.P("@Name", "pen"), DB.P("@NewId", Nothing)))
        Assert.Equal("pen", DB.SP("P17List", DB.P("@MinQty", 1)).Rows(0)("Name"))
        Assert.Equal(1, DB.SPScalar("P17Count", DB.P("@Name", "pen")))
    End Sub

    <Fact>
    Public Async Function HelperF_RunsProcedures() As Task
        MakeProcedures("P36")
        Dim f As New MSSQLDBHelperF(cs)
        ' Parameters are named without @. pen gets Qty 2, while ink and cap take the default 1.
        Assert.Equal(1, f.ds_ExecuteSP("P36Add", F.P("Name", "pen"), F.P("Qty", 2, SqlDbType.Int), F.P("NewId", Nothing, SqlDbType.Int)))
        Assert.Equal(1, Await f.ds_ExecuteSPAsync("P36Add", F.P("Name", "ink"), F.P("NewId", Nothing, SqlDbType.Int)))
        Assert.Equal(1, Await f.ExecuteStoredProcAsync("P36Add", {F.P("Name", "cap"), F.P("NewId", Nothing, SqlDbType.Int)}))
        ' Only pen reaches @MinQty 2.
        Assert.Equal({"pen"}, f.ds_SPTable("P36List", F.P("MinQty", 2, SqlDbType.Int)).Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
        Assert.Equal(1, f.ds_SPValue("P36Count", F.P("Name", "cap")))
        f.Close()
    End Function

    <Fact>
    Public Async Function SharedQueries_RunProcedureTwins() As Task
        MakeProcedures("P41")
        ' These shared methods take the connection string first; InsertRecordAsync runs plain EXEC
        ' text and reports True.
        Assert.True(Await Q.InsertRecordAsync(cs, "EXEC P41Add @Name = 'pen', @Qty = 3, @NewId = NULL"))
        Assert.Equal(1, Await Q.ExecuteNonQuerySPAsync(cs, "P41Add", Q.P("@Name", "ink"), Q.P("@Qty", 2), Q.P("@NewId", Nothing)))
        Assert.Equal(1, Await Q.ExecuteRowCountSPAsync(cs, "P41Add", Q.P("@Name", "cap"), Q.P("@NewId", Nothing)))
        Assert.True(Await Q.ExecuteNonQueryTestSPAsync(cs, "P41Add", Q.P("@Name", "lid"), Q.P("@NewId", Nothing)))
        Assert.True(Await Q.ExecuteSuccessSPAsync(cs, "P41Add", Q.P("@Name", "box"), Q.P("@NewId", Nothing)))
        ' Five Add calls ran: pen 3, ink 2, and cap, lid and box at 1.
        Assert.Equal(5, (Await Q.ExecuteTableSPAsync(cs, "P41List")).Rows.Count)
        ' With @MinQty 2 the rows are ink, then pen, so the first is ink.
        Assert.Equal("ink", (Await Q.ExecuteFirstSPAsync(cs, "P41List", Q.P("@MinQty", 2)))("Name"))
        ' The same count of 1 is read through each typed variant.
        Assert.Equal(1, Await Q.ExecuteScalarSPAsync(cs, "P41Count", Q.P("@Name", "pen")))
        Assert.Equal(1, Await Q.ExecuteIntegerSPAsync(cs, "P41Count", Q.P("@Name", "pen")))
        Assert.Equal(1D, Await Q.ExecuteDecimalSPAsync(cs, "P41Count", Q.P("@Name", "pen")))
        Assert.Equal(1D, Await Q.ExecuteAmountSPAsync(cs, "P41Count", Q.P("@Name", "pen")))
        Assert.Equal(1D, Await Q.ExecuteMoneySPAsync(cs, "P41Count", Q.P("@Name", "pen")))
        Assert.Equal("1", Await Q.ExecuteStringSPAsync(cs, "P41Count", Q.P("@Name", "pen")))
        Assert.True(Await Q.ExecuteBooleanSPAsync(cs, "P41Count", Q.P("@Name", "pen")))
        Assert.Equal(1, Await Q.ExecuteObjectSPAsync(cs, "P41Count", Q.P("@Name", "pen")))
        Assert.Equal(1, Await Q.ExecuteValueSPAsync(cs, "P41Count", Q.P("@Name", "pen")))
        ' A name with no rows counts 0, which the Test variant reports as False.
        Assert.Equal(0, Await Q.ExecuteNonScalarSPAsync(cs, "P41Count", Q.P("@Name", "none")))
        Assert.False(Await Q.ExecuteTestSPAsync(cs, "P41Count", Q.P("@Name", "none")))
        ' An empty result gives Date.MinValue.
        Assert.Equal(Date.MinValue, Await Q.ExecuteDateSPAsync(cs, "P41List", Q.P("@MinQty", 99)))
        ' Failures carry the "ExecuteNonQuerySPAsync: " prefix.
        Dim ex = Await Assert.ThrowsAsync(Of Exception)(Function() Q.ExecuteNonQuerySPAsync(cs, "P41Missing"))
        Assert.StartsWith("ExecuteNonQuerySPAsync: ", ex.Message)
    End Function

End Class
