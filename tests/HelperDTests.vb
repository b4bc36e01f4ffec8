Imports System.Data.SqlClient
Imports DevExpress.PelvoVik
Imports Xunit

''' <summary>MSSQLDBHelperD and DbTransactionHelper against the stand-in.</summary>
<Collection("db")>
Public Class HelperDTests
    Private ReadOnly d As MSSQLDBHelperD

    Public Sub New(db As StandIn)
        ' Each test gets its own helper built from the shared connection string.
        d = New MSSQLDBHelperD(db.ConnectionString)
    End Sub

    <Fact>
    Public Async Function HelperD_RunsTextSql() As Task
        Await d.ExecuteAsync("CREATE TABLE D9 (Id UNIQUEIDENTIFIER, Name NVARCHAR(50), Qty INT)")
        Dim id = Guid.NewGuid()
        ' ExecuteAsync returns the rows affected, and the static P builds each named parameter.
        Assert.Equal(1, Await d.ExecuteAsync("INSERT INTO D9 VALUES (@Id, @N, @Q)", MSSQLDBHelperD.P("@Id", id), MSSQLDBHelperD.P("@N", "ruler"), MSSQLDBHelperD.P("@Q", 4)))
        ' ScalarAsync(Of T) converts the first column of the first row to T.
        Assert.Equal(id, Await d.ScalarAsync(Of Guid)("SELECT Id FROM D9"))
        Assert.Equal(4, Await d.ScalarAsync(Of Integer)("SELECT Qty FROM D9 WHERE Id = @Id", MSSQLDBHelperD.P("@Id", id)))
        Assert.Equal("ruler", Await d.ScalarStringAsync("SELECT Name FROM D9"))
        Assert.Equal("ruler", Await d.QueryStringAsync("SELECT Name FROM D9 WHERE Qty = 4"))
        Assert.Equal(id, (Await d.QueryAsync("SELECT * FROM D9")).Rows(0)("Id"))
    End Function

    <Fact>
    Public Async Function HelperD_KeepsRowsByServerMadeGuid() As Task
        Await d.ExecuteAsync("CREATE TABLE D10 (Id UNIQUEIDENTIFIER DEFAULT NEWID() PRIMARY KEY, Name NVARCHAR(50))")
        ' The key comes from the column default, and InsertGuidAsync returns that value. It also
        ' accepts a schema-qualified name.
        Dim id = Await d.InsertGuidAsync("dbo.D10", New Dictionary(Of String, Object) From {{"Name", "a"}})
        Assert.NotEqual(Guid.Empty, id)
        Assert.Equal("a", (Await d.FindByGuidAsync("D10", id)).Rows(0)("Name"))
        Assert.Equal(1, Await d.UpdateByGuidAsync("D10", id, New Dictionary(Of String, Object) From {{"Name", "b"}}))
        Assert.Equal("b", (Await d.FindByGuidAsync("D10", id)).Rows(0)("Name"))
        Assert.True(Await d.ExistsByGuidAsync("D10", id))
        Assert.Equal(1, Await d.DeleteByGuidAsync("D10", id))
        Assert.False(Await d.ExistsByGuidAsync("D10", id))
    End Function

    <Fact>
    Public Async Function HelperD_KeepsRowsByClientMadeGuid() As Task
        Await d.ExecuteAsync("CREATE TABLE D11 (Key1 UNIQUEIDENTIFIER PRIMARY KEY, Name NVARCHAR(50))")
        ' Key1 has no default, so the Guid that InsertAsync returns for the named key column must
        ' be the one it wrote.
        Dim id = Await d.InsertAsync("D11", New Dictionary(Of String, Object) From {{"Name", "x"}}, "Key1")
        Assert.Equal("x", (Await d.GetByIdAsync("D11", "Key1", id)).Rows(0)("Name"))
        ' The update's key1 entry differs only in case from the key column. The row is still found
        ' by the old id afterwards, so the key was not changed.
        Assert.Equal(1, Await d.UpdateAsync("D11", "Key1", id, New Dictionary(Of String, Object) From {{"key1", Guid.NewGuid()}, {"Name", "y"}}))
        Assert.Equal("y", (Await d.GetByIdAsync("D11", "Key1", id)).Rows(0)("Name"))
        Assert.True(Await d.ExistsAsync("D11", "Key1", id))
        Assert.Equal(1, Await d.DeleteAsync("D11", "Key1", id))
        Assert.False(Await d.ExistsAsync("D11", "Key1", id))
    End Function

    <Fact>
    Public Async Function HelperD_CommitsOrRollsBackTransactions() As Task
        Await d.ExecuteAsync("CREATE TABLE D14 (Name NVARCHAR(50))")
        ' InTransactionAsync commits both inserts, with and without parameters, once the lambda
        ' finishes.
        Await d.InTransactionAsync(Async Function(tx)
                                       Await tx.ExecuteAsync("INSERT INTO D14 VALUES (@N)", MSSQLDBHelperD.P("@N", "kept"))
                                       Await tx.ExecuteAsync("INSERT INTO D14 VALUES ('kept without parameters')")
                                   End Function)
        ' RunTransactionAsync hands the lambda an object to run statements on, and its insert is
        ' committed the same way.
        Await d.RunTransactionAsync(Async Function(dialect)
                                        Await dialect.ExecuteAsync("INSERT INTO D14 VALUES (@N)", MSSQLDBHelperD.P("@N", "kept too"))
                                    End Function)
        Await Assert.ThrowsAsync(Of InvalidOperationException)(
            Function() d.InTransactionAsync(Async Function(tx)
                                                ' When the lambda throws, its insert is rolled back,
                                                ' and the same exception type reaches the caller.
                                                ' The same holds for RunTransactionAsync below.
                                                Await tx.ExecuteAsync("INSERT INTO D14 VALUES (@N)", MSSQLDBHelperD.P("@N", "lost"))
                                                Throw New InvalidOperationException()
                                            End Function))
        Await Assert.ThrowsAsync(Of InvalidOperationException)(
            Function() d.RunTransactionAsync(Async Function(dialect)
                                                 Await dialect.ExecuteAsync("INSERT INTO D14 VALUES ('lost')")
                                                 Throw New InvalidOperationException()
                                             End Function))
        ' Sorted by name, only the three committed values remain, and both "lost" rows are gone.
        Dim names = (Await d.QueryAsync("SELECT Name FROM D14 ORDER BY Name")).Rows.Cast(Of DataRow)().Select(Function(r) r(0))
        Assert.Equal({"kept", "kept too", "kept without parameters"}, names)
    End Function

End Class
