Imports System.Data.SqlClient
Imports DevExpress.PelvoVik
Imports Xunit
Imports Q = DevExpress.PelvoVik.DB24JUL2026_2

''' <summary>DB24JUL2026_2 (shared async) and DataSyncInsertUpdate against the stand-in.</summary>
<Collection("db")>
Public Class SharedQueryTests
    ''' <summary>
    ''' Connection string of the per-collection server, taken from the StandIn fixture that xUnit
    ''' injects through the constructor.
    ''' </summary>
    Private ReadOnly cs As String

    ''' <summary>
    ''' xUnit passes the one StandIn shared by every class in the "db" collection, so all tests
    ''' share one database and each creates its own table name (Q40, Q42, S46).
    ''' </summary>
    Public Sub New(server As StandIn)
        cs = server.ConnectionString
    End Sub

    <Fact>
    Public Async Function RunsTypedTextQueries() As Task
        Await Q.ExecuteNonQueryAsync(cs, "CREATE TABLE Q40 (Id INT, Name NVARCHAR(20), Price DECIMAL(10,2), Made DATETIME, Ok BIT)")
        Await Q.ExecuteNonQueryAsync(cs, "INSERT INTO Q40 VALUES (1, 'pen', 2.5, @D, 1)", Q.P("@D", New Date(2026, 7, 24)))
        Assert.Equal("pen", (Await Q.ExecuteTableAsync(cs, "SELECT * FROM Q40")).Rows(0)("Name"))
        Assert.Equal(1, (Await Q.ExecuteFirstAsync(cs, "SELECT * FROM Q40 WHERE Name = @N", Q.P("@N", "pen")))("Id"))
        ' ExecuteFirstAsync gives Nothing rather than throwing when no row matches.
        Assert.Null(Await Q.ExecuteFirstAsync(cs, "SELECT * FROM Q40 WHERE Id = 2"))
        Assert.Equal(1, Await Q.ExecuteScalarAsync(cs, "SELECT Id FROM Q40"))
        Assert.Equal(1, Await Q.ExecuteIntegerAsync(cs, "SELECT Id FROM Q40"))
        ' With no row, ExecuteIntegerAsync yields 0 and ExecuteStringAsync yields "", and a NULL
        ' money value yields 0D.
        Assert.Equal(0, Await Q.ExecuteIntegerAsync(cs, "SELECT Id FROM Q40 WHERE Id = 2"))
        Assert.Equal(2.5D, Await Q.ExecuteDecimalAsync(cs, "SELECT Price FROM Q40"))
        Assert.Equal(2.5D, Await Q.ExecuteAmountAsync(cs, "SELECT Price FROM Q40"))
        Assert.Equal(0D, Await Q.ExecuteMoneyAsync(cs, "SELECT NULL"))
        Assert.Equal("pen", Await Q.ExecuteStringAsync(cs, "SELECT Name FROM Q40"))
        Assert.Equal("", Await Q.ExecuteStringAsync(cs, "SELECT Name FROM Q40 WHERE Id = 2"))
        Assert.Equal(New Date(2026, 7, 24), Await Q.ExecuteDateAsync(cs, "SELECT Made FROM Q40"))
        Assert.True(Await Q.ExecuteBooleanAsync(cs, "SELECT Ok FROM Q40"))
        ' The pair distinguishes the two empty cases: ExecuteObjectAsync hands back DBNull.Value
        ' for a SQL NULL, while ExecuteValueAsync gives Nothing when no row comes back.
        Assert.Equal(DBNull.Value, Await Q.ExecuteObjectAsync(cs, "SELECT NULL"))
        Assert.Null(Await Q.ExecuteValueAsync(cs, "SELECT Id FROM Q40 WHERE Id = 2"))
        Assert.Equal(1, Await Q.ExecuteNonScalarAsync(cs, "SELECT COUNT(*) FROM Q40"))
        ' ExecuteTestAsync reads the count as a condition, so a count of 0 gives False.
        Assert.False(Await Q.ExecuteTestAsync(cs, "SELECT COUNT(*) FROM Q40 WHERE Id = 2"))
        ' The error is wrapped in a plain Exception prefixed "ExecuteScalarAsync: " with the
        ' SqlException kept as InnerException, showing that ExecuteIntegerAsync routes through
        ' ExecuteScalarAsync.
        Dim ex = Await Assert.ThrowsAsync(Of Exception)(Function() Q.ExecuteIntegerAsync(cs, "SELECT Id FROM Nowhere"))
        Assert.StartsWith("ExecuteScalarAsync: ", ex.Message)
        Assert.IsType(Of SqlException)(ex.InnerException)
    End Function

    <Fact>
    Public Async Function RunsStatements() As Task
        Await Q.ExecuteNonQueryAsync(cs, "CREATE TABLE Q42 (Id INT, Name NVARCHAR(20))")
        Assert.True(Await Q.InsertRecordAsync(cs, "INSERT INTO Q42 VALUES (@I, @N)", Q.P("@I", 1), Q.P("@N", "a")))
        Assert.True(Await Q.SaveRecordAsync(cs, "INSERT INTO Q42 VALUES (2, 'b')"))
        Assert.True(Await Q.UpdateRecordAsync(cs, "UPDATE Q42 SET Name = 'c' WHERE Id = 2"))
        ' SET Name = Name still counts both rows as affected, so the result is 2 though nothing
        ' changes.
        Assert.Equal(2, Await Q.ExecuteRowCountAsync(cs, "UPDATE Q42 SET Name = Name"))
        ' No row has Id 9, so zero affected rows gives False.
        Assert.False(Await Q.ExecuteNonQueryTestAsync(cs, "UPDATE Q42 SET Name = 'x' WHERE Id = 9"))
        Assert.True(Await Q.ExecuteSuccessAsync(cs, "UPDATE Q42 SET Name = 'd' WHERE Id = 1"))
        Assert.True(Await Q.DeleteRecordAsync(cs, "DELETE FROM Q42 WHERE Id = 1"))
        ' The second delete affects no row, so False: these booleans report whether any row was
        ' affected.
        Assert.False(Await Q.DeleteRecordAsync(cs, "DELETE FROM Q42 WHERE Id = 1"))
        Dim ex = Await Assert.ThrowsAsync(Of Exception)(Function() Q.UpdateRecordAsync(cs, "UPDATE Nowhere SET a = 1"))
        ' Two nested prefixes show UpdateRecordAsync wrapping an error already wrapped by
        ' ExecuteNonQueryAsync.
        Assert.StartsWith("UpdateRecordAsync: ExecuteNonQueryAsync: ", ex.Message)
    End Function

    <Fact>
    Public Async Function DataSync_RunsThePreparedCommand() As Task
        Await Q.ExecuteNonQueryAsync(cs, "CREATE TABLE S46 (Id INT, Name NVARCHAR(20))")
        Await Q.ExecuteNonQueryAsync(cs, "INSERT INTO S46 VALUES (1, 'a')")
        Dim sync As New DataSyncInsertUpdate With {.ConnectionString = cs}
        ' The caller fills the exposed Cmd with text and parameters before calling ExecUpdates.
        sync.Cmd.CommandText = "UPDATE S46 SET Name = @N WHERE Id = @I"
        sync.Cmd.Parameters.AddWithValue("@N", "b")
        sync.Cmd.Parameters.AddWithValue("@I", 1)
        Assert.True(Await sync.ExecUpdates())
        ' Only the value changes on the same command; Id 9 matches nothing, so False and the name
        ' stays "b".
        sync.Cmd.Parameters("@I").Value = 9
        Assert.False(Await sync.ExecUpdates())
        Assert.Equal("b", Await Q.ExecuteStringAsync(cs, "SELECT Name FROM S46"))
        Dim failing As New DataSyncInsertUpdate With {.ConnectionString = cs}
        failing.Cmd.CommandText = "UPDATE Nowhere SET a = 1"
        ' Unlike the Q methods, ExecUpdates lets the SqlException through unwrapped.
        Await Assert.ThrowsAsync(Of SqlException)(Function() failing.ExecUpdates())
        ' After a failure the command's connection must be closed again.
        Assert.Equal(ConnectionState.Closed, failing.Cmd.Connection.State)
    End Function

End Class
