''' <summary>
''' Gives the licence granted under Handle back to the server.
''' </summary>
Friend Class CLicenseReleaseMessage
    Private m_strHandle As String = ""

    Public Property Handle() As String
        Get
            Return m_strHandle
        End Get
        Set(ByVal Value As String)
            m_strHandle = Value
        End Set
    End Property

End Class
