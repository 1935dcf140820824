Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Shared set-up: a temporary registry and event log, licence files, servers on a free loopback
''' port, and reflection on the fields the jobs keep private.
''' </summary>
Module TestSupport
    Public ReadOnly m_strTempFolder As String = Path.Combine(Path.GetTempPath(), "pflmtests-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Points Mono's registry and event log at the temporary folder; called before either is used.
    ''' </summary>
    Public Sub UseTemporaryRegistryAndEventLog()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(m_strTempFolder, "registry"))
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(m_strTempFolder, "eventlog"))
    End Sub

    Public Function EventLogText() As String
        Dim strFolder As String = Path.Combine(m_strTempFolder, "eventlog")
        If Not Directory.Exists(strFolder) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(strFolder, "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
    End Function

    Public Function LicenseXml(ByVal lCustomerNumber As Long, ByVal ParamArray strLicenses() As String) As String
        Return "<PLicenseFile xmlns=""http://www.vendor.example/flm/PLicenseFileSchema.xsd""><CustomerNumber>" & lCustomerNumber &
               "</CustomerNumber><FLMSerialNumber>FLM-1</FLMSerialNumber><FLMAccessCode>FLM-AC</FLMAccessCode>" & String.Join("", strLicenses) & "</PLicenseFile>"
    End Function

    Public Function LicenseRecord(ByVal strSerial As String, ByVal strAccess As String, ByVal lSeats As Long) As String
        Return "<License><ProductName>Product " & strSerial & "</ProductName><SerialNumber>" & strSerial & "</SerialNumber><AccessCode>" & strAccess &
               "</AccessCode><NumSeats>" & lSeats & "</NumSeats></License>"
    End Function

    ''' <summary>
    ''' Writes the licence file where the service reads it, encrypted with the product's CEncrypt.
    ''' </summary>
    Public Sub WriteLicenseFile(ByVal strXml As String)
        File.WriteAllText(New BelteTor.CPXML().LicenseFilePath, New BelteTor.CEncrypt().EncryptEnhancedHardCoded3DES(strXml))
    End Sub

    Public Function FreePort() As Integer
        Dim udtListener As New TcpListener(IPAddress.Loopback, 0)
        udtListener.Start()
        Dim nPort As Integer = CType(udtListener.LocalEndpoint, IPEndPoint).Port
        udtListener.Stop()
        Return nPort
    End Function

    ''' <summary>
    ''' Starts a server behind the licence check on 127.0.0.1 and waits until it accepts.
    ''' </summary>
    Public Function StartServer(ByVal strLicenseXml As String, ByRef nPort As Integer) As BelteTor.CPFLMServerClient
        WriteLicenseFile(strLicenseXml)
        nPort = FreePort()
        Dim udtServer As New BelteTor.CPFLMServerClient With {.IPAddress = "127.0.0.1", .Port = nPort}
        Dim lError As Long
        Dim strError As String = ""
        Assert.True(udtServer.StartListening(lError, strError), strError)
        WaitUntil(Function() CInt(GetField(udtServer, "m_nState")) = 2)
        Return udtServer
    End Function

    Public Function NewClient(ByVal nPort As Integer, Optional ByVal nTimeout As Integer = 5) As PFLMNetClient.CPFLMNetClient
        Dim udtClient As New PFLMNetClient.CPFLMNetClient
        udtClient.Initialize("127.0.0.1", nPort, nTimeout)
        Return udtClient
    End Function

    Public Sub WaitUntil(ByVal fnCondition As Func(Of Boolean))
        Dim dteEnd As DateTime = Now.AddSeconds(10)
        Do Until fnCondition()
            Assert.True(Now < dteEnd, "timed out")
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Public Function GetField(ByVal oTarget As Object, ByVal strName As String) As Object
        Return oTarget.GetType().GetField(strName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oTarget)
    End Function

    Public Sub SetField(ByVal oTarget As Object, ByVal strName As String, ByVal oValue As Object)
        oTarget.GetType().GetField(strName, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(oTarget, oValue)
    End Sub

    ''' <summary>
    ''' Runs an action on the forms given, closing every other form it opens: a message box is
    ''' recorded by its text, any other form by its type name.
    ''' </summary>
    Public Function CloseOtherForms(ByVal fnAction As Action, ByVal ParamArray frmKept() As Form) As List(Of String)
        Dim strClosed As New List(Of String)
        Dim tmrCloser As New Timer With {.Interval = 100}
        AddHandler tmrCloser.Tick, Sub()
                                       For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).Except(frmKept).ToList()
                                           strClosed.Add(If(frmOpen.GetType().Name = "MessageBoxForm", CStr(GetField(frmOpen, "msgbox_text")), frmOpen.GetType().Name))
                                           frmOpen.Close()
                                       Next
                                   End Sub
        tmrCloser.Start()
        Try
            fnAction()
        Finally
            tmrCloser.Dispose()
        End Try
        Return strClosed
    End Function
End Module
