''' <summary>
''' A licensed product read from the licence file, with its pool of seats. Each licence has its own
''' Handle, by which an active licence's ParentHandle finds it.
''' </summary>
Friend Class CLicense
    Private m_strProductName As String = ""
    Private m_strSerialNumber As String = ""
    Private m_strAccessCode As String = ""
    Private m_lLicensedSeats As Long = 0
    Private m_lUsedSeats As Long = 0
    Private m_strHandle As String = System.Guid.NewGuid().ToString()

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

    Public Property LicensedSeats() As Long
        Get
            Return m_lLicensedSeats
        End Get
        Set(ByVal Value As Long)
            m_lLicensedSeats = Value
        End Set
    End Property

    ''' <summary>
    ''' The licensed seats less those in use.
    ''' </summary>
    Public ReadOnly Property AvailableSeats() As Long
        Get
            Return m_lLicensedSeats - m_lUsedSeats
        End Get
    End Property

    Public Property Handle() As String
        Get
            Return m_strHandle
        End Get
        Set(ByVal Value As String)
            m_strHandle = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes a free seat; False when none is free.
    ''' </summary>
    Public Function GrantLicense() As Boolean
        If (AvailableSeats <= 0) Then
            Return False
        End If
        m_lUsedSeats += 1
        Return True
    End Function

    ''' <summary>
    ''' Gives one seat back to the pool.
    ''' </summary>
    Public Sub ReleaseLicense()
        If (m_lUsedSeats > 0) Then
            m_lUsedSeats -= 1
        End If
    End Sub

End Class
