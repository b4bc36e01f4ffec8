Imports DevExpress.PelvoVik
Imports Xunit

''' <summary>Calls that are refused before any connection is made (the connection string points at no server).</summary>
Public Class RefusalTests

    ''' <summary>
    ''' Port 1 on loopback with a one-second connect timeout, so these tests pass only when the
    ''' helpers throw while checking arguments; a call that went on to connect would raise another
    ''' exception type and fail the exact-type assertions.
    ''' </summary>
    Private Const NoServer As String = "Server=127.0.0.1,1;Connect Timeout=1"
    Private ReadOnly d As New MSSQLDBHelperD(NoServer)

    <Fact>
    Public Async Function HelperD_RefusesEmptyStatement() As Task
        ' Whitespace-only and empty text are both expected to be rejected, for a query and for a
        ' procedure name alike.
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() d.QueryAsync(" "))
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() d.ProcedureExecuteAsync(""))
    End Function

    <Fact>
    Public Async Function HelperD_RefusesBadIdentifiersAndEmptyValues() As Task
        Dim values As New Dictionary(Of String, Object) From {{"Name", "x"}}
        ' Each call breaks one rule: a statement separator in the table name, an empty part in a
        ' dotted name, a bracketed column key, and an empty value set.
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() d.InsertGuidAsync("Client; DROP TABLE x", values))
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() d.FindByGuidAsync("dbo..Client", Guid.NewGuid()))
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() d.InsertAsync("Client", New Dictionary(Of String, Object) From {{"[Name]", "x"}}, "Id"))
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() d.UpdateByGuidAsync("Client", Guid.NewGuid(), New Dictionary(Of String, Object)))
    End Function

    <Fact>
    Public Async Function HelperD_RefusesUpdateOfOnlyTheKey() As Task
        ' The only column given is "ID" while the key is "Id", so the key match must ignore case,
        ' leaving nothing to set.
        Dim ex = Await Assert.ThrowsAsync(Of ArgumentException)(
            Function() d.UpdateAsync("Client", "Id", Guid.NewGuid(), New Dictionary(Of String, Object) From {{"ID", Guid.NewGuid()}}))
        Assert.Contains("non-primary-key", ex.Message)
    End Function

    <Fact>
    Public Sub HelperE_UpsertRefusesDataWithoutKey()
        ' The connection string is a shared member of MSSQLDBHelperE, so this assignment replaces
        ' the value StandIn's constructor sets for the whole process.
        MSSQLDBHelperE.ConnectionString = NoServer
        ' ThrowsAny accepts any exception type, so the check that the message names the missing
        ' key column is what separates the refusal from a connection failure.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() MSSQLDBHelperE.Upsert("Client", New Dictionary(Of String, Object) From {{"Name", "x"}}, "Id"))
        Assert.Contains("'Id'", ex.Message)
    End Sub

End Class
