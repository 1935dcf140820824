''' <summary>
''' On start this reads settings, checks the server licence, then listens for clients. Any failure
''' makes OnStart throw.
''' </summary>
Public Class BelteTor
    Inherits System.ServiceProcess.ServiceBase

    Private m_udtServerClient As CPFLMServerClient = Nothing
    Private m_SIMWrapper As CSIMWrapper = Nothing

    Private m_lPort As Long = 1024
    Private m_strIPAddress As String = "127.0.0.1"
    Private m_bWriteDebugLog As Boolean = False

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        m_lPort = 1024
        ' This address is kept only when the registry key is missing. Otherwise ReadFromRegistry
        ' replaces it with the stored value or 127.0.0.1.
        m_strIPAddress = "0.0.0.0"
        m_bWriteDebugLog = False

    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process.
    <MTAThread()> _
    Shared Sub Main()
        ' The process runs as MTA, which is why CSIMWrapper creates the licensing object on its
        ' own STA thread.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        ' ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New BelteTor}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    ' Required by the Component Designer.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'BelteTor
        '
        Me.ServiceName = "Predator FLM Service"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. 
        ' This method should set things in motion so your service can do its work.
        Dim bStartPFLM As Boolean = True
        Dim iSIMSerial As Integer
        Dim iSIMError As Integer
        Dim lError As Long = 0
        Dim strError As String = ""

        ' Any Exit Try or exception leaves bStartPFLM True, which makes the start fail below.
        Try

            g_ErrorLog.WriteDebugMessage("The Predator FLM service is attempting to read registry information.")
            ReadFromRegistry()
            g_ErrorLog.WriteDebugMessage("The Predator FLM service successfully read registry information.")

            WriteToErrorLog("Attempting to start the Predator FLM Service.", EventLogEntryType.Information)

            g_ErrorLog.WriteDebugMessage("The Predator FLM service is attempting to create licensing components.")
            If m_SIMWrapper Is Nothing Then
                m_SIMWrapper = New CSIMWrapper
            End If
            g_ErrorLog.WriteDebugMessage("The Predator FLM service successfully created licensing components.")

            ' The licence is checked before the listener is created, so an unlicensed server never
            ' opens the port.
            If Not m_SIMWrapper.VerifyExistingUser(iSIMSerial, iSIMError) Then
                WriteToErrorLog("The Predator FLM Service is not licensed correctly.", EventLogEntryType.Error)
                Exit Try
            End If

            g_ErrorLog.WriteDebugMessage("The Predator FLM service is attempting to create tcp/ip listening components.")
            If m_udtServerClient Is Nothing Then
                m_udtServerClient = New CPFLMServerClient()
            End If
            g_ErrorLog.WriteDebugMessage("The Predator FLM service successfully created tcp/ip listening components.")

            ' Address and port must be set before StartListening uses them.
            m_udtServerClient.Port = m_lPort

            m_udtServerClient.IPAddress = m_strIPAddress

            g_ErrorLog.WriteDebugMessage("The Predator FLM service is attempting to start tcp/ip listening on address " & m_strIPAddress & ":" & m_lPort.ToString())
            If Not m_udtServerClient.StartListening(lError, strError) Then
                WriteToErrorLog(strError, EventLogEntryType.Error)
                Exit Try
            End If

            WriteToErrorLog("The PFLM Service started successfully on address " & m_strIPAddress & ":" & m_lPort.ToString(), EventLogEntryType.Information)
            bStartPFLM = False

        Catch ex As Exception
            WriteToErrorLog(ex.ToString(), EventLogEntryType.Error)
        End Try

        ' Throwing from OnStart makes the service controller report that the start failed, and the
        ' service stops.
        If (bStartPFLM) Then
            m_SIMWrapper = Nothing
            m_udtServerClient = Nothing
            Throw New TypeLoadException()
        End If
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.

        Try
            WriteToErrorLog("Attempting to stop the Predator FLM Service.", EventLogEntryType.Information)

            ' Listening is stopped before the reference is dropped.
            If Not m_udtServerClient Is Nothing Then
                m_udtServerClient.StopListening()
                m_udtServerClient = Nothing
            End If
            m_SIMWrapper = Nothing

            WriteToErrorLog("The Predator FLM Service stopped successfully.", EventLogEntryType.Information)

        Catch ex As Exception
            WriteToErrorLog(ex.ToString(), EventLogEntryType.Error)
        End Try
    End Sub

    Private Sub WriteToErrorLog(ByVal strError As String, ByVal elType As EventLogEntryType)
        g_ErrorLog.Write(strError, elType)
    End Sub

    Private Sub ReadFromRegistry()
        ' Declare local variables
        Dim rkFLM As Microsoft.Win32.RegistryKey = Nothing
        Dim strFLMRegKey As String
        Dim strFLMRegValue As String
        Dim arrFLMValueNames() As String

        ' Any exception here is logged and closes the key, and the values set before the failing
        ' step remain.
        Try
            ' Create the FLM registry key
            strFLMRegKey = "Software\Predator\FLMService"

            ' Open the Predator FLM Service key
            rkFLM = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strFLMRegKey, False)

            ' Proceed if the FLM registry key exists
            If Not rkFLM Is Nothing Then

                'Read the IP Address and port from the registry
                m_strIPAddress = rkFLM.GetValue("IPAddress", "127.0.0.1")
                m_lPort = rkFLM.GetValue("Port", 1024)
                ' This flag stays off unless the ExtendedErrorLog value exists.
                m_bWriteDebugLog = False

                ' Read the value names from the FLM registry key
                arrFLMValueNames = rkFLM.GetValueNames()

                ' Search through each value name
                For Each strFLMRegValue In arrFLMValueNames

                    ' See if we found the extended error logging value
                    If (strFLMRegValue.CompareTo("ExtendedErrorLog") = 0) Then
                        ' Only the presence of the value name counts, and its data is ignored.
                        ' CompareTo makes the match case sensitive.
                        WriteToErrorLog("ExtendedErrorLog FLM registry key set", EventLogEntryType.Information)
                        m_bWriteDebugLog = True
                        ' This only ever switches the shared log to True. It never clears a
                        ' setting already made.
                        g_ErrorLog.WriteDebugLog = m_bWriteDebugLog
                        Exit For
                    End If
                Next

                ' Close the registry key 
                rkFLM.Close()
            End If

        Catch ex As Exception
            WriteToErrorLog(ex.ToString(), EventLogEntryType.Error)
            If Not rkFLM Is Nothing Then rkFLM.Close()
        End Try

    End Sub
End Class
