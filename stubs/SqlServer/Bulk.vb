Partial Public Class Session

    Private Function BulkLoad(data As Byte(), status As Byte) As Byte()
        Dim w = Response(status)
        w.Error(8009, "Bulk load is not taken yet.", 16, "", 1)
        w.Done(TdsWriter.TokenDone, TdsWriter.DoneError, 0, 0)
        Return w.EndMessage()
    End Function

End Class
