' Runs a one-time license check on its own single-threaded-apartment thread and hands the outcome
' to callers. The constructor starts the worker, which creates the licensing object, verifies the
' existing user, stores success in m_bVerifyOK and then signals m_hVerifyLicenseChecked.
' VerifyExistingUser waits on that event before reading the flag, so it never sees a half-finished
' check. After signaling, the worker holds the licensing object until m_hVerifyLicenseTerminate is
' set.
Option Explicit Off
Option Strict Off
Imports System.Threading

''' <summary>
''' Creates the FLMSIM licensing object on a separate thread because some WIN32 API's
''' need that the code be run on a Single Threaded Apartment
''' </summary>
''' <remarks></remarks>
Public Class CSIMWrapper
    ''Error Codes
    Public Const SIMWRAPPER_ERR_NOERROR As Integer = 0
    Public Const SIMWRAPPER_ERR_NODRIVER As Integer = 1
    Public Const SIMWRAPPER_ERR_NOSIM As Integer = 2
    Public Const SIMWRAPPER_ERR_BADSIM As Integer = 3
    Public Const SIMWRAPPER_ERR_EXPIRED As Integer = 4
    Public Const SIMWRAPPER_ERR_BADSERACC As Integer = 5
    Public Const SIMWRAPPER_ERR_DESFAILURE As Integer = 6
    Public Const SIMWRAPPER_ERR_CRCFAILURE As Integer = 7
    Public Const SIMWRAPPER_ERR_SIMWRITE As Integer = 8
    Public Const SIMWRAPPER_ERR_SIMREAD As Integer = 9
    Public Const SIMWRAPPER_ERR_CLOCKALTER As Integer = 10
    Public Const SIMWRAPPER_ERR_REGISTRYALTER As Integer = 11
    Public Const SIMWRAPPER_ERR_SIMALTER As Integer = 12
    Public Const SIMWRAPPER_ERR_BADREGISTRY As Integer = 13
    Public Const SIMWRAPPER_ERR_REGISTRYWRITE As Integer = 14
    Public Const SIMWRAPPER_ERR_BADPRODUCT As Integer = 15
    Public Const SIMWRAPPER_ERR_BADDATETIME As Integer = 16
    Public Const SIMWRAPPER_ERR_WRONGVERSION As Integer = 17
    Public Const SIMWRAPPER_ERR_WRONGPRODUCT As Integer = 18
    Public Const SIMWRAPPER_ERR_ALREADYRUNNING As Integer = 19
    Public Const SIMWRAPPER_ERR_FLMSERVERNOTFOUND As Integer = 20
    Public Const SIMWRAPPER_ERR_FLMNOLICENSES As Integer = 21
    Public Const SIMWRAPPER_ERR_INVALIDHANDLE As Integer = 500
    Public Const SIMWRAPPER_ERR_NODIALOG As Integer = 501

    '' Product Codes
    Public Const SIMWRAPPER_PRODUCT_FLMSERVER As Integer = 10

    ''Family Codes
    Public Const SIMWRAPPER_FAMILY_FLMSERVERDEMO As Integer = 1
    Public Const SIMWRAPPER_FAMILY_FLMSERVERMAIN As Integer = 2

    Public Const FLM_MAJOR_VERSION As Integer = 11
    Public Const FLM_MINOR_VERSION As Integer = 0

    ''' <summary>
    ''' Manual-reset, so once the worker sets it the event stays signaled and every later
    ''' VerifyExistingUser call returns without blocking.
    ''' </summary>
    Private m_hVerifyLicenseChecked As New ManualResetEvent(False)
    Private m_hVerifyLicenseTerminate As New ManualResetEvent(False)
    Private m_FlmAccessThread As Thread = Nothing
    ''' <summary>
    ''' Written only by the worker, before the checked event is set; readers look at it only after
    ''' that wait, so the value they see is final.
    ''' </summary>
    Private m_bVerifyOK As Boolean

    Public Sub New()

        m_hVerifyLicenseChecked.Reset()
        m_hVerifyLicenseTerminate.Reset()
        Me.m_FlmAccessThread = New Thread(AddressOf Me.FlmAccess)
        ' Must come before Start, since the apartment state of a thread that has already started
        ' cannot be changed.
        Me.m_FlmAccessThread.SetApartmentState(ApartmentState.STA)
        ' Nothing sets Terminate, so the waiting worker must not keep the process alive once the
        ' service has ended.
        Me.m_FlmAccessThread.IsBackground = True
        Me.m_bVerifyOK = False

        m_FlmAccessThread.Start()

    End Sub


    Public Function VerifyExistingUser(ByVal iSIMSerial As Integer, ByVal iSIMError As Integer) As Boolean
        Dim bVerifyExistingUsyr As Boolean = False

        ' Without this wait a call made just after construction could read the flag before the
        ' worker had set it and report False.
        m_hVerifyLicenseChecked.WaitOne()
        If m_bVerifyOK Then
            bVerifyExistingUsyr = True
        End If

        Return bVerifyExistingUsyr
    End Function


    Private Sub FlmAccess()
        Dim FLMSim As PFLMSIMLIBRARYLib.FLMSIM = Nothing
        Dim iError As Integer
        Dim iSerial As Integer
        Dim lVersion As Long
        Dim lFlags As Long

        FLMSim = New PFLMSIMLIBRARYLib.FLMSIM
        ' Same value as FLM_MAJOR_VERSION.
        lVersion = 11
        lFlags = 0

        FLMSim.VerifyVersionedExistingUser(iSerial, iError, lVersion, lFlags)

        ' All three must hold: no error, the FLM server product and the main family, so a
        ' demo-family license leaves m_bVerifyOK False.
        If (iError = SIMWRAPPER_ERR_NOERROR) AndAlso FLMSim.Product = SIMWRAPPER_PRODUCT_FLMSERVER _
           And FLMSim.Family = SIMWRAPPER_FAMILY_FLMSERVERMAIN Then
            m_bVerifyOK = True
        End If

        ' Set whether or not the check passed, so waiting callers are released either way.
        m_hVerifyLicenseChecked.Set()


        g_ErrorLog.WriteDebugMessage("CSIMWrapper thread waiting till I get a terminate message")
        ' Keeps the thread, and with it the licensing object, alive after the check.
        m_hVerifyLicenseTerminate.WaitOne()
        g_ErrorLog.WriteDebugMessage("CSIMWrapper thread got a a terminate message")
        FLMSim = Nothing
        g_ErrorLog.WriteDebugMessage("CSIMWrapper thread terminating")

    End Sub
End Class
