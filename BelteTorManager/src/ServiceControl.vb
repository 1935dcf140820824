Imports System.Security
Imports System.Security.Permissions
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Threading

''' <summary>
''' Service control and registry access shared by the dialog; the service name and keys are fixed.
''' </summary>
Module ServiceControl

    ''' <summary>
    ''' Number of one-second polls before the user is asked whether to keep waiting; the check is
    ''' "greater than", so about 11 seconds pass.
    ''' </summary>
    Private Const MAX_RETRIES As Integer = 10

    ' Disable/Stops the service
    Public Function DisableService() As Boolean

        Try

            Dim ServiceCntlr As New ServiceController(GetServiceName(), Environment.MachineName)

            ' Demand throws a SecurityException if callers lack Control rights on this service on
            ' this machine; the catch below turns that into False.
            Dim perm As New PermissionSet(PermissionState.None)
            perm.AddPermission(New ServiceControllerPermission(ServiceControllerPermissionAccess.Control, Environment.MachineName, GetServiceName()))

            'demand permissions to manipulate the service and make control service calls
            perm.Demand()
            'assert permissions to control service
            perm.Assert()

            ServiceCntlr.Refresh()
            ' Only a Running service is stopped; any other state, pending states included, returns
            ' True without waiting.
            If (ServiceCntlr.Status.Equals(ServiceControllerStatus.Running)) Then
                ServiceCntlr.Stop()

                Dim nCount As Integer = 0

                ' Status is cached by the controller, so Refresh is needed on every pass or the
                ' loop never sees the change.
                Do While (Not ServiceCntlr.Status.Equals(ServiceControllerStatus.Stopped))
                    Thread.Sleep(1000)
                    ServiceCntlr.Refresh()
                    nCount += 1
                    ' OK resets the counter for another round of waiting; Cancel returns False
                    ' with the service in whatever state it reached.
                    If (nCount > MAX_RETRIES) Then
                        If (MsgBox("The service appears unable to start, do you want to continue to wait?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok) Then
                            nCount = 0
                        Else
                            Return False
                        End If
                    End If
                Loop
            End If

            Return True

        Catch ex As Exception
            ' Any failure, including a missing service, shows the full exception text and reports
            ' False.
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ' Enable/Start the service
    Public Function EnableService() As Boolean

        Try

            Dim ServiceCntlr As New ServiceController(GetServiceName(), Environment.MachineName)

            Dim perm As New PermissionSet(PermissionState.None)
            perm.AddPermission(New ServiceControllerPermission(ServiceControllerPermissionAccess.Control, Environment.MachineName, GetServiceName()))
            'demand permissions to manipulate the service and make control service calls
            perm.Demand()
            'assert permissions to control service
            perm.Assert()

            ServiceCntlr.Refresh()
            ' Only a fully Stopped service is started; other states return True at once.
            If (ServiceCntlr.Status.Equals(ServiceControllerStatus.Stopped)) Then
                ServiceCntlr.Start()

                Dim nCount As Integer = 0

                Do While (Not ServiceCntlr.Status.Equals(ServiceControllerStatus.Running))
                    Thread.Sleep(1000)
                    ServiceCntlr.Refresh()
                    ' Falling back to Stopped while polling means the service exited by itself, so
                    ' it is reported at once instead of waiting out the retries.
                    If (ServiceCntlr.Status.Equals(ServiceControllerStatus.Stopped)) Then
                        MsgBox("The service started then stopped. Please check the event log")
                        Return False
                    End If
                    nCount += 1
                    If (nCount > MAX_RETRIES) Then
                        If (MsgBox("The service appears unable to start, do you want to continue to wait?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok) Then
                            nCount = 0
                        Else
                            Return False
                        End If
                    End If
                Loop

            End If

            Return True

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ' Just a function to pass the name of the service to other form callers.
    Public Function GetServiceName() As String

        Return "Predator FLM Service"

    End Function

    ' Just a function to pass the name of the registry key to other callers.
    Public Function GetRegistryKey() As String

        Return "Software\Predator\FLMService"

    End Function

    ' Just a function to pass the name of the FIPS registry key to other callers.
    Public Function GetFIPSRegistryKey() As String

        Return "SYSTEM\CurrentControlSet\Control\Lsa\FipsAlgorithmPolicy"

    End Function

    ' Read the data from the registry and pass back to the form
    Public Sub ReadFromRegistry(ByRef strIPAddress As String, ByRef lPort As Long, ByRef bFIPS As Boolean)

        Dim strKey As String = GetRegistryKey()
        Dim BelteTorKey As RegistryKey

        BelteTorKey = Registry.LocalMachine.OpenSubKey(strKey, False)

        Try
            If (Not BelteTorKey Is Nothing) Then
                strIPAddress = CType(BelteTorKey.GetValue("IPAddress", "0.0.0.0"), String)

                ' A value that cannot convert to Long throws, and the catch resets both address
                ' and port to their defaults.
                lPort = CType(BelteTorKey.GetValue("Port", 1024), Long)
                BelteTorKey.Close()
            Else
                strIPAddress = "0.0.0.0"
                lPort = 1024
            End If
        Catch ex As Exception
            ' If we cannot read from the registry just set the default values
            If (Not BelteTorKey Is Nothing) Then BelteTorKey.Close()
            strIPAddress = "0.0.0.0"
            lPort = 1024
        End Try

        ' The PFLM service doesn't have any place to store the FIPS information, it is stored in the registry elsewhere
        ' we'll just read it from there to display in the Service Manager
        bFIPS = False
        ' The FIPS policy key is only read for display and is never written here.
        Try
            strKey = GetFIPSRegistryKey()

            BelteTorKey = Registry.LocalMachine.OpenSubKey(strKey, False)

            If (Not BelteTorKey Is Nothing) Then
                ' Any nonzero Enabled value counts as on; a missing key or value leaves False.
                If (BelteTorKey.GetValue("Enabled", 0) <> 0) Then
                    bFIPS = True
                End If
                BelteTorKey.Close()
            End If
        Catch ex As Exception
            ' Default value for bFIPS is False, nothing to catch
        End Try

    End Sub

    ' Save data back to the registry.
    Public Function SaveToRegistry(ByVal strIPAddress As String, ByVal lPort As Long) As Boolean

        Dim strKey As String = GetRegistryKey()
        Dim BelteTorKey As RegistryKey

        BelteTorKey = Registry.LocalMachine.OpenSubKey(strKey, True)

        Try
            If (BelteTorKey Is Nothing) Then
                ' Creating the key under HKLM needs write access; a failure throws and is reported
                ' as False.
                Registry.LocalMachine.CreateSubKey(strKey).Close()
                BelteTorKey = Registry.LocalMachine.OpenSubKey(strKey, True)
            End If

            If (Not BelteTorKey Is Nothing) Then
                BelteTorKey.SetValue("IPAddress", strIPAddress)
                BelteTorKey.SetValue("Port", lPort)
                BelteTorKey.Close()
                Return True
            End If
            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

    ' Check to see if the service is running
    Public Function ServiceIsRunning() As Boolean

        Try
            Dim ServiceCntlr As New ServiceController(GetServiceName(), Environment.MachineName)

            Dim perm As New PermissionSet(PermissionState.None)
            perm.AddPermission(New ServiceControllerPermission(ServiceControllerPermissionAccess.Browse, Environment.MachineName, GetServiceName()))
            'demand permissions to manipulate the service
            perm.Demand()
            perm.Assert()
            ServiceCntlr.Refresh()

            ' Pending states count as not running, so the caller neither prompts nor stops and
            ' restarts.
            If (ServiceCntlr.Status.Equals(ServiceControllerStatus.Running)) Then
                Return True
            End If

        Catch ex As Exception
            ' Nothing to do here the function returns False by default
        End Try

        Return False

    End Function

End Module
