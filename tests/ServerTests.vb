Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports BelteTor

''' <summary>
''' The server behind its licence check (CPFLMServerClient), each job through a real TCP exchange
''' with PFLMNetClient where the client has the call.
''' </summary>
Public Class ServerTests
    Implements IDisposable

    ''' <summary>
    ''' The port this test's server listens on. Every client in the test connects to it.
    ''' </summary>
    Private m_nPort As Integer
    Private m_udtServer As CPFLMServerClient

    Public Sub New()
        ' Runs before each test: a fresh server for customer 4711, with two seats on SN-1 and one
        ' on SN-2, so every test starts with all seats free.
        m_udtServer = StartServer(LicenseXml(4711, LicenseRecord("SN-1", "AC-1", 2), LicenseRecord("SN-2", "AC-2", 1)), m_nPort)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test. Tests that have already stopped the server reach this call a
        ' second time.
        m_udtServer.StopListening()
    End Sub

    Private Function License(ByVal strSerial As String) As CLicense
        ' Reads the server's private licence list. Single throws if the serial is missing or
        ' appears twice.
        Return CType(GetField(m_udtServer, "m_udtLicenseArray"), ArrayList).Cast(Of CLicense).Single(Function(l) l.SerialNumber = strSerial)
    End Function

    Private Function ActiveLicenses() As ArrayList
        Return CType(GetField(m_udtServer, "m_udtActiveLicenseArray"), ArrayList)
    End Function

    ''' <summary>
    ''' Hello has to come before the request, because the hello is what gives the client its
    ''' passkey.
    ''' </summary>
    Private Function LicensedClient(ByVal strSerial As String, ByVal strAccess As String) As PFLMNetClient.CPFLMNetClient
        Dim udtClient = NewClient(m_nPort)
        Dim lError As Integer
        Dim strError As String = ""
        Assert.True(udtClient.SendHelloMessage(lError, strError), strError)
        Assert.True(udtClient.SendLicenseRequestMessage(strSerial, strAccess, "PC-1", "alice", lError, strError), strError)
        Return udtClient
    End Function

    <Fact>
    Public Sub StartListening_ReadsTheLicenseFile_AndRefusesASecondStart()
        Assert.Equal(4711, m_udtServer.CustomerNumber)
        Assert.Equal("FLM-1", m_udtServer.SerialNumber)
        Assert.Equal(2, License("SN-1").LicensedSeats)

        Dim lError As Long
        Dim strError As String = ""
        ' The constructor already started this server, so a second StartListening on a running
        ' server fails with 9.
        Assert.False(m_udtServer.StartListening(lError, strError))
        Assert.Equal(9, lError)
    End Sub

    <Fact>
    Public Sub StartListening_FailsWithoutAValidLicenseFile()
        m_udtServer.StopListening()
        ' The wait lets the stopped listener reach state 0 before a new server is started on the
        ' same port.
        WaitUntil(Function() CInt(GetField(m_udtServer, "m_nState")) = 0)
        Dim lError As Long
        Dim strError As String = ""

        ' No licence file gives 7. A licence with only a product name gives 5. Plain text that is
        ' not encrypted gives 7 again, so an unreadable file is reported the same way as a missing
        ' one.
        IO.File.Delete(New CPXML().LicenseFilePath)
        Dim udtServer As New CPFLMServerClient With {.IPAddress = "127.0.0.1", .Port = m_nPort}
        Assert.False(udtServer.StartListening(lError, strError))
        Assert.Equal(7, lError)

        WriteLicenseFile(LicenseXml(1, "<License><ProductName>P</ProductName></License>"))
        Assert.False(udtServer.StartListening(lError, strError))
        Assert.Equal(5, lError)

        IO.File.WriteAllText(New CPXML().LicenseFilePath, "not encrypted")
        Assert.False(udtServer.StartListening(lError, strError))
        Assert.Equal(7, lError)
    End Sub

    <Fact>
    Public Sub Hello_GivesTheClientTheServersNewPasskey()
        Dim udtClient = NewClient(m_nPort)
        Dim lError As Integer = -1
        Dim strError As String = ""
        Assert.True(udtClient.SendHelloMessage(lError, strError), strError)
        Assert.Equal(0, lError)
        ' The passkey set by the hello must parse as a GUID.
        Dim strPasskey As String = CStr(GetField(udtClient, "m_strPasskey"))
        Assert.True(Guid.TryParse(strPasskey, Nothing), strPasskey)
    End Sub

    <Fact>
    Public Sub LicenseRequest_GrantsASeatForAMatchingPair()
        Dim udtClient = LicensedClient("SN-1", "AC-1")
        Assert.Equal(4711, udtClient.CustomerNumber)
        ' Granting takes one seat (2 → 1). The active licence carries the client's handle, links
        ' to its licence by ParentHandle, and records the PC name and the peer's address.
        Assert.Equal(1, License("SN-1").AvailableSeats)
        Dim udtActive As CActiveLicense = ActiveLicenses().Cast(Of CActiveLicense).Single()
        Assert.Equal(CStr(GetField(udtClient, "m_strHandle")), udtActive.Handle)
        Assert.Equal(License("SN-1").Handle, udtActive.ParentHandle)
        Assert.Equal("PC-1", udtActive.PCName)
        Assert.Equal("127.0.0.1", udtActive.IPAddress)
    End Sub

    <Theory>
    <InlineData("SN-1", "AC-2")>
    <InlineData("SN-2", "AC-2")>
    Public Sub LicenseRequest_RefusesAWrongPairOrAFullLicense(ByVal strSerial As String, ByVal strAccess As String)
        ' SN-2 has a single seat, which the first client takes.
        LicensedClient("SN-2", "AC-2")
        Dim udtClient = NewClient(m_nPort)
        Dim lError As Integer
        Dim strError As String = ""
        ' The hello's result is not checked here; only the request's refusal matters.
        udtClient.SendHelloMessage(lError, strError)
        Assert.False(udtClient.SendLicenseRequestMessage(strSerial, strAccess, "PC-2", "bob", lError, strError))
        Assert.Equal(1, lError)
        Assert.Equal("No Licenses are currently available for this product.", strError)
        Assert.Equal(2, License("SN-1").AvailableSeats)
    End Sub

    <Fact>
    Public Sub Heartbeat_ValidatesAKnownPasskeyAndRenewsIt()
        Dim udtClient = LicensedClient("SN-1", "AC-1")
        Dim strOldPasskey As String = CStr(GetField(udtClient, "m_strPasskey"))
        Dim lError As Integer
        Dim strError As String = ""
        Assert.True(udtClient.SendHeartbeatMessage(lError, strError), strError)
        Dim strNewPasskey As String = CStr(GetField(udtClient, "m_strPasskey"))
        ' A good heartbeat replaces the passkey on both ends, so the client's new passkey equals
        ' the one held in the active licence.
        Assert.NotEqual(strOldPasskey, strNewPasskey)
        Assert.Equal(strNewPasskey, ActiveLicenses().Cast(Of CActiveLicense).Single().Passkey)

        ' A passkey the server does not know is refused with 3.
        SetField(udtClient, "m_strPasskey", Guid.NewGuid().ToString())
        Assert.False(udtClient.SendHeartbeatMessage(lError, strError))
        Assert.Equal(3, lError)
    End Sub

    <Fact>
    Public Sub Heartbeat_DropsALicenseWhoseHeartbeatIsStale()
        Dim udtClient = LicensedClient("SN-1", "AC-1")
        ' Moving the last heartbeat six minutes back makes the heartbeat fail with 3. The active
        ' licence is dropped and its seat returned (1 → 2).
        ActiveLicenses().Cast(Of CActiveLicense).Single().LastHeartbeat = Now.AddMinutes(-6)
        Dim lError As Integer
        Dim strError As String = ""
        Assert.False(udtClient.SendHeartbeatMessage(lError, strError))
        Assert.Equal(3, lError)
        Assert.Empty(ActiveLicenses())
        Assert.Equal(2, License("SN-1").AvailableSeats)
    End Sub

    <Fact>
    Public Sub Release_GivesTheSeatBack()
        Dim udtClient = LicensedClient("SN-1", "AC-1")
        Dim lError As Integer
        Dim strError As String = ""
        ' Release succeeds. The seat count is only checked after the wait below.
        Assert.True(udtClient.SendLicenseReleaseMessage(lError, strError), strError)
        ' The seat comes back before the active licence is removed: wait for the removal.
        WaitUntil(Function() ActiveLicenses().Count = 0)
        Assert.Equal(2L, License("SN-1").AvailableSeats)
    End Sub

    <Fact>
    Public Sub StatusRequest_ListsLicensesAndActiveLicenses()
        LicensedClient("SN-1", "AC-1")
        Dim udtXml As New PFLMNetClient.CPXML
        Dim udtEncrypt As New PFLMNetClient.CEncrypt
        ' The status request is encrypted and sent by hand over TCP, so this test does not use
        ' CPFLMNetClient for it.
        Dim strRequest As String = udtXml.BuildLicenseStatusRequest(New PFLMNetClient.CLicenseStatusRequest With {.GUID = Guid.NewGuid().ToString()})
        Dim strResponse As String = ""
        Using udtTcp As New TcpClient("127.0.0.1", m_nPort)
            Dim bytRequest As Byte() = Encoding.ASCII.GetBytes(udtEncrypt.EncryptEnhancedHardCoded3DES(strRequest))
            Dim udtStream = udtTcp.GetStream()
            udtStream.Write(bytRequest, 0, bytRequest.Length)
            Dim bytBuffer(4095) As Byte
            Dim nRead As Integer
            ' Reads until Read returns 0, which happens when the server closes the connection. The
            ' chunks are joined before decryption because the cipher text can span several reads.
            Do
                nRead = udtStream.Read(bytBuffer, 0, bytBuffer.Length)
                strResponse &= Encoding.ASCII.GetString(bytBuffer, 0, nRead)
            Loop While nRead > 0
        End Using
        Dim udtDoc As New XmlDocument
        udtDoc.LoadXml(udtEncrypt.DecryptEnhancedHardCoded3DES(strResponse))
        Assert.Equal(PFLMNetClient.PMsgType.PMSG_STATUS_RESPONSE, udtXml.DetermineMessageType(udtDoc))

        Dim udtLicenses As New ArrayList
        Dim udtActiveLicenses As New ArrayList
        udtXml.ParseLicenseStatusResponse(udtDoc, udtLicenses, udtActiveLicenses)
        Dim udtLicense = udtLicenses.Cast(Of PFLMNetClient.CLicense).Single(Function(l) l.SerialNumber = "SN-1")
        ' Both licences are listed. SN-1 shows 1 of 2 seats free because of the one licensed
        ' client, and the single active licence links to SN-1 by handle.
        Assert.Equal(2, udtLicenses.Count)
        Assert.Equal(2, udtLicense.LicensedSeats)
        Assert.Equal(1, udtLicense.AvailableSeats)
        Dim udtActive = udtActiveLicenses.Cast(Of PFLMNetClient.CActiveLicense).Single()
        Assert.Equal("alice", udtActive.UserName)
        Assert.Equal(udtLicense.Handle, udtActive.ParentHandle)
    End Sub

    <Fact>
    Public Sub StopListening_EndsTheListenerAndClearsTheLicenses()
        LicensedClient("SN-1", "AC-1")
        ' Stopping empties both lists and closes the port, so a new hello fails with 7 as if no
        ' server existed.
        m_udtServer.StopListening()
        WaitUntil(Function() CInt(GetField(m_udtServer, "m_nState")) = 0)
        Assert.Empty(ActiveLicenses())
        Assert.Empty(CType(GetField(m_udtServer, "m_udtLicenseArray"), ArrayList))
        Dim lError As Integer
        Dim strError As String = ""
        Assert.False(NewClient(m_nPort).SendHelloMessage(lError, strError))
        Assert.Equal(7, lError)
    End Sub

    <Fact>
    Public Sub InvalidateLicense_FreesThatLicensesSeat()
        Dim udtClient = LicensedClient("SN-1", "AC-1")
        LicensedClient("SN-2", "AC-2")
        ' Invalidating by handle frees only that client's seat: SN-1 goes back to 2, SN-2 stays at
        ' 0, and SN-2's active licence remains.
        m_udtServer.InvalidateLicense(CStr(GetField(udtClient, "m_strHandle")))
        Assert.Equal(2, License("SN-1").AvailableSeats)
        Assert.Equal(0, License("SN-2").AvailableSeats)
        Assert.Single(ActiveLicenses())
    End Sub
End Class
