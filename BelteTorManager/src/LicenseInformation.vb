''' <summary>
''' Form that displays license details. Each write-only property copies a string into its own text
''' box, and the caller sets them before showing the form. Pressing OK sets DialogResult to OK,
''' which closes the form when it is shown modally and tells the caller how it was dismissed.
''' </summary>
Public Class LicenseInformation
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Values only flow into the form. Nothing reads the text boxes back, so edits made in the form
    ''' are not returned through these properties.
    ''' </summary>
    Public WriteOnly Property UserName() As String
        Set(ByVal Value As String)
            txtUserName.Text = Value
        End Set
    End Property

    Public WriteOnly Property CompanyName1() As String
        Set(ByVal Value As String)
            txtCompanyName.Text = Value
        End Set
    End Property
    Public WriteOnly Property SerialNumber() As String
        Set(ByVal Value As String)
            txtSerialNumber.Text = Value
        End Set
    End Property
    Public WriteOnly Property AccessCode() As String
        Set(ByVal Value As String)
            txtAccessCode.Text = Value
        End Set
    End Property

    Public WriteOnly Property ServerName() As String
        Set(ByVal Value As String)
            txtServerName.Text = Value
        End Set
    End Property
    Public WriteOnly Property PortNumber() As String
        Set(ByVal Value As String)
            txtPortNumber.Text = Value
        End Set
    End Property
    Public WriteOnly Property LicenseType() As String
        Set(ByVal Value As String)
            txtLicenseType.Text = Value
        End Set
    End Property
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' This dialog is now only for information display
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
