' Stand-in for PFLMSIMLIBRARYLib, the SIM licensing library, which cannot be had here. It keeps
' the licence fields in the object and finds no SIM: every verify reports SIMWRAPPER_ERR_NOSIM, so
' the licence check stays in force.

Public Interface IFLMSIM3
    Property UserName As String
    Property CompanyName As String
    Property SerialNumber As String
    Property AccessCode As String
    Property LicenseType As String
    Property ServerName As String
    Property PortNumber As String
    ReadOnly Property Product As Integer
    ReadOnly Property Family As Integer
    Sub NumberDaysLeft(ByRef iDays As Integer, ByRef iMonths As Integer)
    Function get_OptionBit(ByVal iBit As Integer) As Integer
    Sub VerifyVersionedExistingUser(ByRef iSerial As Integer, ByRef iError As Integer, ByVal iMajor As Integer, ByVal iMinor As Integer)
    Sub VerifyVersionedCurrentUser(ByRef iSerial As Integer, ByRef iError As Integer, ByVal iMajor As Integer, ByVal iMinor As Integer)
End Interface

Public Class FLMSIMClass
    Implements IFLMSIM3

    ' The error every verify reports: no SIM is present.
    Private Const SIMWRAPPER_ERR_NOSIM As Integer = 2

    Public Property UserName As String = "" Implements IFLMSIM3.UserName
    Public Property CompanyName As String = "" Implements IFLMSIM3.CompanyName
    Public Property SerialNumber As String = "" Implements IFLMSIM3.SerialNumber
    Public Property AccessCode As String = "" Implements IFLMSIM3.AccessCode
    Public Property LicenseType As String = "" Implements IFLMSIM3.LicenseType
    Public Property ServerName As String = "" Implements IFLMSIM3.ServerName
    Public Property PortNumber As String = "" Implements IFLMSIM3.PortNumber

    ' With no SIM there is no product and no family.
    Public ReadOnly Property Product As Integer Implements IFLMSIM3.Product
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Family As Integer Implements IFLMSIM3.Family
        Get
            Return 0
        End Get
    End Property

    Public Sub NumberDaysLeft(ByRef iDays As Integer, ByRef iMonths As Integer) Implements IFLMSIM3.NumberDaysLeft
        iDays = 0
        iMonths = 0
    End Sub

    Public Function get_OptionBit(ByVal iBit As Integer) As Integer Implements IFLMSIM3.get_OptionBit
        Return 0
    End Function

    Public Sub VerifyVersionedExistingUser(ByRef iSerial As Integer, ByRef iError As Integer, ByVal iMajor As Integer, ByVal iMinor As Integer) Implements IFLMSIM3.VerifyVersionedExistingUser
        iSerial = 0
        iError = SIMWRAPPER_ERR_NOSIM
    End Sub

    Public Sub VerifyVersionedCurrentUser(ByRef iSerial As Integer, ByRef iError As Integer, ByVal iMajor As Integer, ByVal iMinor As Integer) Implements IFLMSIM3.VerifyVersionedCurrentUser
        iSerial = 0
        iError = SIMWRAPPER_ERR_NOSIM
    End Sub
End Class

' The name under which the service creates the library.
Public Class FLMSIM
    Inherits FLMSIMClass
End Class
