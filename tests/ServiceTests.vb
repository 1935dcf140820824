Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' The service's start: its settings come from the registry, then its own licence check refuses.
''' </summary>
Public Class ServiceTests

    <Fact>
    Public Sub OnStart_ReadsTheRegistry_ThenTheLicenceCheckRefuses()
        ' This class has no constructor, so the test sets up the temporary registry and event log
        ' itself.
        UseTemporaryRegistryAndEventLog()
        Using udtKey = Registry.LocalMachine.CreateSubKey("Software\Predator\FLMService")
            udtKey.SetValue("IPAddress", "127.0.0.1")
            udtKey.SetValue("Port", 4321)
            udtKey.SetValue("ExtendedErrorLog", 1)
        End Using
        Dim udtService As New BelteTor.BelteTor
        ' OnStart is not public, so it is found and invoked by reflection. Invoke wraps any
        ' exception in a TargetInvocationException.
        Dim miOnStart As MethodInfo = GetType(BelteTor.BelteTor).GetMethod("OnStart", BindingFlags.Instance Or BindingFlags.NonPublic)
        Try
            ' OnStart is expected to throw a TypeLoadException, but only after it has read the
            ' address, the port and the log switch from the registry and logged that the
            ' components were created.
            Dim udtError = Assert.Throws(Of TargetInvocationException)(Function() miOnStart.Invoke(udtService, {New String() {}}))
            Assert.IsType(Of TypeLoadException)(udtError.InnerException)
            Assert.Equal("127.0.0.1", GetField(udtService, "m_strIPAddress"))
            Assert.Equal(4321, CLng(GetField(udtService, "m_lPort")))
            Assert.True(BelteTor.g_ErrorLog.WriteDebugLog)
            Assert.Contains("The Predator FLM service successfully created licensing components.", EventLogText())
            Assert.Contains("The Predator FLM Service is not licensed correctly.", EventLogText())
        Finally
            ' The switch is shared state, so it is reset even when an assertion fails.
            BelteTor.g_ErrorLog.WriteDebugLog = False
        End Try
    End Sub
End Class
