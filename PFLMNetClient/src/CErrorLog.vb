''' <summary>
''' Writes to the event log under the service's name. Debug messages are written only while
''' WriteDebugLog is True.
''' </summary>
Friend Class CErrorLog
    Private Const EVENT_SOURCE As String = "Predator FLM Service"
    Private m_bWriteDebugLog As Boolean = False

    Public Property WriteDebugLog() As Boolean
        Get
            Return m_bWriteDebugLog
        End Get
        Set(ByVal Value As Boolean)
            m_bWriteDebugLog = Value
        End Set
    End Property

    Public Sub Write(ByVal strText As String, ByVal elType As EventLogEntryType)
        EventLog.WriteEntry(EVENT_SOURCE, strText, elType)
    End Sub

    Public Sub WriteInformation(ByVal strText As String)
        Write(strText, EventLogEntryType.Information)
    End Sub

    Public Sub WriteDebugMessage(ByVal strText As String)
        If (m_bWriteDebugLog) Then
            Write(strText, EventLogEntryType.Information)
        End If
    End Sub

End Class
