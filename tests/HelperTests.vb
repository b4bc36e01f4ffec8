Imports DevExpress.PelvoVik
Imports Xunit

''' <summary>MSSQLDBHelper and MSSQLDBHelperA against the stand-in.</summary>
<Collection("db")>
Public Class HelperTests
    Private ReadOnly db As StandIn

    Public Sub New(db As StandIn)
        Me.db = db
    End Sub

    <Fact>
    Public Sub Helper_RunsTextSql()
        Dim h As New MSSQLDBHelper(db.ConnectionString)
        h.ExecuteNonQuery("CREATE TABLE H1 (Id INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(50), Qty INT)")
        Assert.Equal(1, h.ExecuteNonQuery("INSERT INTO H1 (Name, Qty) VALUES (@N, @Q)", {New SqlClient.SqlParameter("@N", "pen"), New SqlClient.SqlParameter("@Q", 3)}))
        Assert.Equal(3, h.ExecuteScalar("SELECT Qty FROM H1 WHERE Name = @N", {New SqlClient.SqlParameter("@N", "PEN")}))
        Dim dt = h.ExecuteQuery("SELECT * FROM H1")
        Assert.Equal("pen", dt.Rows(0)("Name"))
        Dim ex = Assert.Throws(Of Exception)(Sub() h.ExecuteQuery("SELECT * FROM NoSuchTable"))
        Assert.StartsWith("ExecuteQuery Error: ", ex.Message)
    End Sub

End Class
