Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml

''' <summary>
''' Runs a TCP license server: it loads a pool of licenses from the license file, accepts encrypted
''' XML requests from clients, grants, renews and releases seats, and expires seats whose heartbeats
''' stop arriving.
''' </summary>
Friend Class CPFLMServerClient

#Region "Private members"
    ''' <summary>
    ''' Lifecycle states held in m_nState: IDLE allows StartListening, CANCELLING tells the listen
    ''' loop to end, and ACTIVE is set once the TCP listener has started.
    ''' </summary>
    Private Const STATE_IDLE As Integer = 0
    Private Const STATE_CANCELLING As Integer = 1
    Private Const STATE_ACTIVE As Integer = 2
    ''' <summary>
    ''' Measured in whole minutes by the DateDiff call in RefreshLicenses.
    ''' </summary>
    Private Const MAX_HEARTBEAT_TIMEOUT As Integer = 5
    Private m_lPort As Long
    Private m_strIPAddress As String
    ''' <summary>
    ''' Seats currently granted to clients (CActiveLicense); each one points back to its pool entry
    ''' through ParentHandle. Every access below also takes SyncLock on this list, so compound steps
    ''' such as find-then-remove run as one unit.
    ''' </summary>
    Private m_udtActiveLicenseArray As ArrayList = ArrayList.Synchronized(New ArrayList())
    ''' <summary>
    ''' Pool of licenses (CLicense) read from the license file; GrantLicense and ReleaseLicense on
    ''' these entries take and return seats.
    ''' </summary>
    Private m_udtLicenseArray As ArrayList = ArrayList.Synchronized(New ArrayList())
    Private m_lCustomerNumber As Long
    Private m_strSerialNumber As String
    Private m_strAccessCode As String
    ''' <summary>
    ''' Guarded by m_rwLock; read with a reader lock and changed only under the writer lock.
    ''' </summary>
    Private m_nState As Integer
    Private m_tcpListener As TcpListener
    Private m_ListenThread As Thread
    ''' <summary>
    ''' Drives RefreshLicenses periodically so stale seats are reclaimed even when no heartbeat
    ''' messages arrive.
    ''' </summary>
    Private WithEvents Timer1 As System.Timers.Timer = New System.Timers.Timer
    Private m_rwLock As ReaderWriterLock = New ReaderWriterLock()
    ''' <summary>
    ''' A fresh GUID per instance, written into debug lines so log output from different server
    ''' instances can be told apart.
    ''' </summary>
    Private m_strGUID As String

#End Region

#Region "Public interface"

    ''' <summary>
    ''' Customer Number of this server
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CustomerNumber As Long
        Get
            Return m_lCustomerNumber
        End Get
    End Property

    ''' <summary>
    ''' Serial Number of this server
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SerialNumber As String
        Get
            Return m_strSerialNumber
        End Get
    End Property

    Public ReadOnly Property AccessCode As String
        Get
            Return m_strAccessCode
        End Get
    End Property

    Public ReadOnly Property GUID As String
        Get
            Return m_strGUID
        End Get
    End Property

    ''' <summary>
    ''' Read only when Listen creates the TcpListener, so a new value takes effect on the next
    ''' StartListening.
    ''' </summary>
    Public Property Port() As Long
        Get
            Return m_lPort
        End Get
        Set(value As Long)
            m_lPort = value
        End Set
    End Property

    ''' <summary>
    ''' This is the address that this license server happens to live at
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IPAddress() As String
        Get
            Return m_strIPAddress
        End Get
        Set(value As String)
            m_strIPAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Sets defaults (port 1024, all interfaces, IDLE) and starts the refresh timer; nothing
    ''' listens until StartListening is called.
    ''' </summary>
    Public Sub New()

        Timer1.Enabled = False
        ' Polling period set to one minute
        Timer1.Interval = 60000

        m_strGUID = System.Guid.NewGuid().ToString()
        Me.m_lPort = 1024
        Me.m_strIPAddress = "0.0.0.0"

        ' Set the State of the server to be idle
        Me.m_rwLock.AcquireWriterLock(5000)
        Me.m_nState = STATE_IDLE
        Me.m_rwLock.ReleaseWriterLock()
        Dim dteDateTime As DateTime

        dteDateTime = Now
        Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " New Instance with GUID: " & m_strGUID & vbNewLine)

        ' The timer is enabled only after the GUID and state are set, since RefreshLicenses logs
        ' the GUID on its first tick.
        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' Reads the license file into the license array
    ''' </summary>
    ''' <param name="lErrorCode">Error code</param>
    ''' <param name="strError">Error information</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadLicenseFile(ByRef lErrorCode As Long, ByRef strError As String) As Boolean
        ' The timestamp is taken once, so every debug line this call writes carries the time of
        ' entry.
        Dim dteDateTime As DateTime = Now

        Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Entered Read License File for GUID: " & m_strGUID & vbNewLine)

        ' We should clear the license arrays before reading the licenses here
        SyncLock (m_udtActiveLicenseArray)
            ' Clear the license array
            m_udtActiveLicenseArray.Clear()
        End SyncLock

        SyncLock (m_udtLicenseArray)
            ' Clear the license array
            m_udtLicenseArray.Clear()
        End SyncLock

        Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " License information cleared for GUID: " & m_strGUID & vbNewLine)

        Try
            Dim udtXMLDoc As New CPXML
            Dim bSuccess As Boolean = False

            ' A missing file is reported as a Windows error with the path in strError, and the
            ' lists stay empty.
            If (udtXMLDoc.LicenseFileExists = False) Then
                lErrorCode = PErrorType.PERROR_WINDOWS_ERROR
                strError = "License file " & udtXMLDoc.LicenseFilePath & " does not exist."
                Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Unable to open license file for GUID: " & m_strGUID & vbNewLine)
                Return False
            End If

            Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Attempting license file parsing for GUID: " & m_strGUID & vbNewLine)

            ' Parse the license file(s) here
            SyncLock (m_udtLicenseArray)
                ' Fills the pool and passes the server's customer number, serial number and access
                ' code along with the error outputs.
                bSuccess = udtXMLDoc.ParseLicenseFile(m_udtLicenseArray, m_lCustomerNumber, m_strSerialNumber, m_strAccessCode, lErrorCode, strError)
                If (bSuccess = False) Then
                    g_ErrorLog.WriteInformation("Unable to parse license file: " & strError)
                Else
                    For Each udtLicense As CLicense In m_udtLicenseArray
                        g_ErrorLog.WriteInformation("Licensed product " & udtLicense.ProductName.ToString() & " Number of seats " & udtLicense.LicensedSeats.ToString())
                    Next
                End If
            End SyncLock

            If (bSuccess = False) Then
                Return False
            Else
                Return True
            End If

        Catch udtError As Exception
            lErrorCode = PErrorType.PERROR_WINDOWS_ERROR
            strError = udtError.ToString()
            Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " license file parsing exception: " & strError & vbNewLine)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the licenses and starts the listening thread
    ''' </summary>
    ''' <param name="lErrorCode">Error Code</param>
    ''' <param name="strError">Error Information</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartListening(ByRef lErrorCode As Long, ByRef strError As String) As Boolean
        Dim dteDateTime As DateTime = Now

        Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Entered Start Listening for GUID: " & m_strGUID & vbNewLine)

        ' Make sure we are not already listening
        Me.m_rwLock.AcquireReaderLock(5000)
        ' The reader lock is released on both paths before the file is read, so the long parse
        ' does not hold m_rwLock.
        If (Me.m_nState <> STATE_IDLE) Then
            lErrorCode = PErrorType.PERROR_ALREADY_LISTENING
            strError = "The server is already listening to the port or is trying to cancel."
            Me.m_rwLock.ReleaseReaderLock()
            Return False
        End If
        Me.m_rwLock.ReleaseReaderLock()
        Try
            ' Read the license file
            If (ReadLicenseFile(lErrorCode, strError) = False) Then
                Return False
            End If

            ' The listener is created and bound on this new thread, so bind failures appear only
            ' in the debug log, not in this method's result.
            m_ListenThread = New Thread(AddressOf Listen)
            m_ListenThread.Start()

            Return True
        Catch udtError As Exception
            lErrorCode = PErrorType.PERROR_WINDOWS_ERROR
            strError = udtError.ToString()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the server as cancelling and stops the listener; stopping makes the blocking
    ''' AcceptTcpClient in Listen throw a SocketException, which ends its loop and lets it clear the
    ''' lists and return to IDLE.
    ''' </summary>
    Public Sub StopListening()
        Dim dteDateTime As DateTime = Now

        Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Stop Listening Entered for GUID: " & m_strGUID & vbNewLine)

        Try
            Me.m_rwLock.AcquireWriterLock(5000)
            Me.m_nState = STATE_CANCELLING
            If (Not (Me.m_tcpListener Is Nothing)) Then
                Me.m_tcpListener.Stop()
            End If
            ' ReleaseLock drops the writer lock however many times this thread holds it.
            Me.m_rwLock.ReleaseLock()
        Catch e As Exception
            Me.m_rwLock.AcquireWriterLock(10000)
            Me.m_nState = STATE_CANCELLING
            If (Not (Me.m_tcpListener Is Nothing)) Then
                Me.m_tcpListener.Stop()
            End If
            Me.m_rwLock.ReleaseLock()
        End Try
    End Sub

    ''' <summary>
    ''' Ensure if a handle is invalidated that the license goes back into the pool for matching socket.
    ''' </summary>
    ''' <param name="strHandle"></param>
    ''' <remarks></remarks>
    Public Sub InvalidateLicense(ByVal strHandle As String)

        Dim dteDateTime As DateTime = Now
        Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Entered Invalidate License for GUID: " & m_strGUID & vbNewLine)

        ' Parent handle string value needs to be valid scope to search in the other handle
        Dim strParentHandle As String

        SyncLock (Me.m_udtActiveLicenseArray)
            For Each udtActLic As CActiveLicense In Me.m_udtActiveLicenseArray
                If (strHandle = udtActLic.Handle) Then
                    strParentHandle = udtActLic.ParentHandle
                    ' The loop exits right after this Remove, because going on with a For Each
                    ' over a list that has just changed would throw.
                    m_udtActiveLicenseArray.Remove(udtActLic)
                    ' The pool entry whose Handle equals the seat's ParentHandle is the one the
                    ' seat was granted from in AddActiveLicense.
                    SyncLock (m_udtLicenseArray)
                        For Each udtLic As CLicense In m_udtLicenseArray
                            If udtLic.Handle = strParentHandle Then
                                udtLic.ReleaseLicense()
                                Exit For
                            End If
                        Next
                    End SyncLock
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

#End Region

#Region "Private functions"

    ''' <summary>
    ''' Main loop that services the sockets and does the work.
    ''' Each accepted connection is handled in a pool thread.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Listen()
        Dim dteDateTime As DateTime

        dteDateTime = Now
        Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Listen Thread started for GUID: " & m_strGUID & vbNewLine)

        Try

            ' Chooses the local address to bind to, either all interfaces or an address resolved
            ' from m_strIPAddress.
            Dim hostAddress As System.Net.IPAddress
            If (m_strIPAddress.Equals("0.0.0.0")) Then
                hostAddress = System.Net.IPAddress.Any
            Else
                Dim myIPHost As IPHostEntry

                ' Get the host entry for the possibly given DNS name.  If it's a straight IP
                ' to start with this will return with the IP address as the first entry.
                myIPHost = Dns.GetHostEntry(m_strIPAddress)

                ' The following assumes that, if an IP address is possible, that it's the
                ' first entry in AddressList().  Return the IP address if there is one, or
                ' else pass the original string back
                If ((m_strIPAddress.Contains(".")) And (myIPHost.AddressList.Length > 1)) Then
                    hostAddress = myIPHost.AddressList(1)
                Else
                    hostAddress = myIPHost.AddressList(0)
                End If
            End If

            m_tcpListener = New TcpListener(hostAddress, m_lPort)
            m_tcpListener.Start()
            ' ACTIVE is set only after Start succeeds, so a bind failure falls to the catch with
            ' the state still IDLE.
            Me.m_rwLock.AcquireWriterLock(5000)
            Me.m_nState = STATE_ACTIVE
            Me.m_rwLock.ReleaseWriterLock()

            Do While (True)

                ' The cancel flag is checked before each blocking accept; a cancel made while
                ' blocked arrives as the SocketException caught below.
                Me.m_rwLock.AcquireReaderLock(5000)
                If (Me.m_nState = STATE_CANCELLING) Then
                    Me.m_rwLock.ReleaseReaderLock()
                    Exit Do
                End If
                Me.m_rwLock.ReleaseReaderLock()

                Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Listen Thread attempting block on AcceptTcpClient" & vbNewLine)

                Dim udtTCPClient As TcpClient = m_tcpListener.AcceptTcpClient()
                Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Listen Thread accept client starting" & vbNewLine)
                ' The TcpClient is handed to a pool thread, and ProcessReceivedData closes it;
                ' this loop returns at once to accept the next connection.
                ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf Me.ProcessReceivedData), udtTCPClient)

                Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Thread pool queued" & vbNewLine)
            Loop
        Catch ex As SocketException
            Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Listen Thread socket exception occurred socket exception [" & ex.Message & "]" & vbNewLine)
        End Try

        ' Terminate all of the active connections
        Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Terminating all connections" & vbNewLine)

        ' Clearing the lists and resetting to IDLE under the writer lock means StartListening
        ' cannot see IDLE before the lists are empty.
        Me.m_rwLock.AcquireWriterLock(5000)
        SyncLock (m_udtLicenseArray)
            ' Clear the license array
            m_udtLicenseArray.Clear()
        End SyncLock

        SyncLock (m_udtActiveLicenseArray)
            ' Clear the license array
            m_udtActiveLicenseArray.Clear()
        End SyncLock

        ' Terminate the connection and the service thread
        Me.m_nState = STATE_IDLE
        Me.m_rwLock.ReleaseWriterLock()
    End Sub

    ''' <summary>
    ''' The timer is turned off while the refresh runs so a slow pass cannot overlap the next
    ''' Elapsed event, which fires on a pool thread.
    ''' </summary>
    Private Sub Timer1_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        Timer1.Enabled = False
        RefreshLicenses()
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Expires every seat whose last heartbeat is too old and gives its seat back to the pool;
    ''' called by the timer and before each heartbeat is checked.
    ''' </summary>
    Private Sub RefreshLicenses()
        ' Errors are skipped and execution goes on with the next statement, so a bad entry does
        ' not stop the rest of the pass.
        On Error Resume Next

        Dim dteNow As DateTime = Now

        Me.WriteDebuggingInformation(Format(dteNow, "Short Date") & " " & Format(dteNow, "Long Time") & " Entered Refresh Licenses for GUID: " & m_strGUID & vbNewLine)

        SyncLock (Me.m_udtActiveLicenseArray)
            ' Walking backwards by index lets entries be removed without shifting the ones still
            ' to be visited.
            For nIndex As Integer = Me.m_udtActiveLicenseArray.Count - 1 To 0 Step -1
                Dim udtActLicense As CActiveLicense = CType(Me.m_udtActiveLicenseArray(nIndex), CActiveLicense)
                Dim dteHeartbeat As DateTime = udtActLicense.LastHeartbeat
                ' DateDiff counts minute boundaries crossed, not elapsed seconds; for example, a
                ' heartbeat at 10:00:30 expires at 10:06:10 (6 > 5), but not at 10:05:59 (5).
                If (DateDiff(DateInterval.Minute, dteHeartbeat, dteNow) > MAX_HEARTBEAT_TIMEOUT) Then
                    Dim strParentHandle As String = udtActLicense.ParentHandle
                    m_udtActiveLicenseArray.Remove(udtActLicense)
                    SyncLock (m_udtLicenseArray)

                        'release license
                        For Each udtLic As CLicense In m_udtLicenseArray
                            If udtLic.Handle = strParentHandle Then
                                udtLic.ReleaseLicense()
                                Exit For
                            End If
                        Next
                    End SyncLock
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes one seat from udtLicense and records the grant under the new passkey and the handle
    ''' that will be sent to the client; returns False, recording nothing, when GrantLicense
    ''' refuses.
    ''' </summary>
    Private Function AddActiveLicense(ByVal strPasskey As String, ByVal udtLicense As CLicense, ByVal udtLicenseRequest As CLicenseRequest, ByVal strHandle As String) As Boolean
        Dim dteDateTime As DateTime = Now

        Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Entered Add Active License for GUID: " & Me.m_strGUID & vbNewLine)

        If (udtLicense.GrantLicense() = True) Then
            g_ErrorLog.WriteInformation("License for " & udtLicense.ProductName & " granted to " & udtLicenseRequest.PCName & " located at " & udtLicenseRequest.IPAddress)
            ' The new seat stores the pool entry's Handle as its parent and strHandle as its own
            ' handle, and its heartbeat clock starts now.
            Dim udtActLicense As New CActiveLicense(strPasskey, udtLicense.ProductName, udtLicense.SerialNumber, udtLicense.AccessCode, udtLicenseRequest.PCName, udtLicenseRequest.IPAddress, udtLicenseRequest.UserName, Now(), udtLicense.Handle, strHandle)
            SyncLock (m_udtActiveLicenseArray)
                m_udtActiveLicenseArray.Add(udtActLicense)
            End SyncLock
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Rotates the seat's passkey and resets its heartbeat time, so the client's next heartbeat
    ''' must present strNewPasskey to be recognised.
    ''' </summary>
    Private Sub UpdateActiveLicense(ByVal udtActiveLicense As CActiveLicense, ByVal strNewPasskey As String)
        Dim dteDateTime As DateTime = Now

        Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Entered Update Active License for GUID: " & Me.m_strGUID & vbNewLine)

        udtActiveLicense.Passkey = strNewPasskey
        udtActiveLicense.LastHeartbeat = dteDateTime
    End Sub

    ''' <summary>
    ''' Returns the seat to the pool entry named by its ParentHandle and drops it from the active
    ''' list; returns False when no pool entry matches, leaving the seat in place.
    ''' </summary>
    Private Function ReleaseLicense(ByVal udtActiveLicense As CActiveLicense) As Boolean
        Dim dteDateTime As DateTime = Now

        Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " Entered Release License for GUID: " & Me.m_strGUID & vbNewLine)

        ' The caller already holds the lock on the active list and exits its own loop right after
        ' this call, so the Remove below does not disturb an ongoing enumeration.
        For Each udtLicense As CLicense In m_udtLicenseArray
            If (udtLicense.Handle = udtActiveLicense.ParentHandle) Then
                udtLicense.ReleaseLicense()
                g_ErrorLog.WriteInformation("License for " & udtLicense.ProductName & " released by " & udtActiveLicense.PCName & " located at " & udtActiveLicense.IPAddress)
                m_udtActiveLicenseArray.Remove(udtActiveLicense)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Process the received data
    ''' </summary>
    ''' <param name="oTCPClient">Client object to read from.</param>
    ''' <remarks>This does high level processing of the requests returns and sends back to the requesting client.</remarks>
    Private Sub ProcessReceivedData(oTCPClient)
        Dim dteDateTime As DateTime = Now
        Dim udtTCPStream As NetworkStream = Nothing
        Dim strFromAddress As String = ""
        Try

            ' Extract the content...the content comes to us as encrypted text
            udtTCPStream = CType(oTCPClient.GetStream(), NetworkStream)

            ' The sender's address is recorded on granted seats and appears in the license log
            ' lines.
            strFromAddress = GetStreamIPAddress(udtTCPStream)

            ' Receive the encrypted message
            Dim strReceiveData As String = ""
            ' VB array bounds are upper indexes, so this buffer holds ReceiveBufferSize + 1 bytes.
            Dim bytesReceived(oTCPClient.ReceiveBufferSize) As Byte
            Dim nBytesReturned As Integer
            ' Chunks are read and joined until no more data is waiting right now; a request still
            ' arriving in later packets after a pause would be cut short.
            Do
                nBytesReturned = udtTCPStream.Read(bytesReceived, 0, bytesReceived.Length)
                Dim strData As String = Encoding.ASCII.GetString(bytesReceived, 0, nBytesReturned)
                strReceiveData = strReceiveData & strData
            Loop While udtTCPStream.DataAvailable
            Me.WriteDebuggingInformation("Turned into string that is " & strReceiveData.Length.ToString() & vbNewLine)

            dteDateTime = Now

            ' Decrypt the contents of the message with whatwever encryption we are using
            Dim udtEncrypt As New CEncrypt
            strReceiveData = udtEncrypt.DecryptEnhancedHardCoded3DES(strReceiveData)

            dteDateTime = Now
            'Write decrypted data to log
            Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " decrypted data stream: " & strReceiveData & vbNewLine)

            Dim udtDoc As New XmlDocument
            ' With no XmlResolver the document loader does not fetch external DTDs or entities
            ' named in the incoming text.
            udtDoc.XmlResolver = Nothing

            ' The decrypted content is coming in from the line...lets put it into the xml document
            udtDoc.LoadXml(strReceiveData)

            ' Initialize the response string to empty string
            Dim strResponse As String = ""

            Dim udtPXML As New CPXML
            ' Each type below is checked against its own XSD and then parsed; a failure at either
            ' step leaves strResponse empty, so nothing is sent back and the connection just
            ' closes.
            Dim eMsgType As PMsgType = udtPXML.DetermineMessageType(udtDoc)
            Dim strError As String = ""
            Dim lErrorCode As Long

            Select Case eMsgType

                Case PMsgType.PMSG_HELLO

                    ' These requests receive the current customer number, so do nothing with
                    ' lCustomerNumber.
                    Dim udtHelloMsg As New CHelloMessage
                    If (udtPXML.ValidateXMLConformsToSchema(udtDoc, "PHelloMsgSchema.xsd", lErrorCode, strError) = False) Then
                        strResponse = ""
                    Else
                        If (udtPXML.ParseHelloMessage(udtDoc, udtHelloMsg) = False) Then
                            strResponse = ""
                        Else

                            ' This request received, so send back the response message
                            Dim udtHelloResponse As New CHelloMessageResponse
                            With udtHelloResponse
                                .OldPasskey = udtHelloMsg.Passkey
                                ' The hello reply echoes the client's passkey and issues a fresh
                                ' one for its next message.
                                .NewPasskey = System.Guid.NewGuid().ToString()
                            End With

                            strResponse = udtPXML.BuildHelloMessageResponse(udtHelloResponse)
                        End If
                    End If

                Case PMsgType.PMSG_LICENSE_REQUEST
                    Dim udtLicenseRequest As New CLicenseRequest
                    udtLicenseRequest.IPAddress = strFromAddress

                    ' The sender's address is set before parsing, so it is recorded even though
                    ' the request body does not carry it.
                    If (udtPXML.ValidateXMLConformsToSchema(udtDoc, "PLicenseRequestSchema.xsd", lErrorCode, strError) = False) Then
                        strResponse = ""

                    ElseIf (udtPXML.ParseLicenseRequest(udtDoc, udtLicenseRequest) = False) Then
                        ' Could not parse it...we may have to send back an error response, as opposed to just failing here
                        strResponse = ""
                    Else
                        Dim udtLicenseRequestResponse As New CLicenseRequestResponse
                        With udtLicenseRequestResponse
                            .CustomerNumber = m_lCustomerNumber
                            .OldPasskey = udtLicenseRequest.Passkey
                            .NewPasskey = System.Guid.NewGuid().ToString()
                            ' This new GUID becomes the granted seat's Handle, which the client
                            ' later sends in release messages.
                            .Handle = System.Guid.NewGuid().ToString()
                            ' The reply starts out as a refusal and is changed to success only
                            ' when a grant goes through.
                            .ErrorCode = PErrorType.PERROR_NO_LICENSE_AVAILABLE
                            .ErrorDescription = "No Licenses are currently available for this product."

                            SyncLock (m_udtLicenseArray)
                                For Each udtLicense As CLicense In m_udtLicenseArray
                                    ' Only the first pool entry matching both serial number and
                                    ' access code is tried; if that entry has no seat left, the
                                    ' search stops there.
                                    If (udtLicense.SerialNumber = udtLicenseRequest.SerialNumber And udtLicense.AccessCode = udtLicenseRequest.AccessCode) Then
                                        If (AddActiveLicense(.NewPasskey, udtLicense, udtLicenseRequest, .Handle) = False) Then
                                            Exit For
                                        Else
                                            .ErrorCode = PErrorType.PERROR_SUCCESS
                                            .ErrorDescription = "Success"
                                            Exit For
                                        End If
                                    End If
                                Next
                            End SyncLock
                        End With

                        ' Respond now
                        strResponse = udtPXML.BuildLicenseRequestResponse(udtLicenseRequestResponse)
                    End If

                Case PMsgType.PMSG_HEARTBEAT
                    Dim udtHeartbeatMessage As New CHeartbeatMessage
                    If (udtPXML.ValidateXMLConformsToSchema(udtDoc, "PHeartbeatMsgSchema.xsd", lErrorCode, strError) = False) Then
                        strResponse = ""
                    Else
                        If (udtPXML.ParseHeartbeatMessage(udtDoc, udtHeartbeatMessage) = False) Then
                            strResponse = ""
                        Else

                            Dim udtHeartBeatResponse As New CHeartbeatMessageResponse
                            With udtHeartBeatResponse
                                .OldPasskey = udtHeartbeatMessage.Passkey
                                .NewPasskey = System.Guid.NewGuid().ToString()
                                .ValidationCode = 0

                                ' Stale seats are expired first, so a heartbeat that arrives too
                                ' late finds no matching passkey and gets ValidationCode 0.
                                RefreshLicenses()

                                SyncLock (m_udtActiveLicenseArray)
                                    For Each udtActiveLicense As CActiveLicense In m_udtActiveLicenseArray
                                        ' Seats are matched by the passkey last issued to them; a
                                        ' match sets ValidationCode to 1 and rotates the passkey.
                                        If (udtActiveLicense.Passkey = .OldPasskey) Then
                                            .ValidationCode = 1
                                            UpdateActiveLicense(udtActiveLicense, .NewPasskey)
                                            Exit For
                                        End If
                                    Next
                                End SyncLock
                            End With

                            strResponse = udtPXML.BuildHeartbeatMessageResponse(udtHeartBeatResponse)
                        End If
                    End If


                Case PMsgType.PMSG_LICENSE_RELEASE
                    Dim udtLicenseReleaseMessage As New CLicenseReleaseMessage
                    If (udtPXML.ValidateXMLConformsToSchema(udtDoc, "PLicenseReleaseMsgSchema.xsd", lErrorCode, strError) = False) Then
                        strResponse = ""
                    Else
                        If (udtPXML.ParseLicenseReleaseMessage(udtDoc, udtLicenseReleaseMessage) = False) Then
                            strResponse = ""
                        Else

                            ' No response is sent back for this message type.  A message is generated if the handle
                            ' is not found, but no action is performed.
                            strResponse = ""

                            SyncLock (m_udtActiveLicenseArray)
                                For Each udtActiveLicense As CActiveLicense In m_udtActiveLicenseArray
                                    If (udtActiveLicense.Handle = udtLicenseReleaseMessage.Handle) Then
                                        ReleaseLicense(udtActiveLicense)
                                        Exit For
                                    End If
                                Next
                            End SyncLock
                        End If
                    End If

                Case PMsgType.PMSG_STATUS_REQUEST
                    Dim udtLicenseStatusRequest As New CLicenseStatusRequest
                    If (udtPXML.ValidateXMLConformsToSchema(udtDoc, "PLicenseStatusRequestSchema.xsd", lErrorCode, strError) = False) Then
                        strResponse = ""
                    Else
                        If (udtPXML.ParseLicenseStatusRequest(udtDoc, udtLicenseStatusRequest) = False) Then
                            strResponse = ""
                        Else

                            ' Get a copy of our licenses
                            Dim udtLicenses As ArrayList
                            Dim udtActiveLicenses As ArrayList

                            ' The status builder receives the shared list objects themselves.
                            SyncLock (m_udtLicenseArray)
                                udtLicenses = m_udtLicenseArray
                            End SyncLock

                            SyncLock (m_udtActiveLicenseArray)
                                udtActiveLicenses = m_udtActiveLicenseArray
                            End SyncLock

                            strResponse = udtPXML.BuildLicenseStatusResponse(udtLicenses, udtActiveLicenses)
                        End If
                    End If
                Case PMsgType.PMSG_UNKNOWN
                    strResponse = ""
            End Select

            ' If the response code is something, we need to send it back now
            If (strResponse <> "") Then
                dteDateTime = Now()
                Me.WriteDebuggingInformation(Format(dteDateTime, "Short Date") & " " & Format(dteDateTime, "Long Time") & " built response: " & strResponse & vbNewLine)

                strResponse = udtEncrypt.EncryptEnhancedHardCoded3DES(strResponse)

                Dim strData As Byte() = Encoding.ASCII.GetBytes(strResponse)
                udtTCPStream.Write(strData, 0, strData.Length)
            End If

        Catch e As Exception
            If (Not (udtTCPStream Is Nothing)) Then
                udtTCPStream.Close()
            End If
            oTCPClient.Close()
            g_ErrorLog.WriteDebugMessage("ProcessReceivedData exception " & e.ToString())
            Exit Sub
        End Try

        ' Close the client data stream
        If (Not (udtTCPStream Is Nothing)) Then
            udtTCPStream.Close()
        End If

        If (Not (oTCPClient Is Nothing)) Then
            oTCPClient.Close()
        End If
    End Sub

    Private Function GetStreamIPAddress(ByRef CurrStream As NetworkStream) As String
        Dim strResult As String = String.Empty

        Try
            Dim info As System.Reflection.PropertyInfo = CurrStream.GetType().GetProperty("Socket", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            If info IsNot Nothing Then
                strResult = info.GetValue(CurrStream, Nothing).RemoteEndPoint.ToString().Split(New Char() {":"c})(0)
            End If
        Catch obException As Exception

        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Sends all debug text from this class through g_ErrorLog.WriteDebugMessage.
    ''' </summary>
    Private Sub WriteDebuggingInformation(ByVal strDebugging As String)
        g_ErrorLog.WriteDebugMessage(strDebugging)
    End Sub

#End Region

End Class
