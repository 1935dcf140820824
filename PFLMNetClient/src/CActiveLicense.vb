''' <summary>
''' A seat granted to a client: who holds it, its current passkey and last heartbeat, the Handle it was
''' granted under and the ParentHandle of the licence it was taken from.
''' </summary>
Friend Class CActiveLicense
    ''' <summary>
    ''' None of these fields has an initializer, so each one holds only what the constructor or its
    ''' property setter gave it, including Nothing.
    ''' </summary>
    Private m_strPasskey As String
    Private m_strProductName As String
    Private m_strSerialNumber As String
    Private m_strAccessCode As String
    Private m_strPCName As String
    Private m_strIPAddress As String
    Private m_strUserName As String
    ''' <summary>
    ''' The last heartbeat is the only field kept as a DateTime. All the others are strings.
    ''' </summary>
    Private m_dteLastHeartbeat As DateTime
    ''' <summary>
    ''' ParentHandle and Handle are separate strings. ParentHandle points at the pool the seat came
    ''' from, and Handle names this one grant.
    ''' </summary>
    Private m_strParentHandle As String
    Private m_strHandle As String

    ''' <summary>
    ''' Each argument is copied to its field in order, with no checks, so empty strings and Nothing
    ''' are stored as given. ParentHandle comes just before Handle and both are strings, so passing
    ''' them in swapped order still compiles.
    ''' </summary>
    Public Sub New(ByVal strPasskey As String, ByVal strProductName As String, ByVal strSerialNumber As String, ByVal strAccessCode As String, _
                   ByVal strPCName As String, ByVal strIPAddress As String, ByVal strUserName As String, ByVal dteLastHeartbeat As DateTime, _
                   ByVal strParentHandle As String, ByVal strHandle As String)
        m_strPasskey = strPasskey
        m_strProductName = strProductName
        m_strSerialNumber = strSerialNumber
        m_strAccessCode = strAccessCode
        m_strPCName = strPCName
        m_strIPAddress = strIPAddress
        m_strUserName = strUserName
        m_dteLastHeartbeat = dteLastHeartbeat
        m_strParentHandle = strParentHandle
        m_strHandle = strHandle
    End Sub

    ''' <summary>
    ''' The setter overwrites the passkey, and no earlier value is kept, so the property always
    ''' returns the last one assigned.
    ''' </summary>
    Public Property Passkey() As String
        Get
            Return m_strPasskey
        End Get
        Set(ByVal Value As String)
            m_strPasskey = Value
        End Set
    End Property

    Public Property ProductName() As String
        Get
            Return m_strProductName
        End Get
        Set(ByVal Value As String)
            m_strProductName = Value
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

    Public Property IPAddress() As String
        Get
            Return m_strIPAddress
        End Get
        Set(ByVal Value As String)
            m_strIPAddress = Value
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
    ''' The setter takes any DateTime, including one earlier than the value already stored.
    ''' </summary>
    Public Property LastHeartbeat() As DateTime
        Get
            Return m_dteLastHeartbeat
        End Get
        Set(ByVal Value As DateTime)
            m_dteLastHeartbeat = Value
        End Set
    End Property

    Public Property ParentHandle() As String
        Get
            Return m_strParentHandle
        End Get
        Set(ByVal Value As String)
            m_strParentHandle = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike CLicense, whose Handle starts as a new GUID, this Handle has no default of its own
    ''' and is only what the constructor or setter supplies.
    ''' </summary>
    Public Property Handle() As String
        Get
            Return m_strHandle
        End Get
        Set(ByVal Value As String)
            m_strHandle = Value
        End Set
    End Property

End Class
