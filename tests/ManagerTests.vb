Imports System.Windows.Forms
Imports Microsoft.Win32
Imports BelteTorManager
Imports PUPGRADEDIALOGLib

''' <summary>
''' The Manager's jobs, through its forms and its CSIMWrapper.
''' </summary>
Public Class ManagerTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own temporary registry and
    ''' event log.
    ''' </summary>
    Public Sub New()
        UseTemporaryRegistryAndEventLog()
    End Sub

    ''' <summary>
    ''' Stands where CSIMWrapper keeps the upgrade dialog: each PDoModal records the user name it
    ''' was shown, types a new one and returns the next scripted result.
    ''' </summary>
    Public Class UpgradeDialogDouble
        Implements IUpgradeDialog3

        ''' <summary>
        ''' The first PDoModal returns 1 (OK) and the second 2 (Cancel). A third call would throw on
        ''' the empty queue, so a passing test also shows that the wrapper stops after the cancel.
        ''' </summary>
        Public m_nResults As New Queue(Of Integer)({1, 2})
        Public m_strShown As New List(Of String)
        ''' <summary>
        ''' Each DoSIMError call is kept as "error/serial", so the upgrade test can count how many
        ''' verify failures were reported.
        ''' </summary>
        Public m_strErrors As New List(Of String)
        Public m_strTitle As String

        Public Property UserName As String Implements IUpgradeDialog3.UserName, IUpgradeDialog2.UserName
        Public Property CompanyName As String Implements IUpgradeDialog3.CompanyName, IUpgradeDialog2.CompanyName
        Public Property SerialNumber As String Implements IUpgradeDialog3.SerialNumber, IUpgradeDialog2.SerialNumber
        Public Property AccessCode As String Implements IUpgradeDialog3.AccessCode, IUpgradeDialog2.AccessCode
        Public Property ServerName As String Implements IUpgradeDialog2.ServerName
        Public Property PortNumber As String Implements IUpgradeDialog2.PortNumber
        ''' <summary>
        ''' This property is outside the interfaces, as in UpgradeDialog, so the upgrade test can
        ''' check that the wrapper still copies it into the dialog.
        ''' </summary>
        Public Property LicenseType As String

        Public WriteOnly Property Title As String Implements IUpgradeDialog3.Title, IUpgradeDialog2.Title
            Set(ByVal Value As String)
                m_strTitle = Value
            End Set
        End Property

        Public WriteOnly Property Note As String Implements IUpgradeDialog3.Note, IUpgradeDialog2.Note
            Set(ByVal Value As String)
            End Set
        End Property

        Public Function PDoModal() As Integer Implements IUpgradeDialog3.PDoModal, IUpgradeDialog2.PDoModal, IUpgradeDialog.PDoModal
            ' Recording before overwriting shows what the wrapper filled in on each round. "typed
            ' N" then shows which entry, if any, it copied back.
            m_strShown.Add(UserName)
            UserName = "typed " & m_strShown.Count
            Return m_nResults.Dequeue()
        End Function

        Public Sub DoSIMError(ByVal iSIMWrapperError As Integer, ByVal iSIMSerial As Integer) Implements IUpgradeDialog3.DoSIMError, IUpgradeDialog2.DoSIMError, IUpgradeDialog.DoSIMError
            m_strErrors.Add(iSIMWrapperError & "/" & iSIMSerial)
        End Sub
    End Class

    <Fact>
    Public Sub StartupCheck_TheSimRefuses_SoNoLicenceFormOpens()
        Using frmStartup As New StartupForm
            frmStartup.Show()
            Dim strClosed = CloseOtherForms(Sub() frmStartup.btnStartupCheck.PerformClick(), frmStartup)
            Assert.Equal({"The service does not appear to be licensed correctly"}, strClosed)
            Assert.True(frmStartup.btnStartupCheck.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Upgrade_LoopsUntilCancelled_CopyingEachConfirmedEntryBack()
        Dim udtWrapper As New CSIMWrapper
        udtWrapper.UserName = "alice"
        udtWrapper.LicenseType = "floating"
        Dim udtDialog As New UpgradeDialogDouble
        ' The double is put into the wrapper's private field, so VerifyUpgrade runs against it and
        ' no real window opens.
        SetField(udtWrapper, "m_UpgradeDialog", udtDialog)

        ' Round 1 shows "alice", and the dialog returns OK with "typed 1". The SIM then fails with
        ' 2/0, which is reported once. Round 2 shows "typed 1" and is cancelled, so VerifyUpgrade
        ' returns False. The wrapper keeps "typed 1", because the cancelled "typed 2" is never
        ' copied back.
        Assert.False(udtWrapper.VerifyUpgrade())
        Assert.Equal({"alice", "typed 1"}, udtDialog.m_strShown)
        Assert.Equal("floating", udtDialog.LicenseType)
        Assert.Equal(CSIMWrapper.FLM_SERVICE_NAME, udtDialog.m_strTitle)
        Assert.Equal({"2/0"}, udtDialog.m_strErrors)
        Assert.Equal("typed 1", udtWrapper.UserName)
    End Sub

    <Fact>
    Public Sub NetworkProperties_LoadsAndSavesTheAddressAndPort()
        Using udtKey = Registry.LocalMachine.CreateSubKey(GetRegistryKey())
            udtKey.SetValue("IPAddress", "0.0.0.0")
            udtKey.SetValue("Port", 2000)
        End Using
        Using frmNetwork As New NetworkPropertiesForm
            frmNetwork.Show()
            Assert.Equal(CheckState.Checked, frmNetwork.chkAny.CheckState)
            Assert.Equal("", frmNetwork.txtIPAddress.Text)
            Assert.False(frmNetwork.txtIPAddress.Enabled)
            Assert.Equal(2000D, frmNetwork.nudPort.Value)

            frmNetwork.chkAny.Checked = False
            Assert.Equal("127.0.0.1", frmNetwork.txtIPAddress.Text)
            frmNetwork.txtIPAddress.Text = "127.0.0.2"
            frmNetwork.nudPort.Value = 3000
            Assert.Equal({"Service Network information updated successfully"}, CloseOtherForms(Sub() frmNetwork.btnOK.PerformClick(), frmNetwork))
        End Using
        Using udtKey = Registry.LocalMachine.OpenSubKey(GetRegistryKey())
            Assert.Equal("127.0.0.2", udtKey.GetValue("IPAddress"))
            Assert.Equal(3000, CLng(udtKey.GetValue("Port")))
        End Using

        Using frmNetwork As New NetworkPropertiesForm
            frmNetwork.Show()
            Assert.Equal(CheckState.Unchecked, frmNetwork.chkAny.CheckState)
            Assert.Equal("127.0.0.2", frmNetwork.txtIPAddress.Text)
            frmNetwork.chkAny.Checked = True
            CloseOtherForms(Sub() frmNetwork.btnOK.PerformClick(), frmNetwork)
        End Using
        Using udtKey = Registry.LocalMachine.OpenSubKey(GetRegistryKey())
            Assert.Equal("0.0.0.0", udtKey.GetValue("IPAddress"))
        End Using

        ' A file where the key belongs makes the save fail, which is reported and not called a success.
        Registry.LocalMachine.DeleteSubKeyTree(GetRegistryKey())
        Dim strBlocked As String = IO.Path.Combine(m_strTempFolder, "registry", "LocalMachine", "software", "predator", "flmservice")
        ' The Finally below deletes the blocking file, so later tests in the shared temporary
        ' registry can create the key again.
        IO.File.WriteAllText(strBlocked, "")
        Try
            Using frmNetwork As New NetworkPropertiesForm
                frmNetwork.Show()
                Assert.Equal({frmNetwork.Text & " was unable to save data to the registry. Verify you have write access to the registry."}, CloseOtherForms(Sub() frmNetwork.btnOK.PerformClick(), frmNetwork))
            End Using
        Finally
            IO.File.Delete(strBlocked)
        End Try
    End Sub

    <Fact>
    Public Sub MainWindow_ButtonsFollowTheServiceState()
        Using frmStartup As New StartupForm
            frmStartup.Show()
            ' The expected state is that of a service that is not running: Start is enabled, Stop
            ' is disabled, and Upgrade is available.
            Assert.True(frmStartup.btnServiceStart.Enabled)
            Assert.False(frmStartup.btnServiceStop.Enabled)
            Assert.True(frmStartup.btnUpgrade.Enabled)
        End Using
    End Sub
End Class
