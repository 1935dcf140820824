<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LicenseInformation
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtCompanyName As System.Windows.Forms.TextBox
    Friend WithEvents txtSerialNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtAccessCode As System.Windows.Forms.TextBox
    Friend WithEvents txtServerName As System.Windows.Forms.TextBox
    Friend WithEvents txtPortNumber As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtLicenseType As System.Windows.Forms.TextBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtUserName = New System.Windows.Forms.TextBox
        Me.txtCompanyName = New System.Windows.Forms.TextBox
        Me.txtSerialNumber = New System.Windows.Forms.TextBox
        Me.txtAccessCode = New System.Windows.Forms.TextBox
        Me.txtServerName = New System.Windows.Forms.TextBox
        Me.txtPortNumber = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtLicenseType = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(208, 16)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.ReadOnly = True
        Me.txtUserName.Size = New System.Drawing.Size(280, 20)
        Me.txtUserName.TabIndex = 1
        Me.txtUserName.Text = ""
        '
        'txtCompanyName
        '
        Me.txtCompanyName.Location = New System.Drawing.Point(208, 40)
        Me.txtCompanyName.Name = "txtCompanyName"
        Me.txtCompanyName.ReadOnly = True
        Me.txtCompanyName.Size = New System.Drawing.Size(280, 20)
        Me.txtCompanyName.TabIndex = 2
        Me.txtCompanyName.Text = ""
        '
        'txtSerialNumber
        '
        Me.txtSerialNumber.Location = New System.Drawing.Point(208, 64)
        Me.txtSerialNumber.Name = "txtSerialNumber"
        Me.txtSerialNumber.ReadOnly = True
        Me.txtSerialNumber.Size = New System.Drawing.Size(280, 20)
        Me.txtSerialNumber.TabIndex = 3
        Me.txtSerialNumber.Text = ""
        '
        'txtAccessCode
        '
        Me.txtAccessCode.Location = New System.Drawing.Point(208, 88)
        Me.txtAccessCode.Name = "txtAccessCode"
        Me.txtAccessCode.ReadOnly = True
        Me.txtAccessCode.Size = New System.Drawing.Size(280, 20)
        Me.txtAccessCode.TabIndex = 4
        Me.txtAccessCode.Text = ""
        '
        'txtServerName
        '
        Me.txtServerName.Location = New System.Drawing.Point(208, 136)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.ReadOnly = True
        Me.txtServerName.Size = New System.Drawing.Size(280, 20)
        Me.txtServerName.TabIndex = 6
        Me.txtServerName.Text = ""
        '
        'txtPortNumber
        '
        Me.txtPortNumber.Location = New System.Drawing.Point(208, 160)
        Me.txtPortNumber.Name = "txtPortNumber"
        Me.txtPortNumber.ReadOnly = True
        Me.txtPortNumber.Size = New System.Drawing.Size(280, 20)
        Me.txtPortNumber.TabIndex = 7
        Me.txtPortNumber.Text = ""
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(408, 192)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 24)
        Me.btnOK.TabIndex = 8
        Me.btnOK.Text = "OK"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(176, 48)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "This product appears to be licensed correctly with this information:"
        '
        'txtLicenseType
        '
        Me.txtLicenseType.Location = New System.Drawing.Point(208, 112)
        Me.txtLicenseType.Name = "txtLicenseType"
        Me.txtLicenseType.ReadOnly = True
        Me.txtLicenseType.Size = New System.Drawing.Size(280, 20)
        Me.txtLicenseType.TabIndex = 5
        Me.txtLicenseType.Text = ""
        '
        'LicenseInformation
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(512, 230)
        Me.Controls.Add(Me.txtLicenseType)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtPortNumber)
        Me.Controls.Add(Me.txtServerName)
        Me.Controls.Add(Me.txtAccessCode)
        Me.Controls.Add(Me.txtSerialNumber)
        Me.Controls.Add(Me.txtCompanyName)
        Me.Controls.Add(Me.txtUserName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LicenseInformation"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "License Information"
        Me.ResumeLayout(False)

    End Sub

End Class
