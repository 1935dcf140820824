''' <summary>
''' The server's answer to a heartbeat; ValidationCode 1 means the passkey was known.
''' </summary>
Friend Class CHeartbeatMessageResponse
    ''' <summary>
    ''' This starts at 0, so a response whose code was never set does not read as the known-passkey
    ''' value 1.
    ''' </summary>
    Private m_lValidationCode As Long = 0
    ''' <summary>
    ''' Both passkeys start as empty strings, not Nothing, so reading one before it is set gives an
    ''' empty string.
    ''' </summary>
    Private m_strOldPasskey As String = ""
    Private m_strNewPasskey As String = ""

    Public Property ValidationCode() As Long
        Get
            Return m_lValidationCode
        End Get
        Set(ByVal Value As Long)
            m_lValidationCode = Value
        End Set
    End Property

    Public Property OldPasskey() As String
        Get
            Return m_strOldPasskey
        End Get
        Set(ByVal Value As String)
            m_strOldPasskey = Value
        End Set
    End Property

    Public Property NewPasskey() As String
        Get
            Return m_strNewPasskey
        End Get
        Set(ByVal Value As String)
            m_strNewPasskey = Value
        End Set
    End Property

End Class
