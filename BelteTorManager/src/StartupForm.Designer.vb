Option Strict On

Partial Class StartupForm

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btnServiceStop As System.Windows.Forms.Button
    Friend WithEvents btnServiceProperties As System.Windows.Forms.Button
    Friend WithEvents btnServiceStart As System.Windows.Forms.Button
   Friend WithEvents btnStartupCheck As System.Windows.Forms.Button
   Friend WithEvents btnUpgrade As System.Windows.Forms.Button
   'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(StartupForm))
      Me.PictureBox1 = New System.Windows.Forms.PictureBox()
      Me.btnServiceStop = New System.Windows.Forms.Button()
      Me.btnStartupCheck = New System.Windows.Forms.Button()
      Me.btnServiceProperties = New System.Windows.Forms.Button()
      Me.btnServiceStart = New System.Windows.Forms.Button()
      Me.btnUpgrade = New System.Windows.Forms.Button()
      Me.SuspendLayout()
      '
      'PictureBox1
      '
      Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
      Me.PictureBox1.Location = New System.Drawing.Point(16, 16)
      Me.PictureBox1.Name = "PictureBox1"
      Me.PictureBox1.Size = New System.Drawing.Size(121, 278)
      Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
      Me.PictureBox1.TabIndex = 1
      Me.PictureBox1.TabStop = False
      '
      'btnServiceStop
      '
      Me.btnServiceStop.Location = New System.Drawing.Point(144, 256)
      Me.btnServiceStop.Name = "btnServiceStop"
      Me.btnServiceStop.Size = New System.Drawing.Size(200, 32)
      Me.btnServiceStop.TabIndex = 5
      Me.btnServiceStop.Text = "Stop Service"
      '
      'btnStartupCheck
      '
      Me.btnStartupCheck.Location = New System.Drawing.Point(144, 16)
      Me.btnStartupCheck.Name = "btnStartupCheck"
      Me.btnStartupCheck.Size = New System.Drawing.Size(200, 32)
      Me.btnStartupCheck.TabIndex = 1
      Me.btnStartupCheck.Text = "Service Serial/Access Startup Check"
      '
      'btnServiceProperties
      '
      Me.btnServiceProperties.Location = New System.Drawing.Point(144, 136)
      Me.btnServiceProperties.Name = "btnServiceProperties"
      Me.btnServiceProperties.Size = New System.Drawing.Size(200, 32)
      Me.btnServiceProperties.TabIndex = 3
      Me.btnServiceProperties.Text = "Service Network Properties"
      '
      'btnServiceStart
      '
      Me.btnServiceStart.Location = New System.Drawing.Point(144, 208)
      Me.btnServiceStart.Name = "btnServiceStart"
      Me.btnServiceStart.Size = New System.Drawing.Size(200, 32)
      Me.btnServiceStart.TabIndex = 4
      Me.btnServiceStart.Text = "Start Service"
      '
      'btnUpgrade
      '
      Me.btnUpgrade.Location = New System.Drawing.Point(144, 56)
      Me.btnUpgrade.Name = "btnUpgrade"
      Me.btnUpgrade.Size = New System.Drawing.Size(200, 32)
      Me.btnUpgrade.TabIndex = 2
      Me.btnUpgrade.Text = "Upgrade Service Serial/Access"
      '
      'StartupForm
      '
      Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
      Me.ClientSize = New System.Drawing.Size(360, 310)
      Me.Controls.Add(Me.btnUpgrade)
      Me.Controls.Add(Me.btnServiceStart)
      Me.Controls.Add(Me.btnServiceProperties)
      Me.Controls.Add(Me.btnStartupCheck)
      Me.Controls.Add(Me.btnServiceStop)
      Me.Controls.Add(Me.PictureBox1)
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "StartupForm"
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
      Me.Text = "Northwind FLM Service Properties"
      Me.ResumeLayout(False)

   End Sub

End Class
