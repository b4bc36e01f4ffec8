Namespace Global

    ''' <summary>
    ''' Settings shared by the data classes that import this module.
    ''' </summary>
    Public Module modMOSXMAA

        ''' <summary>
        ''' When True, DataSyncInsertUpdate.ExecUpdates checks its command's parameters (while
        ''' Shift is held down) before it runs.
        ''' </summary>
        Public DebugMode As Boolean

    End Module

End Namespace
