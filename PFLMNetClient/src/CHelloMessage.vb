''' <summary>
''' Hello message that a client sends first; it carries the initial passkey.
''' </summary>
Friend Class CHelloMessage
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
