Partial Public NotInheritable Class MSSQLDBHelperD

    ''' <summary>
    ''' Quotes one column name for a statement, with the same rules as SafeIdentifier: Name becomes
    ''' [Name], and a name that is not a plain identifier is rejected.
    ''' </summary>
    Private Shared Function QuoteColumn(column As String) As String
        Return SafeIdentifier(column)
    End Function

End Class
