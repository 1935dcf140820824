' Wraps a TCP client that connects to the given server and port when constructed, and adds a
' shutdown that stops both data directions before closing the socket.
Option Compare Text
Option Strict On

Imports System.Net.Sockets

'******************************************************************************
'   CSocketClient
'------------------------------------------------------------------------------
'
'******************************************************************************

Friend Class CSocketClient
    Inherits TcpClient

    Public Sub New(ByVal strServer As String, ByVal lPort As Long)
        ' The port arrives as Long but the base constructor takes an Integer, so CInt overflows on
        ' values beyond Integer range.
        MyBase.New(strServer, CInt(lPort))
    End Sub

    ' ---------------------------------------------------------------------------------------------
    '	Name:    Shutdown
    '	Purpose: Shutdowns the client socket along with data flow
    '
    '	Parameters: 
    ' ---------------------------------------------------------------------------------------------
    Public Sub Shutdown()
        Dim clientSocket As Socket = Me.Client
        ' With no underlying socket there is nothing to stop, so the call does nothing.
        If clientSocket Is Nothing Then
            Return
        End If

        ' Shutting down both directions first ends sending and receiving before Close releases the
        ' socket.
        clientSocket.Shutdown(SocketShutdown.Both)
        clientSocket.Close()
    End Sub

End Class
