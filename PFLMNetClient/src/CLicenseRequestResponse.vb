''' <summary>
''' The server's answer to a licence request; ErrorCode 0 means a seat was granted under Handle.
''' </summary>
Friend Class CLicenseRequestResponse
    ''' <summary>
    ''' ErrorCode starts at 0, the value that means a seat was granted, so a response whose code is
    ''' never set reads as a grant.
    ''' </summary>
    Private m_lErrorCode As Long = 0
    Private m_strErrorDescription As String = ""
    Private m_strOldPasskey As String = ""
    Private m_strNewPasskey As String = ""
    ''' <summary>
    ''' CustomerNumber is a Long starting at 0, and no other member of this class reads or changes
    ''' it.
    ''' </summary>
    Private m_lCustomerNumber As Long = 0
    ''' <summary>
    ''' The Handle starts empty. When a seat is granted, it holds the value that a later
    ''' CLicenseReleaseMessage names to give that seat back.
    ''' </summary>
    Private m_strHandle As String = ""

    Public Property ErrorCode() As Long
        Get
            Return m_lErrorCode
        End Get
        Set(ByVal Value As Long)
            m_lErrorCode = Value
        End Set
    End Property

    ''' <summary>
    ''' The description is free text and is set apart from ErrorCode, so nothing here keeps the two
    ''' in agreement.
    ''' </summary>
    Public Property ErrorDescription() As String
        Get
            Return m_strErrorDescription
        End Get
        Set(ByVal Value As String)
            m_strErrorDescription = Value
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

    Public Property CustomerNumber() As Long
        Get
            Return m_lCustomerNumber
        End Get
        Set(ByVal Value As Long)
            m_lCustomerNumber = Value
        End Set
    End Property

    Public Property Handle() As String
        Get
            Return m_strHandle
        End Get
        Set(ByVal Value As String)
            m_strHandle = Value
        End Set
    End Property

End Class
