Partial Public Class Session

    Private Sub CreateProcedure(text As Object)
        Throw New SqlError(2812, "Stored procedures are not kept yet.")
    End Sub

    Private Function RunProcedureStatement(text As Object, statement As String, vars As Dictionary(Of String, Object), w As TdsWriter, ByRef result As Integer?) As Boolean
        Return False
    End Function

    Private Function ProcedureName(name As String) As String
        Return name
    End Function

    Private Sub RunProcedure(name As String, args As List(Of RpcArgument), w As TdsWriter)
        Throw New SqlError(2812, $"Could not find stored procedure '{name}'.")
    End Sub

End Class
