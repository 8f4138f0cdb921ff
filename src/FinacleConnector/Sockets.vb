' TCP client for the core-banking host: one request per connection, the reply read until the host
' closes it.
Imports System.Net.Sockets

Namespace Global.FinacleConnector

    Public Class Sockets

        ''' <summary>
        ''' Writes the request text (UTF-8), shuts down the sending side and returns everything the
        ''' host sends back. iTimeOut (milliseconds) bounds the connect and each receive; a refused
        ''' or timed-out connection throws to the caller.
        ''' </summary>
        Public Function SocketClient(ByVal iPortNumber As Integer, ByVal strIPAddress As String, ByVal strRequest As String, ByVal iTimeOut As Integer) As String
            Using client As New TcpClient()
                If Not client.ConnectAsync(strIPAddress, iPortNumber).Wait(iTimeOut) Then
                    Throw New TimeoutException("No connection to " & strIPAddress & ":" & iPortNumber & " within " & iTimeOut & " ms")
                End If
                client.ReceiveTimeout = iTimeOut
                Dim stream As NetworkStream = client.GetStream()
                Dim bytRequest As Byte() = Text.Encoding.UTF8.GetBytes(strRequest)
                stream.Write(bytRequest, 0, bytRequest.Length)
                client.Client.Shutdown(SocketShutdown.Send)
                Using rd As New IO.StreamReader(stream, Text.Encoding.UTF8)
                    Return rd.ReadToEnd()
                End Using
            End Using
        End Function

    End Class

End Namespace
