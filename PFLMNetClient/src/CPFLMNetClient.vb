Option Compare Text

Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' This class sends and recieves messages from a server and validates software
''' licenses.
''' </summary>
''' <remarks></remarks>
<ComClass(CPFLMNetClient.ClassId, CPFLMNetClient.InterfaceId, CPFLMNetClient.EventsId)> _
Public Class CPFLMNetClient
    Implements IDisposable

    ''' <summary>
    ''' These three identifiers are handed to the ComClass attribute so that the class, its default
    ''' interface and its events interface are registered for COM; changing any of them makes
    ''' existing COM clients see a different type.
    ''' </summary>
    Public Const ClassId As String = "18de40de-75c4-4183-ba06-22f69053ef7c"
    Public Const InterfaceId As String = "94a1fadf-651b-453e-ade6-0ffeeefaa629"
    Public Const EventsId As String = "2d5fcdf2-5548-4407-b6b7-f39f56fa8a2f"

    ''' <summary>
    ''' The Key used to send the hello message initially in SendHelloMessage
    ''' This is not stripped when passed within the hello message
    ''' </summary>
    Const INITIAL_PASSKEY As String = "YOUR-HELLO-PASSKEY-GUID"

    ''' <summary>
    ''' Customer number returned by the server; it is set only by a successful license request and
    ''' reset to 0 by ReleaseLicense.
    ''' </summary>
    Private m_lCustomerNumber As Long
    ''' <summary>
    ''' Rolling passkey. It starts as INITIAL_PASSKEY, and every successful hello, license request
    ''' or heartbeat reply must echo it as OldPasskey before it is replaced by the reply's
    ''' NewPasskey.
    ''' </summary>
    Private m_strPasskey As String
    ''' <summary>
    ''' Server, port and timeout are filled only by Initialize, so Initialize must run before any
    ''' Send method; otherwise the TcpClient constructor fails and the method reports
    ''' PERROR_WINDOWS_ERROR.
    ''' </summary>
    Private m_strServer As String
    Private m_lPort As Long
    ''' <summary>
    ''' Timeout in seconds, compared with DateDiff seconds in the wait loops. With 5, a call gives
    ''' up once DateDiff reports 6 or more seconds without any data.
    ''' </summary>
    Private m_lTimeout As Long
    ''' <summary>
    ''' Handle from a successful license request, sent back in the release message; ReleaseLicense
    ''' does not clear it.
    ''' </summary>
    Private m_strHandle As String

    Public ReadOnly Property CustomerNumber() As Long
        Get
            Return m_lCustomerNumber
        End Get
    End Property

    ''' <summary>
    ''' Gate for the whole protocol: hello and license request are refused while it is True, and
    ''' heartbeat and release are refused while it is False. The expected order is therefore
    ''' Initialize, SendHelloMessage, SendLicenseRequestMessage, repeated SendHeartbeatMessage, and
    ''' finally SendLicenseReleaseMessage.
    ''' </summary>
    Private m_bHasValidLicense As Boolean = False

    ''' <summary>
    ''' Starts with the initial passkey, no customer number, a zero timeout and an empty handle.
    ''' </summary>
    Public Sub New()
        m_strPasskey = INITIAL_PASSKEY
        m_lCustomerNumber = 0
        m_lTimeout = 0
        m_strHandle = ""
    End Sub

    ''' <summary>
    ''' Integer arguments are stored in Long fields, and the port is narrowed back with CInt when
    ''' connecting. No value is checked here.
    ''' </summary>
    Public Sub Initialize(ByVal strServer As String, ByVal lPort As Integer, ByVal lTimeout As Integer)
        m_strServer = strServer
        m_lPort = lPort
        m_lTimeout = lTimeout
    End Sub

    ''' <summary>
    ''' Performs the handshake: it builds a hello XML carrying the fixed initial passkey, encrypts
    ''' it, sends it over a fresh TCP connection, polls for the encrypted reply, then decrypts,
    ''' type-checks, schema-validates and parses it. On success it adopts the server's new passkey.
    ''' It returns True only on that path, and every path sets lErrorCode and strError.
    ''' </summary>
    Public Function SendHelloMessage(ByRef lErrorCode As Integer, ByRef strError As String) As Boolean
        ' Defaults are written first so the ByRef outputs always hold a value; every return path
        ' below overwrites them.
        lErrorCode = PErrorType.PERROR_SUCCESS
        strError = "The license was retrieved successfully"

        ' If already has a license, return an error.
        If m_bHasValidLicense Then
            lErrorCode = PErrorType.PERROR_LICENSE_ALREADY_EXISTS
            strError = "A license has already been granted for this product on this PC."
            Return False
        End If

        Dim tcpClient As TcpClient = Nothing
        Dim networkStream As NetworkStream = Nothing
        Try
            Dim lNumBytesRead As Integer
            Dim szSendData As String
            Dim szReceiveData As String

            ' Send Message
            Dim XMLParser As New CPXML
            Dim HelloMessage As New CHelloMessage
            Dim encrypt As New CEncrypt

            ' The hello always carries the constant key, not m_strPasskey, yet the reply is later
            ' checked against m_strPasskey.
            HelloMessage.Passkey = INITIAL_PASSKEY
            szSendData = XMLParser.BuildHelloMessage(HelloMessage) ' Build message
            ' The encrypted text is sent as ASCII bytes, so the encryptor's output must stay
            ' within ASCII for the server to receive it unchanged.
            szSendData = encrypt.EncryptEnhancedHardCoded3DES(szSendData) ' Encrypt message
            Dim buffSend As [Byte]() = Encoding.ASCII.GetBytes(szSendData) ' Initialize buffer

            ' Each call opens its own connection; the constructor connects synchronously and
            ' throws on failure, which lands in the Catch block.
            tcpClient = New TcpClient(m_strServer, m_lPort)

            ' Lingering is disabled, so Close returns at once instead of blocking while unsent
            ' data drains.
            Dim option_SendLingerSocket As New LingerOption(False, 0)
            tcpClient.LingerState = option_SendLingerSocket

            networkStream = tcpClient.GetStream() ' Create stream

            ' No length prefix or terminator is written, so the server sees the message as
            ' whatever bytes arrive on this connection.
            networkStream.Write(buffSend, 0, buffSend.Length) ' Send Message
            networkStream.Flush()

            ' Receive response
            ' Wait for some data (would be better to wait for ack - then look for the data - meh)
            Dim bytes As [Byte]() = New [Byte](1024) {}
            lNumBytesRead = 0
            szReceiveData = String.Empty

            ' The loop polls DataAvailable without sleeping. The reply counts as complete as soon
            ' as DataAvailable turns False after the first chunk, so it is whatever had arrived by
            ' then.
            Dim bWaitingForResponseForLoop As Boolean = True
            Dim startTimeHello As Date = Now()

            While bWaitingForResponseForLoop = True
                If networkStream.DataAvailable Then
                    Do
                        ' The buffer holds 1025 bytes because a VB array bound is the upper index;
                        ' each Read appends one chunk.
                        lNumBytesRead = networkStream.Read(bytes, 0, bytes.Length)
                        szReceiveData += Encoding.ASCII.GetString(bytes, 0, lNumBytesRead)
                    Loop While networkStream.DataAvailable
                    bWaitingForResponseForLoop = False

                Else

                    ' Only the wait for the first byte is timed; once data starts arriving, the
                    ' drain loop has no time limit.
                    If DateDiff(DateInterval.Second, startTimeHello, Now()) > m_lTimeout Then
                        bWaitingForResponseForLoop = False
                        lErrorCode = PErrorType.PERROR_TIMEOUT
                        strError = "The CPFLMNetClient object timed out while waiting for a response from the server."
                        ' Closed here because the Return skips the normal close below.
                        networkStream.Close()
                        tcpClient.Close()
                        Return False
                    End If
                End If
            End While

            networkStream.Close()
            tcpClient.Close()

            ' szSendData is reused to hold the decrypted reply text.
            szSendData = encrypt.DecryptEnhancedHardCoded3DES(szReceiveData) ' decrypt

            Dim xmlDoc As New XmlDocument
            ' Malformed XML makes LoadXml throw, so it surfaces as PERROR_WINDOWS_ERROR carrying
            ' the exception text.
            xmlDoc.LoadXml(szSendData) ' put into xml

            Dim MsgType As PMsgType = XMLParser.DetermineMessageType(xmlDoc) ' Determine Message Type

            ' The message type is checked before schema validation, so a well-formed reply of the
            ' wrong kind is reported as an invalid message.
            If MsgType <> PMsgType.PMSG_HELLO_RESPONSE Then
                lErrorCode = PErrorType.PERROR_INVALID_MESSAGE
                strError = "The response from the server was not a valid response."
                Return False

            Else

                Dim helloResponse As New CHelloMessageResponse

                ' On failure the validator fills lErrorCode and strError itself through the ByRef
                ' arguments, and those values are returned unchanged.
                If Not XMLParser.ValidateXMLConformsToSchema(xmlDoc, "PHelloMsgResponseSchema.xsd", lErrorCode, strError) Then
                    Return False
                End If

                If Not XMLParser.ParseHelloMessageResponse(xmlDoc, helloResponse) Then
                    lErrorCode = PErrorType.PERROR_INVALID_MESSAGE
                    strError = "The response from the server was not a valid response."
                    Return False
                Else
                    Dim szNewPasskey, szReceivedPasskey As String
                    szReceivedPasskey = helloResponse.OldPasskey
                    szNewPasskey = helloResponse.NewPasskey

                    ' Option Compare Text makes this comparison case-insensitive. A reply that
                    ' echoes a different passkey is rejected and the stored passkey is left as it
                    ' was.
                    If m_strPasskey <> szReceivedPasskey Then
                        lErrorCode = PErrorType.PERROR_INVALID_MESSAGE
                        strError = "The response from the server was not a valid response."
                        Return False
                    Else
                        lErrorCode = PErrorType.PERROR_SUCCESS
                        strError = ""
                        ' Example: the object holds K0 and the server replies with Old=K0 and
                        ' New=K1; the object now holds K1, and the next request must carry K1.
                        m_strPasskey = szNewPasskey
                        Return True
                    End If

                End If
            End If


        Catch e As Exception
            ' Any exception in building, sending, decrypting or parsing ends up here, and the full
            ' exception text becomes the error string.
            lErrorCode = PErrorType.PERROR_WINDOWS_ERROR
            strError = e.ToString()

            If networkStream IsNot Nothing Then
                networkStream.Close()
            End If

            If tcpClient IsNot Nothing Then
                tcpClient.Close()
            End If

            Return False
        End Try

    End Function


    ''' <summary>
    ''' Asks the server for a license using the passkey obtained from the hello. This is the only
    ''' method that sets m_bHasValidLicense to True, and it also stores the customer number and
    ''' handle. Its transport and reply checks mirror SendHelloMessage.
    ''' </summary>
    Public Function SendLicenseRequestMessage(ByVal strSerialNumber As String, ByVal strAccessCode As String, ByVal strPCName As String, ByVal strUserName As String, ByRef lErrorCode As Integer, ByRef strError As String) As Boolean
        ' Error out if already has a valid license
        If m_bHasValidLicense Then
            lErrorCode = PErrorType.PERROR_LICENSE_ALREADY_EXISTS
            strError = "A license has already been granted for this product on this PC."
            Return False
        End If

        Dim tcpClient As TcpClient = Nothing
        Dim networkStream As NetworkStream = Nothing
        Try
            Dim lNumBytesRead As Integer

            ' Send Message
            Dim XMLParser As New CPXML
            Dim licenseRequestMessage As New CLicenseRequest
            Dim encrypt As New CEncrypt


            With licenseRequestMessage
                .SerialNumber = strSerialNumber
                .AccessCode = strAccessCode
                .PCName = strPCName
                .UserName = strUserName
                ' Carries the rolling passkey, so a successful SendHelloMessage must come first or
                ' the server receives the initial key.
                .Passkey = m_strPasskey
            End With

            Dim szSendData As String = XMLParser.BuildLicenseRequest(licenseRequestMessage)
            szSendData = encrypt.EncryptEnhancedHardCoded3DES(szSendData)


            Dim buffSend As [Byte]() = Encoding.ASCII.GetBytes(szSendData) ' Initialize buffer

            tcpClient = New TcpClient(m_strServer, CInt(m_lPort))
            Dim option_SendLingerSocket As New LingerOption(False, 0)
            tcpClient.LingerState = option_SendLingerSocket

            networkStream = tcpClient.GetStream() ' Create stream

            networkStream.Write(buffSend, 0, buffSend.Length) ' Send Message
            networkStream.Flush()

            ' Receive response
            ' Wait for some data (would be better to wait for ack - then look for the data - meh)
            Dim bytes As [Byte]() = New [Byte](1024) {}
            lNumBytesRead = 0
            Dim szReceiveData As String = String.Empty

            Dim bWaitingForResponseForLoop As Boolean = True
            Dim startTimeLicenseRequest As Date = Now()

            While bWaitingForResponseForLoop = True
                If networkStream.DataAvailable Then
                    Do
                        lNumBytesRead = networkStream.Read(bytes, 0, bytes.Length)
                        szReceiveData += Encoding.ASCII.GetString(bytes, 0, lNumBytesRead)
                    Loop While networkStream.DataAvailable
                    bWaitingForResponseForLoop = False

                Else

                    If DateDiff(DateInterval.Second, startTimeLicenseRequest, Now()) > m_lTimeout Then
                        bWaitingForResponseForLoop = False
                        lErrorCode = PErrorType.PERROR_TIMEOUT
                        strError = "The CPFLMNetClient object timed out while waiting for a response from the server."
                        networkStream.Close()
                        tcpClient.Close()
                        Return False
                    End If
                End If
            End While

            networkStream.Close()
            tcpClient.Close()

            szSendData = encrypt.DecryptEnhancedHardCoded3DES(szReceiveData) ' decrypt

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(szSendData) 'put into xml

            Dim MsgType As PMsgType = XMLParser.DetermineMessageType(xmlDoc)

            If MsgType <> PMsgType.PMSG_LICENSE_REQUEST_RESPONSE Then
                lErrorCode = PErrorType.PERROR_INVALID_MESSAGE
                strError = "The response from the server was not a valid response."
                Return False
            Else
                Dim licenseRequestResponse As New CLicenseRequestResponse

                If Not XMLParser.ValidateXMLConformsToSchema(xmlDoc, "PLicenseRequestResponseSchema.xsd", lErrorCode, strError) Then
                    Return False
                End If

                If Not XMLParser.ParseLicenseRequestResponse(xmlDoc, licenseRequestResponse) Then
                    lErrorCode = PErrorType.PERROR_INVALID_MESSAGE
                    strError = "The response from the server was not a valid response."
                    Return False
                Else
                    ' The server's own error code and description are copied out first, so a
                    ' refusal reaches the caller verbatim.
                    lErrorCode = CInt(licenseRequestResponse.ErrorCode)
                    strError = licenseRequestResponse.ErrorDescription

                    Dim szReceivedPasskey, szNewPasskey, szHandle As String
                    Dim lCustomerNumber As Long
                    szReceivedPasskey = licenseRequestResponse.OldPasskey
                    szNewPasskey = licenseRequestResponse.NewPasskey
                    lCustomerNumber = licenseRequestResponse.CustomerNumber
                    szHandle = licenseRequestResponse.Handle

                    ' On refusal the passkey is not rotated and no customer number or handle is
                    ' stored.
                    If lErrorCode <> PErrorType.PERROR_SUCCESS Then
                        ' There was an error getting a license - so don't let such heartbeats go on
                        m_bHasValidLicense = False
                        Return False
                    Else

                        ' Even a success code is rejected if the echoed passkey does not match; no
                        ' state changes in that case.
                        If m_strPasskey <> szReceivedPasskey Then
                            lErrorCode = PErrorType.PERROR_INVALID_MESSAGE
                            strError = "The response from the server was not a valid response."
                            Return False
                        Else

                            ' All licensed state is committed together, and only after every check
                            ' has passed.
                            lErrorCode = PErrorType.PERROR_SUCCESS
                            strError = ""
                            m_strPasskey = szNewPasskey
                            m_lCustomerNumber = lCustomerNumber
                            m_strHandle = szHandle
                            m_bHasValidLicense = True
                            Return True
                        End If


                    End If

                End If

            End If


        Catch e As Exception
            lErrorCode = PErrorType.PERROR_WINDOWS_ERROR
            strError = e.ToString()
            ' Unlike the hello, an exception here also clears the license flag.
            m_bHasValidLicense = False

            If networkStream IsNot Nothing Then
                networkStream.Close()
            End If

            If tcpClient IsNot Nothing Then
                tcpClient.Close()
            End If

            Return False
        End Try

    End Function


    ''' <summary>
    ''' Keeps a granted license alive: it sends the current passkey and expects a heartbeat reply
    ''' with a non-zero validation code that echoes that passkey, then rotates the passkey. On
    ''' failure it returns False but never clears m_bHasValidLicense.
    ''' </summary>
    Public Function SendHeartbeatMessage(ByRef lErrorCode As Integer, ByRef strError As String) As Boolean
        ' Make sure has a valid license, if not error

        If Not m_bHasValidLicense Then
            lErrorCode = PErrorType.PERROR_NO_LICENSE_EXISTS
            strError = "No license has been granted for this product on this PC for hbm."
            Return False
        End If

        Dim tcpClient As TcpClient = Nothing
        Dim networkStream As NetworkStream = Nothing
        Try

            Dim lNumBytesRead As Integer


            Dim XMLParser As New CPXML
            Dim HeartbeatMessage As New CHeartbeatMessage
            Dim encrypt As New CEncrypt

            With HeartbeatMessage
                .Passkey = m_strPasskey
            End With

            Dim szSendData As String = XMLParser.BuildHeartbeatMessage(HeartbeatMessage)
            szSendData = encrypt.EncryptEnhancedHardCoded3DES(szSendData)

            Dim buffSend As [Byte]() = Encoding.ASCII.GetBytes(szSendData) ' Initialize buffer

            tcpClient = New TcpClient(m_strServer, CInt(m_lPort))
            Dim option_SendLingerSocket As New LingerOption(False, 0)
            tcpClient.LingerState = option_SendLingerSocket
            networkStream = tcpClient.GetStream() ' Create stream

            networkStream.Write(buffSend, 0, buffSend.Length) ' Send Message
            networkStream.Flush()


            ' Receive response
            ' Wait for some data (would be better to wait for ack - then look for the data - meh)
            Dim bytes As [Byte]() = New [Byte](1024) {}
            lNumBytesRead = 0
            Dim szReceiveData As String = String.Empty

            Dim bWaitingForResponseForLoop As Boolean = True
            Dim startTimeHeartbeat As Date = Now()
            While bWaitingForResponseForLoop = True
                If networkStream.DataAvailable Then
                    ' The flag is cleared before draining here; the effect is the same as in the
                    ' other loops because the While condition is only re-checked afterwards.
                    bWaitingForResponseForLoop = False
                    Do
                        lNumBytesRead = networkStream.Read(bytes, 0, bytes.Length)
                        szReceiveData += Encoding.ASCII.GetString(bytes, 0, lNumBytesRead)
                    Loop While networkStream.DataAvailable

                Else

                    If DateDiff(DateInterval.Second, startTimeHeartbeat, Now()) > m_lTimeout Then
                        bWaitingForResponseForLoop = False
                        lErrorCode = PErrorType.PERROR_TIMEOUT
                        strError = "The CPFLMNetClient object timed out while waiting for a response from the server."
                        networkStream.Close()
                        tcpClient.Close()
                        Return False
                    End If
                End If
            End While

            networkStream.Close()
            tcpClient.Close()

            ' lNumBytesRead holds only the count from the last Read in the drain loop, so this
            ' reports no response whenever that final read returned zero bytes.
            If lNumBytesRead = 0 Then
                lErrorCode = PErrorType.PERROR_TIMEOUT
                strError = "The server did not respond to this request."
                Return False
            End If

            szSendData = encrypt.DecryptEnhancedHardCoded3DES(szReceiveData)
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(szSendData)

            Dim MsgType As PMsgType = XMLParser.DetermineMessageType(xmlDoc)

            If MsgType <> PMsgType.PMSG_HEARTBEAT_RESPONSE Then
                lErrorCode = PErrorType.PERROR_INVALID_MESSAGE
                strError = "The response from the server was not a valid heartbeat response."
                Return False
            Else
                Dim heartbeatResponse As New CHeartbeatMessageResponse

                ' Unlike the other methods, the validator's own code and text are replaced with a
                ' heartbeat-specific message.
                If Not XMLParser.ValidateXMLConformsToSchema(xmlDoc, "PHeartbeatMsgResponseSchema.xsd", lErrorCode, strError) Then
                    lErrorCode = PErrorType.PERROR_INVALID_MESSAGE
                    strError = "The response from the server did not conform to a heartbeat response."
                    Return False
                End If
                If Not XMLParser.ParseHeartbeatMessageResponse(xmlDoc, heartbeatResponse) Then
                    lErrorCode = PErrorType.PERROR_INVALID_MESSAGE
                    strError = "The response from the server was not parsable."
                    Return False
                Else
                    Dim lValidate As Long
                    Dim szNewPasskey, szReceivedPasskey As String

                    lValidate = heartbeatResponse.ValidationCode
                    szReceivedPasskey = heartbeatResponse.OldPasskey
                    szNewPasskey = heartbeatResponse.NewPasskey

                    ' A zero validation code is reported as PERROR_NO_LICENSE_EXISTS, but the
                    ' license flag stays True, so the caller can still send further heartbeats or
                    ' a release.
                    If lValidate = 0 Then ' Heartbeat Error--Didn't receive valid heartbeat message from server
                        lErrorCode = PErrorType.PERROR_NO_LICENSE_EXISTS
                        strError = "The validation from the server response is incorrect."
                        Return False
                    Else
                        ' A mismatch means the reply does not answer the passkey this object last
                        ' sent; the passkey is kept so the next heartbeat reuses it.
                        If m_strPasskey <> szReceivedPasskey Then
                            lErrorCode = PErrorType.PERROR_INVALID_MESSAGE
                            strError = "The response from the server was from a different request."
                            Return False
                        Else
                            ' Reset the error variables
                            lErrorCode = PErrorType.PERROR_SUCCESS
                            strError = ""
                            ' Rotating here is what keeps consecutive heartbeats in step with the
                            ' server.
                            m_strPasskey = szNewPasskey
                            Return True
                        End If

                    End If
                End If

            End If


        Catch e As Exception
            lErrorCode = PErrorType.PERROR_WINDOWS_ERROR
            strError = e.ToString()

            If networkStream IsNot Nothing Then
                networkStream.Close()
            End If

            If tcpClient IsNot Nothing Then
                tcpClient.Close()
            End If

            Return False
        End Try

    End Function


    ''' <summary>
    ''' Sends only the stored handle, with no passkey, and does not wait for any reply. True means
    ''' the bytes were written and local license state was reset, not that the server acknowledged
    ''' the release.
    ''' </summary>
    Public Function SendLicenseReleaseMessage(ByRef lErrorCode As Integer, ByRef strError As String) As Boolean
        ' Make sure has a valid license, if not error
        If Not m_bHasValidLicense Then
            lErrorCode = PErrorType.PERROR_NO_LICENSE_EXISTS
            strError = "No license has been granted for this product on this PC."
            Return False
        End If

        Dim tcpClient As TcpClient = Nothing
        Dim networkStream As NetworkStream = Nothing
        Try

            Dim XMLParser As New CPXML
            Dim licenseRelease As New CLicenseReleaseMessage
            Dim encrypt As New CEncrypt

            With licenseRelease
                .Handle = m_strHandle
            End With

            Dim szSendData As String = XMLParser.BuildLicenseReleaseMessage(licenseRelease)
            szSendData = encrypt.EncryptEnhancedHardCoded3DES(szSendData)

            Dim buffSend As [Byte]() = Encoding.ASCII.GetBytes(szSendData) ' Initialize buffer

            tcpClient = New TcpClient(m_strServer, CInt(m_lPort))
            Dim option_SendLingerSocket As New LingerOption(False, 0)
            tcpClient.LingerState = option_SendLingerSocket
            networkStream = tcpClient.GetStream() ' Create stream

            networkStream.Write(buffSend, 0, buffSend.Length) ' Send Message


            networkStream.Flush()
            ' The connection is closed right after the write because no response is read.
            networkStream.Close()
            tcpClient.Close()

            lErrorCode = PErrorType.PERROR_SUCCESS
            strError = ""

            ' ReleaseLicense only resets state while the flag is still True, so it must run before
            ' the flag is cleared on the next line; in the other order the passkey and customer
            ' number would survive.
            ReleaseLicense()
            m_bHasValidLicense = False

            Return True

        Catch e As Exception
            lErrorCode = PErrorType.PERROR_WINDOWS_ERROR
            strError = e.ToString()
            ' This path clears the flag without calling ReleaseLicense, so the rotated passkey and
            ' customer number remain from the licensed session.
            m_bHasValidLicense = False ' Even with exception assume it's responsible for closing

            If networkStream IsNot Nothing Then
                networkStream.Close()
            End If

            If tcpClient IsNot Nothing Then
                tcpClient.Close()
            End If

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Everything that has to go away
    ''' before another license can be garnered
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReleaseLicense()
        ' The guard makes repeated calls harmless. The handle is not reset, so it keeps the last
        ' granted value until the next successful license request.
        If m_bHasValidLicense Then
            m_bHasValidLicense = False
            m_strPasskey = INITIAL_PASSKEY
            m_lCustomerNumber = 0
        End If
    End Sub

    ''' <summary>
    ''' Standard dispose pattern; no connection is held between calls because each Send method
    ''' closes its own client and stream.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Holds no cleanup, so disposing changes no license state and sends nothing to the server.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)

    End Sub

End Class
