''' <summary>
''' A client's request for a seat of the licence named by serial number and access code.
''' </summary>
Friend Class CLicenseRequest
    ''' <summary>
    ''' Every field starts as an empty string, so a property read before it is set returns an empty
    ''' string rather than Nothing.
    ''' </summary>
    Private m_strPasskey As String = ""
    Private m_strSerialNumber As String = ""
    Private m_strAccessCode As String = ""
    ''' <summary>
    ''' The PC name, user name and IP address describe the requester and match the same-named fields
    ''' of CActiveLicense.
    ''' </summary>
    Private m_strPCName As String = ""
    Private m_strUserName As String = ""
    Private m_strIPAddress As String = ""

    ''' <summary>
    ''' Like every setter here, this stores any string as given, including Nothing, without checks.
    ''' </summary>
    Public Property Passkey() As String
        Get
            Return m_strPasskey
        End Get
        Set(ByVal Value As String)
            m_strPasskey = Value
        End Set
    End Property

    Public Property SerialNumber() As String
        Get
            Return m_strSerialNumber
        End Get
        Set(ByVal Value As String)
            m_strSerialNumber = Value
        End Set
    End Property

    Public Property AccessCode() As String
        Get
            Return m_strAccessCode
        End Get
        Set(ByVal Value As String)
            m_strAccessCode = Value
        End Set
    End Property

    Public Property PCName() As String
        Get
            Return m_strPCName
        End Get
        Set(ByVal Value As String)
            m_strPCName = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return m_strUserName
        End Get
        Set(ByVal Value As String)
            m_strUserName = Value
        End Set
    End Property

    ''' <summary>
    ''' The address is kept as plain text with no format check.
    ''' </summary>
    Public Property IPAddress() As String
        Get
            Return m_strIPAddress
        End Get
        Set(ByVal Value As String)
            m_strIPAddress = Value
        End Set
    End Property

End Class
