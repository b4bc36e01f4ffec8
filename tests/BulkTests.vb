Imports DevExpress.PelvoVik
Imports Xunit
Imports DB = DevExpress.PelvoVik.MSSQLDBHelperE

''' <summary>Bulk copies and bulk updates of DataTables.</summary>
<Collection("db")>
Public Class BulkTests
    Private ReadOnly cs As String

    ''' <summary>
    ''' xUnit makes a new instance for each test. The constructor resets the helper's shared static
    ''' connection string, so a test that pointed it elsewhere cannot leak into the next test.
    ''' </summary>
    Public Sub New(server As StandIn)
        cs = server.ConnectionString
        DB.ConnectionString = cs
    End Sub

    ''' <summary>Rows keyed first, first + 1, ... with a name and a price each.</summary>
    Private Shared Function Items(first As Integer, ParamArray names As String()) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Price", GetType(Decimal))
        For i = 0 To names.Length - 1
            ' The price is the key times 1.25, so Id 3 gets 3.75, which the first test reads back.
            ' A Nothing name is stored as DBNull in the row.
            dt.Rows.Add(first + i, names(i), (first + i) * 1.25D)
        Next
        Return dt
    End Function

    ''' <summary>The table with one more row, deleted after AcceptChanges, as a grid leaves a row the user removed.</summary>
    Private Shared Function WithDeletedRow(dt As DataTable) As DataTable
        dt.Rows.Add(99, "gone", 0D)
        ' AcceptChanges first makes every row Unchanged. The following Delete then keeps row 99 in
        ' the table with RowState Deleted instead of removing it as it would an Added row. The
        ' counts below expect that row to be left out while the other, now Unchanged, rows are
        ' still written.
        dt.AcceptChanges()
        dt.Rows(dt.Rows.Count - 1).Delete()
        Return dt
    End Function

    Private Shared Function Names(sql As String) As IEnumerable(Of Object)
        ' Yields the first column of each row the query returns. The asserts compare it as an
        ' ordered sequence.
        Return DB.Table(sql).Rows.Cast(Of DataRow)().Select(Function(r) r(0))
    End Function

    <Fact>
    Public Sub HelperE_BulkInsertsThroughSqlBulkCopyAndUpdates()
        DB.Execute("CREATE TABLE B20 (Id INT PRIMARY KEY, Name NVARCHAR(50), Price DECIMAL(10,2), Note NVARCHAR(20))")
        ' The third name is Nothing, so row 3 gets a NULL Name, which the next assert sees as
        ' DBNull.
        Assert.True(DB.BulkInsert("B20", Items(1, "pen", "ink", Nothing)))
        Assert.Equal({"pen", "ink", DBNull.Value}, Names("SELECT Name FROM B20 ORDER BY Id"))
        Assert.Equal(3.75D, CDec(DB.Scalar("SELECT Price FROM B20 WHERE Id = 3")))
        ' The table passed in holds Ids 1 and 2 plus the deleted row 99. So two rows update, and
        ' Id 3 keeps its NULL name, as the next line shows.
        Assert.Equal(2, DB.BulkUpdate("B20", WithDeletedRow(Items(1, "cap", "lid")), "Id"))
        Assert.Equal({"cap", "lid", DBNull.Value}, Names("SELECT Name FROM B20 ORDER BY Id"))
        ' Inside Begin the copy joins the transaction and goes with its rollback.
        DB.Begin()
        ' The count after the rollback is still 3, so the Id 4 row did not outlive the
        ' transaction.
        DB.BulkInsert("B20", Items(4, "cup"))
        DB.RollBack()
        Assert.Equal(3, DB.Value(Of Integer)("SELECT COUNT(*) FROM B20"))
        ' A copy into a table that does not exist surfaces as a plain Exception whose message
        ' starts with the helper's own prefix.
        Assert.StartsWith("DB.BulkInsert (SQL Server) Error: ", Assert.Throws(Of Exception)(Function() DB.BulkInsert("Missing", Items(1, "x"))).Message)
    End Sub

    <Fact>
    Public Sub HelperE_BulkInsertsWithPlainInsertsOnAnotherFactory()
        Dim file = IO.Path.GetTempFileName()
        ' The current factory is saved here, and the Finally block restores it with the connection
        ' string. Without that, every later test in the collection would run against the SQLite
        ' file.
        Dim factory = DB.Factory
        DB.Factory = Mono.Data.Sqlite.SqliteFactory.Instance
        DB.ConnectionString = "Data Source=" & file
        Try
            DB.Execute("CREATE TABLE B20g (Id INTEGER PRIMARY KEY, Name TEXT, Price REAL)")
            ' With this factory, the insert must still leave out the deleted row 99, so only two
            ' names are stored.
            Assert.True(DB.BulkInsert("B20g", WithDeletedRow(Items(1, "pen", "ink"))))
            Assert.Equal({"pen", "ink"}, Names("SELECT Name FROM B20g ORDER BY Id"))
            ' Id 3 is new but Id 2 already exists. After the throw, the count stays 2, so the
            ' clash also discarded Id 3: the batch is kept whole or not at all.
            Dim clash = Items(3, "new")
            clash.Rows.Add(2, "dup", 1D)
            Assert.Throws(Of Exception)(Function() DB.BulkInsert("B20g", clash))
            ' SQLite's COUNT comes back as a 64-bit integer, hence 2L.
            Assert.Equal(2L, DB.Scalar("SELECT COUNT(*) FROM B20g"))
        Finally
            DB.Factory = factory
            DB.ConnectionString = cs
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Async Function HelperF_BulkInsertsAndUpdates() As Task
        Dim f As New MSSQLDBHelperF(cs)
        f.ds_ExecuteSQL("CREATE TABLE B38 (Id INT PRIMARY KEY, Name NVARCHAR(50), Price DECIMAL(10,2))")
        ' Unlike the other helper's Boolean, this one returns the number of rows copied.
        Assert.Equal(2, f.ds_BulkInsert("B38", Items(1, "pen", "ink")))
        Assert.Equal(1, Await f.ds_BulkInsertAsync("B38", Items(3, "cap")))
        ' Here the DataTable comes before the table name, the reverse of the ds_ methods.
        Assert.Equal(1, Await f.Bulk_InsertAsync(Items(4, "lid"), "B38", 10))
        ' An empty second argument counts the whole table: Ids 1 to 4.
        Assert.Equal(4, f.ds_Count("B38", ""))
        ' Inside ds_BeginTransaction the copies join the transaction and go with its rollback.
        f.ds_BeginTransaction()
        f.ds_BulkInsert("B38", Items(5, "cup"))
        Await f.ds_BulkInsertAsync("B38", Items(6, "mug"))
        Await f.Bulk_InsertAsync(Items(7, "jar"), "B38", 10)
        f.ds_Rollback()
        ' All three copies made after ds_BeginTransaction, sync and async alike, are undone, so
        ' the count is unchanged.
        Assert.Equal(4, f.ds_Count("B38", ""))
        ' The key column is given as "id" in lower case and still matches Id.
        Assert.Equal(2, f.ds_BulkUpdate("B38", WithDeletedRow(Items(1, "PEN", "INK")), "id"))
        ' Only Id 1 is in this table, so only it is renamed, and Id 2 keeps its upper-case name.
        Assert.Equal(1, Await f.ds_BulkUpdateAsync("B38", WithDeletedRow(Items(1, "Pen")), "Id"))
        ' Ids 3 and 4 are renamed, and the deleted row 99 is neither written nor counted.
        Assert.Equal(2, Await f.Save_Source_Changes_To_DBAsync(WithDeletedRow(Items(3, "c", "l")), "B38", "Id"))
        Assert.Equal({"Pen", "INK", "c", "l"}, f.ds_Select("SELECT Name FROM B38 ORDER BY Id").Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
        ' Id 4 still costs 4 × 1.25 = 5, because every table passed in computed the same price.
        Assert.Equal(5D, CDec(f.ds_SelectValue("SELECT Price FROM B38 WHERE Id = 4")))
        f.Close()
    End Function

End Class
