' Stand-in for the native upgrade dialog, which cannot be had here: a plain Windows Forms dialog
' behind PUPGRADEDIALOGLib's IUpgradeDialog3, created by its ProgId.
Imports System.Drawing
Imports System.Windows.Forms
Imports PUPGRADEDIALOGLib

<System.Runtime.InteropServices.ProgId("PUpgradeDialog.UpgradeDialog")> _
Public Class UpgradeDialog
    Implements IUpgradeDialog3

    ' The seven fields the dialog shows, in order; each is a property of this class.
    Private ReadOnly m_strFields As String() = {"UserName", "CompanyName", "SerialNumber", "AccessCode", "ServerName", "PortNumber", "LicenseType"}
    Private m_strTitle As String = ""

    Public Property UserName As String = "" Implements IUpgradeDialog3.UserName, IUpgradeDialog2.UserName
    Public Property CompanyName As String = "" Implements IUpgradeDialog3.CompanyName, IUpgradeDialog2.CompanyName
    Public Property SerialNumber As String = "" Implements IUpgradeDialog3.SerialNumber, IUpgradeDialog2.SerialNumber
    Public Property AccessCode As String = "" Implements IUpgradeDialog3.AccessCode, IUpgradeDialog2.AccessCode
    Public Property ServerName As String = "" Implements IUpgradeDialog2.ServerName
    Public Property PortNumber As String = "" Implements IUpgradeDialog2.PortNumber
    ' Not in any interface: the Manager reaches it late-bound.
    Public Property LicenseType As String = ""

    Public WriteOnly Property Title As String Implements IUpgradeDialog3.Title, IUpgradeDialog2.Title
        Set(ByVal Value As String)
            m_strTitle = Value
        End Set
    End Property

    ' No caller sets a note, and the dialog shows none.
    Public WriteOnly Property Note As String Implements IUpgradeDialog3.Note, IUpgradeDialog2.Note
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Shows the fields filled from the properties; OK keeps what was typed and returns 1, Cancel
    ''' returns 2.
    ''' </summary>
    Public Function PDoModal() As Integer Implements IUpgradeDialog3.PDoModal, IUpgradeDialog2.PDoModal, IUpgradeDialog.PDoModal
        Dim frmDialog As New Form With {.Text = m_strTitle, .FormBorderStyle = FormBorderStyle.FixedDialog, .ClientSize = New Size(360, 260), _
                                        .MaximizeBox = False, .MinimizeBox = False, .StartPosition = FormStartPosition.CenterScreen}
        Dim txtFields(m_strFields.Length - 1) As TextBox
        For nIndex As Integer = 0 To m_strFields.Length - 1
            frmDialog.Controls.Add(New Label With {.Text = m_strFields(nIndex), .Location = New Point(12, 15 + nIndex * 30), .Size = New Size(100, 20)})
            txtFields(nIndex) = New TextBox With {.Name = "txt" & m_strFields(nIndex), .Text = CStr(CallByName(Me, m_strFields(nIndex), CallType.Get)), _
                                                  .Location = New Point(120, 12 + nIndex * 30), .Size = New Size(228, 20)}
            frmDialog.Controls.Add(txtFields(nIndex))
        Next
        Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(192, 225)}
        Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(273, 225)}
        frmDialog.Controls.AddRange({btnOK, btnCancel})
        frmDialog.AcceptButton = btnOK
        frmDialog.CancelButton = btnCancel

        If (frmDialog.ShowDialog() <> DialogResult.OK) Then
            Return 2
        End If
        For nIndex As Integer = 0 To m_strFields.Length - 1
            CallByName(Me, m_strFields(nIndex), CallType.Let, txtFields(nIndex).Text)
        Next
        Return 1
    End Function

    Public Sub DoSIMError(ByVal iSIMWrapperError As Integer, ByVal iSIMSerial As Integer) Implements IUpgradeDialog3.DoSIMError, IUpgradeDialog2.DoSIMError, IUpgradeDialog.DoSIMError
        MsgBox("The licence could not be verified: SIM error " & iSIMWrapperError & ", serial " & iSIMSerial & ".", MsgBoxStyle.Exclamation, m_strTitle)
    End Sub
End Class
