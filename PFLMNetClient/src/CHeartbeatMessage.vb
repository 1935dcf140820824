''' <summary>
''' Heartbeat that keeps a granted licence alive; it carries the current passkey.
''' </summary>
Friend Class CHeartbeatMessage
    Private m_strPasskey As String = ""

    Public Property Passkey() As String
        Get
            Return m_strPasskey
        End Get
        Set(ByVal Value As String)
            m_strPasskey = Value
        End Set
    End Property

End Class
