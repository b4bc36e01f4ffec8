Imports System.Data.SqlClient
Imports DevExpress.PelvoVik
Imports Xunit

''' <summary>MSSQLDBHelper, MSSQLDBHelperA and MSSQLDBHelperB against the stand-in.</summary>
<Collection("db")>
Public Class HelperTests
    ''' <summary>
    ''' The shared fixture, which supplies the server's connection string.
    ''' </summary>
    Private ReadOnly db As StandIn

    Public Sub New(db As StandIn)
        Me.db = db
    End Sub

    <Fact>
    Public Sub Helper_RunsTextSql()
        Dim h As New MSSQLDBHelper(db.ConnectionString)
        h.ExecuteNonQuery("CREATE TABLE H1 (Id INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(50), Qty INT)")
        Assert.Equal(1, h.ExecuteNonQuery("INSERT INTO H1 (Name, Qty) VALUES (@N, @Q)", {New SqlParameter("@N", "pen"), New SqlParameter("@Q", 3)}))
        ' "PEN" finds "pen" because the server compares this text without regard to case.
        Assert.Equal(3, h.ExecuteScalar("SELECT Qty FROM H1 WHERE Name = @N", {New SqlParameter("@N", "PEN")}))
        Assert.Equal("pen", h.ExecuteQuery("SELECT * FROM H1").Rows(0)("Name"))
        ' Errors come back as plain Exceptions whose message starts with the method's name.
        Dim ex = Assert.Throws(Of Exception)(Sub() h.ExecuteQuery("SELECT * FROM NoSuchTable"))
        Assert.StartsWith("ExecuteQuery Error: ", ex.Message)
        Assert.StartsWith("ExecuteScalar Error: ", Assert.Throws(Of Exception)(Sub() h.ExecuteScalar("SELECT x FROM H1")).Message)
    End Sub

    ''' <summary>
    ''' The Name and Qty properties match the H3 columns, which is all the reflective Insert and
    ''' Update are given.
    ''' </summary>
    Public Class Item
        Public Property Name As String
        Public Property Qty As Integer
    End Class

    <Fact>
    Public Sub Helper_WritesEntitiesByReflection()
        Dim h As New MSSQLDBHelper(db.ConnectionString)
        h.ExecuteNonQuery("CREATE TABLE H3 (Name NVARCHAR(50), Qty INT)")
        Assert.Equal(1, h.Insert("H3", New Item With {.Name = "ink", .Qty = 2}))
        ' Update takes its row filter as raw SQL text.
        Assert.Equal(1, h.Update("H3", New Item With {.Name = "ink", .Qty = 5}, "Name = 'ink'"))
        Assert.Equal(5, h.Selectx("H3", "Name = 'ink'").Rows(0)("Qty"))
        Assert.Equal(1, h.Delete("H3", "Qty = 5"))
        ' Selectx without a filter returns every row, and none are left after the delete.
        Assert.Equal(0, h.Selectx("H3").Rows.Count)
    End Sub

    <Fact>
    Public Sub HelperA_RunsTextSqlWithParameterLists()
        Dim cs = db.ConnectionString
        ' MSSQLDBHelperA is shared and takes the connection string on each call.
        MSSQLDBHelperA.ExecuteNonQuery(cs, "CREATE TABLE A4 (Name NVARCHAR(50), Price DECIMAL(10,2))")
        Assert.Equal(1, MSSQLDBHelperA.ExecuteNonQuery(cs, "INSERT INTO A4 VALUES (@N, @P)", New List(Of SqlParameter) From {New SqlParameter("@N", "cap"), New SqlParameter("@P", 2.5D)}))
        Assert.Equal(2.5D, CDec(MSSQLDBHelperA.ExecuteScalar(cs, "SELECT Price FROM A4")))
        Assert.Equal("cap", MSSQLDBHelperA.ExecuteQuery(cs, "SELECT Name FROM A4 WHERE Price > @P", New List(Of SqlParameter) From {New SqlParameter("@P", 1)}).Rows(0)(0))
        ' Each kind of call wraps its failure in ApplicationException with its own prefix: read,
        ' write or scalar.
        Assert.StartsWith("Database read error: ", Assert.Throws(Of ApplicationException)(Sub() MSSQLDBHelperA.ExecuteQuery(cs, "SELECT * FROM Missing")).Message)
        Assert.StartsWith("Database write error: ", Assert.Throws(Of ApplicationException)(Sub() MSSQLDBHelperA.ExecuteNonQuery(cs, "DELETE FROM Missing")).Message)
        Assert.StartsWith("Database scalar error: ", Assert.Throws(Of ApplicationException)(Sub() MSSQLDBHelperA.ExecuteScalar(cs, "SELECT 1 FROM Missing")).Message)
    End Sub

    <Fact>
    Public Async Function HelperB_RunsTextSqlAsync() As Task
        Dim b As New MSSQLDBHelperB(db.ConnectionString)
        Await b.ExecuteText("CREATE TABLE B6 (Id BIGINT, Note NVARCHAR(20))")
        ' A Nothing value is stored as NULL.
        Assert.Equal(1, Await b.ExecuteText("INSERT INTO B6 VALUES (@I, @N)", MSSQLDBHelperB.P("@I", 5L), MSSQLDBHelperB.P("@N", Nothing)))
        ' The BIGINT 5 converts to Integer.
        Assert.Equal(5, Await b.ScalarText(Of Integer)("SELECT Id FROM B6"))
        ' A NULL comes back as Nothing for String.
        Assert.Null(Await b.ScalarText(Of String)("SELECT Note FROM B6"))
        ' No row gives the type's default, 0.
        Assert.Equal(0, Await b.ScalarText(Of Integer)("SELECT Id FROM B6 WHERE Id = 99"))
        Dim dt = Await b.SelectText("SELECT Id, Note FROM B6 WHERE Id = @I", MSSQLDBHelperB.P("@I", 5))
        ' Inside a DataTable the NULL stays DBNull.Value.
        Assert.Equal(DBNull.Value, dt.Rows(0)("Note"))
    End Function

End Class
