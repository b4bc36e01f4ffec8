Imports Microsoft.Data.Sqlite

Partial Public Class Session

    Private Sub RegisterServerFunctions(conn As SqliteConnection)
    End Sub

    Private Function TranslateCatalog(s As String) As String
        Return s
    End Function

    Private Sub RefreshLiveViews(statement As String)
    End Sub

End Class
