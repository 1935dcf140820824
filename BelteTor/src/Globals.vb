''' <summary>
''' Holds one error log shared by the service and the licensing thread.
''' </summary>
Module Globals

    Public g_ErrorLog As CErrorLog = New CErrorLog

End Module
