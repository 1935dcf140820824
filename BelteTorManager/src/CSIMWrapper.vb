' Wraps a licensing library object and an upgrade dialog object so callers can check that the
' installed license matches this server product and let a user edit the license details. The seven
' string properties pass straight through to the library object, which holds the license state
' that every method shares. VerifyExistingUser and VerifyCurrentUser call the library's versioned
' checks with the version constants. They accept a result only with a zero error and the expected
' product and family. VerifyUpgrade copies the library fields into the dialog, shows it, and
' copies the edits back. It then rechecks, repeating until the check passes or the dialog returns
' 2.
Imports PFLMSIMLIBRARYLib
Imports PUPGRADEDIALOGLib

Public Class CSIMWrapper
    ''' <summary>
    ''' Error codes that match the error value from the library calls. In this class only
    ''' SIMWRAPPER_ERR_NOERROR is compared, so any other value counts as failure.
    ''' </summary>
    Public Const SIMWRAPPER_ERR_NOERROR = &H0%
    Public Const SIMWRAPPER_ERR_NODRIVER = &H1%
    Public Const SIMWRAPPER_ERR_NOSIM = &H2%
    Public Const SIMWRAPPER_ERR_BADSIM = &H3%
    Public Const SIMWRAPPER_ERR_EXPIRED = &H4%
    Public Const SIMWRAPPER_ERR_BADSERACC = &H5%
    Public Const SIMWRAPPER_ERR_DESFAILURE = &H6%
    Public Const SIMWRAPPER_ERR_CRCFAILURE = &H7%
    Public Const SIMWRAPPER_ERR_SIMWRITE = &H8%
    Public Const SIMWRAPPER_ERR_SIMREAD = &H9%
    Public Const SIMWRAPPER_ERR_CLOCKALTER = &HA%
    Public Const SIMWRAPPER_ERR_REGISTRYALTER = &HB%
    Public Const SIMWRAPPER_ERR_SIMALTER = &HC%
    Public Const SIMWRAPPER_ERR_BADREGISTRY = &HD%
    Public Const SIMWRAPPER_ERR_REGISTRYWRITE = &HE%
    Public Const SIMWRAPPER_ERR_BADPRODUCT = &HF%
    Public Const SIMWRAPPER_ERR_BADDATETIME = &H10%
    Public Const SIMWRAPPER_ERR_WRONGVERSION = &H11%
    Public Const SIMWRAPPER_ERR_WRONGPRODUCT = &H12%
    Public Const SIMWRAPPER_ERR_ALREADYRUNNING = &H13%
    Public Const SIMWRAPPER_ERR_FLMSERVERNOTFOUND = &H14%
    Public Const SIMWRAPPER_ERR_FLMNOLICENSES = &H15%
    Public Const SIMWRAPPER_ERR_INVALIDHANDLE = &H1F4%
    Public Const SIMWRAPPER_ERR_NODIALOG = &H1F5%
    'valid product numbers
    Public Const SIMWRAPPER_PRODUCT_FLMSERVER = 10
    Public Const SIMWRAPPER_FAMILY_FLMSERVERDEMO = 1
    Public Const SIMWRAPPER_FAMILY_FLMSERVERMAIN = 2
    ''' <summary>
    ''' These are passed as major 11 and minor 0 to both versioned verify calls, and
    ''' FLM_SERVICE_NAME becomes the upgrade dialog title.
    ''' </summary>
    Public Const FLM_MAJOR_VERSION = 11
    Public Const FLM_MINOR_VERSION = 0
    Public Const FLM_SERVICE_NAME = "Predator FLM Service v11"

    Dim m_FlmSim As IFLMSIM3
    Dim m_UpgradeDialog As IUpgradeDialog3

    ''' <summary>
    ''' Only the two verify methods check m_FlmSim for Nothing. Every other member uses both objects
    ''' directly, so both must be created here.
    ''' </summary>
    Public Sub New()
        m_FlmSim = New FLMSIMClass()
        m_UpgradeDialog = CreateObject("PUpgradeDialog.UpgradeDialog")
    End Sub

    ''' <summary>
    ''' Each string property reads or writes the matching library field directly, so a value set
    ''' here stays in the library object that the verify methods use.
    ''' </summary>
    Public Property UserName() As String
        Get
            Dim ss As String = m_FlmSim.UserName
            Return ss
        End Get
        Set(ByVal sz As String)
            m_FlmSim.UserName = sz
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Dim ss As String = m_FlmSim.CompanyName
            Return ss
        End Get
        Set(ByVal sz As String)
            m_FlmSim.CompanyName = sz
        End Set
    End Property

    Public Property SerialNumber() As String
        Get
            Dim ss As String = m_FlmSim.SerialNumber
            Return ss
        End Get
        Set(ByVal sz As String)
            m_FlmSim.SerialNumber = sz
        End Set
    End Property

    Public Property AccessCode() As String
        Get
            Dim ss As String = m_FlmSim.AccessCode
            Return ss
        End Get
        Set(ByVal sz As String)
            m_FlmSim.AccessCode = sz
        End Set
    End Property

    Public Property LicenseType() As String
        Get
            Dim ss As String = m_FlmSim.LicenseType
            Return ss
        End Get
        Set(ByVal sz As String)
            m_FlmSim.LicenseType = sz
        End Set
    End Property

    Public Property ServerName() As String
        Get
            Dim ss As String = m_FlmSim.ServerName
            Return ss
        End Get
        Set(ByVal sz As String)
            m_FlmSim.ServerName = sz
        End Set
    End Property

    Public Property PortNumber() As String
        Get
            Dim ss As String = m_FlmSim.PortNumber
            Return ss
        End Get
        Set(ByVal sz As String)
            m_FlmSim.PortNumber = sz
        End Set
    End Property

    ''' <summary>
    ''' The parameters are ByVal, so any values the library call writes to them never reach the
    ''' caller. Success needs a zero error plus product 10 and family 2. A missing library object or
    ''' any exception gives False, and the exception is first shown in a message box.
    ''' </summary>
    Public Function VerifyExistingUser(ByVal iSIMSerial As Integer, ByVal iSIMError As Integer) As Boolean
        Dim iMajor As Long
        Dim iMinor As Long

        Dim fReturn = False
        Try
            If Not m_FlmSim Is Nothing Then
                iMajor = FLM_MAJOR_VERSION
                iMinor = FLM_MINOR_VERSION
                m_FlmSim.VerifyVersionedExistingUser(iSIMSerial, iSIMError, iMajor, iMinor)
                If iSIMError = SIMWRAPPER_ERR_NOERROR And m_FlmSim.Product = SIMWRAPPER_PRODUCT_FLMSERVER And m_FlmSim.Family = SIMWRAPPER_FAMILY_FLMSERVERMAIN Then
                    fReturn = True
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Return fReturn
    End Function

    ''' <summary>
    ''' Same check as VerifyExistingUser, but it goes through the library's current-user call. The
    ''' ByRef parameters let VerifyUpgrade pass the resulting error and serial on to DoSIMError.
    ''' </summary>
    Public Function VerifyCurrentUser(ByRef iSIMSerial As Integer, ByRef iSIMError As Integer) As Boolean
        Dim fReturn = False
        Dim iMajor As Integer
        Dim iMinor As Integer
        Try
            If Not m_FlmSim Is Nothing Then
                iMajor = FLM_MAJOR_VERSION
                iMinor = FLM_MINOR_VERSION
                m_FlmSim.VerifyVersionedCurrentUser(iSIMSerial, iSIMError, iMajor, iMinor)
                If iSIMError = SIMWRAPPER_ERR_NOERROR And m_FlmSim.Product = SIMWRAPPER_PRODUCT_FLMSERVER And m_FlmSim.Family = SIMWRAPPER_FAMILY_FLMSERVERMAIN Then
                    fReturn = True
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Return fReturn
    End Function

    Public Property Product() As Long
        Get
            Dim lProductVersion As Long
            lProductVersion = m_FlmSim.Product
            Return lProductVersion
        End Get
        Set(ByVal Value As Long)
            'nothing in here
        End Set
    End Property

    Public Property Family() As Long
        Get
            Dim lProductFamily As Long
            lProductFamily = m_FlmSim.Family
            Return lProductFamily
        End Get
        Set(ByVal Value As Long)
            'nothing in here
        End Set
    End Property

    ''' <summary>
    ''' The library call receives two integers, and only the first is returned as the day count.
    ''' </summary>
    Public Property NumberOfDaysLeft() As Long
        Get
            Dim cd As Integer
            Dim cm As Integer
            Dim lDaysLeft As Long
            m_FlmSim.NumberDaysLeft(cd, cm)
            lDaysLeft = cd
            Return lDaysLeft
        End Get
        Set(ByVal Value As Long)
            'nothing in here
        End Set
    End Property

    ''' <summary>
    ''' A nonzero bit value means set. Any exception is swallowed and reported as not set.
    ''' </summary>
    Public Function OptionBitSet(ByVal iBitToSet As Integer) As Boolean
        Dim fReturn = False
        Try
            Dim iBitValue As Integer
            iBitValue = m_FlmSim.get_OptionBit(iBitToSet)
            fReturn = Not iBitValue = 0
        Catch ex As Exception

        End Try
        Return fReturn
    End Function

    ''' <summary>
    ''' Runs the existing-user check with serial and error starting at 0 and returns its result
    ''' unchanged.
    ''' </summary>
    Public Function VerifyStartup() As Boolean
        Dim fReturn = False
        Dim iSimError As Integer
        Dim iSimSerial As Integer
        If VerifyExistingUser(iSimSerial, iSimError) Then
            fReturn = True
        End If
        Return fReturn
    End Function

    Public Function VerifyUpgrade() As Boolean
        Dim fReturn = False
        Dim iSimError As Integer
        Dim iSimSerial As Integer
        Try
            ' The result is ignored, so the dialog opens whether or not the current license
            ' passes.
            VerifyExistingUser(iSimSerial, iSimError)
            m_UpgradeDialog.UserName = m_FlmSim.UserName
            m_UpgradeDialog.CompanyName = m_FlmSim.CompanyName
            m_UpgradeDialog.SerialNumber = m_FlmSim.SerialNumber
            m_UpgradeDialog.AccessCode = m_FlmSim.AccessCode
            m_UpgradeDialog.ServerName = m_FlmSim.ServerName
            m_UpgradeDialog.PortNumber = m_FlmSim.PortNumber
            m_UpgradeDialog.LicenseType = m_FlmSim.LicenseType
            m_UpgradeDialog.Title = FLM_SERVICE_NAME
            ' Loops until the dialog returns 2 or the edited details pass VerifyCurrentUser. Each
            ' failed check shows its error through DoSIMError and then reopens the dialog.
            Do
                Dim iReturn As Integer = m_UpgradeDialog.PDoModal()
                ' A return of 2 leaves the loop without copying any dialog edits back.
                If iReturn = 2 Then
                    Exit Do
                End If
                ' The edits are written into the library object before VerifyCurrentUser runs, so
                ' the check happens after the library holds the new values.
                m_FlmSim.UserName = m_UpgradeDialog.UserName
                m_FlmSim.CompanyName = m_UpgradeDialog.CompanyName
                m_FlmSim.SerialNumber = m_UpgradeDialog.SerialNumber
                m_FlmSim.AccessCode = m_UpgradeDialog.AccessCode
                m_FlmSim.ServerName = m_UpgradeDialog.ServerName
                m_FlmSim.PortNumber = m_UpgradeDialog.PortNumber
                m_FlmSim.LicenseType = m_UpgradeDialog.LicenseType
                If (VerifyCurrentUser(iSimSerial, iSimError)) Then
                    Exit Do
                Else
                    m_UpgradeDialog.DoSIMError(iSimError, iSimSerial)
                End If
            Loop
        Catch ex As Exception
            ' Any exception ends the whole upgrade flow after a message box.
            MsgBox(ex.ToString)
        End Try
        Return fReturn
    End Function

End Class
