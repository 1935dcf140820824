Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' The error paths of the client library (CPFLMNetClient).
''' </summary>
Public Class ClientTests

    ''' <summary>
    ''' Accepts one connection on a free port, reads the request and answers with strReply, if any,
    ''' keeping the connection open until the client closes it.
    ''' </summary>
    Private Function FakeServer(ByVal strReply As String) As Integer
        ' Port 0 lets the system pick a free loopback port. Start runs before the thread, so the
        ' port returned at the end is already bound and a client can connect at once.
        Dim udtListener As New TcpListener(IPAddress.Loopback, 0)
        udtListener.Start()
        Dim thServer As New Thread(Sub()
                                       ' Only one connection is accepted, and the listener stops
                                       ' once it closes, so each FakeServer serves a single
                                       ' client.
                                       Using udtTcp As TcpClient = udtListener.AcceptTcpClient()
                                           Dim udtStream = udtTcp.GetStream()
                                           Dim bytBuffer(4095) As Byte
                                           ' A single read of up to 4096 bytes takes in the
                                           ' request without looking at it, so every message type
                                           ' gets the same scripted answer.
                                           udtStream.Read(bytBuffer, 0, bytBuffer.Length)
                                           If strReply IsNot Nothing Then
                                               ' The reply is encrypted with the client library's
                                               ' own CEncrypt so the client can decrypt it. Passing
                                               ' Nothing sends no reply at all, which is how the
                                               ' timeout case is produced.
                                               Dim bytReply = Encoding.ASCII.GetBytes(New PFLMNetClient.CEncrypt().EncryptEnhancedHardCoded3DES(strReply))
                                               udtStream.Write(bytReply, 0, bytReply.Length)
                                           End If
                                           ' This second read blocks until the client closes or
                                           ' sends more. It keeps the socket open, so a missing
                                           ' reply shows up as a timeout rather than as a closed
                                           ' connection.
                                           udtStream.Read(bytBuffer, 0, bytBuffer.Length)
                                       End Using
                                       udtListener.Stop()
                                   End Sub)
        ' Background, so a thread still blocked in Accept or Read cannot keep the test process
        ' alive.
        thServer.IsBackground = True
        thServer.Start()
        Return CType(udtListener.LocalEndpoint, IPEndPoint).Port
    End Function

    <Fact>
    Public Sub ASecondRequestWhileLicensed_Gives2()
        Dim nPort As Integer
        ' SN-1 has five seats, so the refusals below do not come from a full licence: a client
        ' that already holds one gets error 2 for another request and also for another hello.
        Dim udtServer = StartServer(LicenseXml(1, LicenseRecord("SN-1", "AC-1", 5)), nPort)
        Try
            Dim udtClient = NewClient(nPort)
            Dim lError As Integer
            Dim strError As String = ""
            Assert.True(udtClient.SendHelloMessage(lError, strError), strError)
            Assert.True(udtClient.SendLicenseRequestMessage("SN-1", "AC-1", "PC", "user", lError, strError), strError)
            Assert.False(udtClient.SendLicenseRequestMessage("SN-1", "AC-1", "PC", "user", lError, strError))
            Assert.Equal(2, lError)
            Assert.False(udtClient.SendHelloMessage(lError, strError))
            Assert.Equal(2, lError)
        Finally
            udtServer.StopListening()
        End Try
    End Sub

    <Fact>
    Public Sub HeartbeatOrReleaseWithoutALicense_Gives3()
        ' Nothing listens on this port, yet the errors are 3 and not 7, so the client refuses
        ' these calls before it tries to connect.
        Dim udtClient = NewClient(FreePort())
        Dim lError As Integer
        Dim strError As String = ""
        Assert.False(udtClient.SendHeartbeatMessage(lError, strError))
        Assert.Equal(3, lError)
        ' Reset so that the second assertion proves the release call sets 3 itself and does not
        ' just leave the value from the heartbeat.
        lError = 0
        Assert.False(udtClient.SendLicenseReleaseMessage(lError, strError))
        Assert.Equal(3, lError)
    End Sub

    <Fact>
    Public Sub NoAnswerWithinTheTimeout_Gives4()
        ' FakeServer(Nothing) accepts and reads but never answers, so the hello waits out the
        ' client's timeout and yields 4.
        Dim udtClient = NewClient(FakeServer(Nothing), 1)
        Dim lError As Integer
        Dim strError As String = ""
        Assert.False(udtClient.SendHelloMessage(lError, strError))
        Assert.Equal(4, lError)
    End Sub

    <Fact>
    Public Sub AnAnswerOfTheWrongType_Gives6()
        ' A well-formed heartbeat response sent in answer to a hello: the message parses, but its
        ' type is wrong, which gives 6.
        Dim strReply As String = New PFLMNetClient.CPXML().BuildHeartbeatMessageResponse(New PFLMNetClient.CHeartbeatMessageResponse With {.ValidationCode = 1})
        Dim udtClient = NewClient(FakeServer(strReply))
        Dim lError As Integer
        Dim strError As String = ""
        Assert.False(udtClient.SendHelloMessage(lError, strError))
        Assert.Equal(6, lError)
    End Sub

    <Fact>
    Public Sub NoServer_Gives7()
        ' With no listener, both hello and licence request fail with 7.
        Dim udtClient = NewClient(FreePort())
        Dim lError As Integer
        Dim strError As String = ""
        Assert.False(udtClient.SendHelloMessage(lError, strError))
        Assert.Equal(7, lError)
        Assert.False(udtClient.SendLicenseRequestMessage("SN-1", "AC-1", "PC", "user", lError, strError))
        Assert.Equal(7, lError)
    End Sub
End Class
