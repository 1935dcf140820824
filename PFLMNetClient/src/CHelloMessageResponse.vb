''' <summary>
''' The server's answer to a hello: the passkey it was sent and the one to use next.
''' </summary>
Friend Class CHelloMessageResponse
    Private m_strOldPasskey As String = ""
    Private m_strNewPasskey As String = ""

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
