Imports PFLMNetClient

''' <summary>
''' Gets, keeps alive and releases a floating licence through CPFLMNetClient, printing each call's
''' result, error code and error text.
''' Usage: PFLMNetClientExample server port serial-number access-code
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        If (args.Length <> 4) Then
            Console.WriteLine("Usage: PFLMNetClientExample server port serial-number access-code")
            Return
        End If

        Dim udtClient As New CPFLMNetClient
        Dim lErrorCode As Integer
        Dim strError As String = ""

        ' Waits up to 5 seconds for each answer.
        udtClient.Initialize(args(0), CInt(args(1)), 5)
        Report("Initialize", True, 0, "")
        Report("SendHelloMessage", udtClient.SendHelloMessage(lErrorCode, strError), lErrorCode, strError)
        Report("SendLicenseRequestMessage", udtClient.SendLicenseRequestMessage(args(2), args(3), Environment.MachineName, Environment.UserName, lErrorCode, strError), lErrorCode, strError)
        Report("SendHeartbeatMessage", udtClient.SendHeartbeatMessage(lErrorCode, strError), lErrorCode, strError)
        Report("SendLicenseReleaseMessage", udtClient.SendLicenseReleaseMessage(lErrorCode, strError), lErrorCode, strError)
    End Sub

    Private Sub Report(ByVal strCall As String, ByVal bResult As Boolean, ByVal lErrorCode As Integer, ByVal strError As String)
        Console.WriteLine(strCall & ": " & bResult & " (error " & lErrorCode & ") " & strError)
    End Sub

End Module
