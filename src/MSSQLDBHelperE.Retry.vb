Imports System.Threading

Partial Public NotInheritable Class MSSQLDBHelperE

    ''' <summary>
    ''' Retry loop - action ko chalao, aur jab tak IsRetryable haan kahe (deadlock 1205) dobara try
    ''' karo: kul MaxRetryCount tries, har ek ke beech RetryDelayMs. Aakhri error caller tak jaata hai.
    ''' WithCommand apni error ko "DB Error" mein lapet deta hai, isliye andar wali exception dekhi jaati hai.
    ''' </summary>
    Private Shared Function ExecuteWithRetry(Of T)(action As Func(Of T)) As T
        Dim attempt As Integer = 0
        Do
            attempt += 1
            Try
                Return action()
            Catch ex As Exception When attempt < MaxRetryCount AndAlso IsRetryable(If(ex.InnerException, ex))
                Thread.Sleep(RetryDelayMs)
            End Try
        Loop
    End Function

End Class
