Imports Microsoft.Win32

''' <summary>
''' Dialog that loads the service's listen address and port from the registry and saves them back,
''' stopping and restarting the service around the save.
''' </summary>
Public Class NetworkPropertiesForm
    Inherits System.Windows.Forms.Form

    Private m_strIPAddress As String
    Private m_lPort As Long
    Private m_bFIPS As Boolean

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        Dim bRunning As Boolean

        ' When Any is checked the text box is ignored and the any-address marker is saved.
        If (chkAny.CheckState = CheckState.Checked) Then
            m_strIPAddress = "0.0.0.0"
        Else
            m_strIPAddress = txtIPAddress.Text
        End If
        ' The control limits the port to 1 to 65535, so this conversion cannot overflow.
        m_lPort = Convert.ToInt64(nudPort.Value)

        ' only disable the service if it is currently running
        bRunning = ServiceIsRunning()

        ' bRunning also decides the restart below, so a service that was stopped beforehand stays
        ' stopped after the save.
        If (bRunning) Then
            If (MsgBox("The Predator FLM Service must be temporarily stopped to complete this operation.  All currently active Floating Network Licenses will be released.  Do you wish to proceed?", MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.No) Then
                ' user canceled so let's get out.
                Me.DialogResult = DialogResult.Cancel
                Exit Sub
            End If

            ' Disable the service before writing data just in case we cannot disable the service.  It wouldn't be good to write data that would not take effect
            If Not DisableService() Then
                MsgBox(Me.Text & " was unable to stop the Predator FLM Service. Use the Windows Service Control Manager to stop the service manually.", MsgBoxStyle.OkOnly, Me.Text)
                Me.DialogResult = DialogResult.Cancel
                Exit Sub
            End If
        End If

        ' The registry is written only once the service is stopped or was not running, so the new
        ' values take effect on the next start.
        If Not SaveToRegistry(m_strIPAddress, m_lPort) Then
            MsgBox(Me.Text & " was unable to save data to the registry. Verify you have write access to the registry.", MsgBoxStyle.OkOnly, Me.Text)
            Me.DialogResult = DialogResult.Cancel
        End If

        ' We either need to leave the service disabled or enable/start the service
        If (bRunning) Then
            If Not EnableService() Then
                MsgBox(Me.Text & " was unable to start the Predator FLM Service. Use the Windows Service Control Manager to start the service manually.", MsgBoxStyle.OkOnly, Me.Text)
                Me.DialogResult = DialogResult.Cancel
            End If
        End If

        ' A failed save or restart has been reported above and is not shown as a success.
        If (Me.DialogResult = DialogResult.Cancel) Then Exit Sub

        MsgBox("Service Network information updated successfully")
        Me.DialogResult = DialogResult.OK

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.DialogResult = DialogResult.Cancel

    End Sub

    Private Sub NetworkPropertiesForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' we'll get this ip address from the registry
        ReadFromRegistry(m_strIPAddress, m_lPort, m_bFIPS)

        If (m_strIPAddress = "0.0.0.0") Then
            txtIPAddress.Text = ""
            txtIPAddress.Enabled = False
            chkAny.CheckState = CheckState.Checked
        Else
            txtIPAddress.Text = m_strIPAddress
            txtIPAddress.Enabled = True
            chkAny.CheckState = CheckState.Unchecked
        End If

        ' The stored port must lie within the control's 1 to 65535 range; the Value setter throws
        ' otherwise.
        nudPort.Value = m_lPort

        ' display FIPS status
        chkFIPS.Checked = m_bFIPS

    End Sub

    ''' <summary>
    ''' Unchecking restores the value read from the registry, not any text typed before the box was
    ''' checked.
    ''' </summary>
    Private Sub chkAny_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAny.CheckedChanged

        If (chkAny.CheckState = System.Windows.Forms.CheckState.Checked) Then
            ' Clear out ip address
            txtIPAddress.Text = ""
            txtIPAddress.Enabled = False
        Else
            ' we should have what is in the registry or 0.0.0.0
            If (m_strIPAddress = "0.0.0.0") Then
                ' With no specific address stored, loopback is offered as a starting value rather
                ' than an empty box.
                txtIPAddress.Text = "127.0.0.1"
            Else
                txtIPAddress.Text = m_strIPAddress
            End If
            txtIPAddress.Enabled = True
        End If

    End Sub

End Class
