Imports WebSockets.Common

Namespace Server

    ''' <summary>
    ''' One connection a WebServer accepted. Its clientID starts as the service ID the viewer is told
    ''' in the handshake and puts into every message as "clientID".
    ''' </summary>
    Public Class SimonWebSocketService
        Inherits WebSocketBase

        Friend Sub New(client As TcpClient, logger As WebSocketLogger)
            MyBase.New(True, logger)
            client.NoDelay = True
            _tcpClient = client
            myCurrentStream = client.GetStream()
            clientID = WebSocketServiceID
        End Sub

        ''' <summary>
        ''' Answers the upgrade request for channelPath and receives until the link ends.
        ''' </summary>
        Friend Sub Serve(channelPath As String)
            Try
                If AcceptUpgradeRequest(channelPath) Then RunConnection(isServer:=True)
            Catch ex As Exception
                LogEnd($"service {WebSocketServiceID}", ex)
            Finally
                EndConnection()
            End Try
        End Sub

    End Class

End Namespace
