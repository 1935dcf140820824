' A Windows Forms window that starts and stops a Windows service through ServiceControl, runs
' startup and upgrade checks through CSIMWrapper, and opens a network properties dialog. Every
' action disables all buttons, runs synchronously on the UI thread, then calls EnableAllButtons,
' which re-reads the service state. While the service runs, only Stop stays enabled.
Option Strict On
Imports System.ServiceProcess

Public Class StartupForm
   Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

   <STAThread()> _
   Public Shared Sub Main()
      ' Passes the form's default instance; the message loop runs until that form closes.
      Application.Run(StartupForm)
   End Sub

   Private Sub StartupForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      ' When stopped, only Start and Stop are set here; the other three buttons keep their
      ' designer state until EnableAllButtons first runs.
      If (ServiceControl.ServiceIsRunning) Then
         btnStartupCheck.Enabled = False
         btnUpgrade.Enabled = False
         btnServiceProperties.Enabled = False
         btnServiceStart.Enabled = False
         btnServiceStop.Enabled = True
      Else
         btnServiceStart.Enabled = True
         btnServiceStop.Enabled = False
      End If
   End Sub

   Private Sub btnServiceStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServiceStart.Click
      If ServiceControl.ServiceIsRunning() = True Then
         MsgBox("The service is already running")
         Return
      End If

      DisableAllButtons()

      ' Not binds looser than =, so this reads Not (EnableService() = False) and is True only when
      ' EnableService returns True; nothing is shown on failure.
      If Not ServiceControl.EnableService() = False Then
         MsgBox("Service Started Correctly")
      End If

      EnableAllButtons()
   End Sub

   Private Sub btnServiceStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServiceStop.Click
      If ServiceControl.ServiceIsRunning() = False Then
         MsgBox("The service is already stopped")
         Return
      End If

      DisableAllButtons()

      ' Same precedence as in the start handler: the message appears only when DisableService
      ' returns True.
      If Not ServiceControl.DisableService() = False Then
         MsgBox("Service Stopped Correctly")
      End If

      EnableAllButtons()
   End Sub

   Private Sub DisableAllButtons()
      btnStartupCheck.Enabled = False
      btnUpgrade.Enabled = False
      btnServiceProperties.Enabled = False
      btnServiceStart.Enabled = False
      btnServiceStop.Enabled = False
   End Sub

   Private Sub EnableAllButtons()
      ' The state is queried again instead of being assumed, so after a failed start or stop the
      ' buttons still match the service's actual state.
      If (ServiceControl.ServiceIsRunning) Then
         btnStartupCheck.Enabled = False
         btnUpgrade.Enabled = False
         btnServiceProperties.Enabled = False
         btnServiceStart.Enabled = False
         btnServiceStop.Enabled = True
      Else
         btnStartupCheck.Enabled = True
         btnUpgrade.Enabled = True
         btnServiceProperties.Enabled = True
         btnServiceStart.Enabled = True
         btnServiceStop.Enabled = False
      End If
   End Sub

   Private Sub btnServiceProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServiceProperties.Click
      DisableAllButtons()
      Dim frmNetworkProperties As New NetworkPropertiesForm()
      frmNetworkProperties.ShowDialog()

      EnableAllButtons()
   End Sub

   Private Sub btnUpgrade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpgrade.Click
      DisableAllButtons()
      Dim csimWrapper As New CSIMWrapper
      csimWrapper.VerifyUpgrade()
      ' Forces a collection and finalizer pass so the wrapper's cleanup runs before the buttons
      ' come back.
      csimWrapper = Nothing : GC.Collect() : GC.WaitForPendingFinalizers()
      EnableAllButtons()
   End Sub

   Private Sub btnStartupCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartupCheck.Click
      DisableAllButtons()
      Dim errorMessage As String
      Dim csimWrapper As New CSIMWrapper

      ' Only when VerifyStartup returns True are the wrapper's license fields read and shown in a
      ' modal dialog.
      If csimWrapper.VerifyStartup() Then
         Dim licInfo As New LicenseInformation()
         licInfo.UserName = csimWrapper.UserName
         licInfo.CompanyName1 = csimWrapper.CompanyName
         licInfo.SerialNumber = csimWrapper.SerialNumber
         licInfo.AccessCode = csimWrapper.AccessCode
         licInfo.LicenseType = csimWrapper.LicenseType
         licInfo.ServerName = csimWrapper.ServerName
         licInfo.PortNumber = csimWrapper.PortNumber
         licInfo.ShowDialog()
      Else
         ' The format string has no placeholders, so the text is returned unchanged.
         errorMessage = String.Format( _
            "The service does not appear to be licensed correctly")
         MsgBox(errorMessage)
      End If

      csimWrapper = Nothing : GC.Collect() : GC.WaitForPendingFinalizers()

      EnableAllButtons()
   End Sub
End Class
