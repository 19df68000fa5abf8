Imports WebSockets.Common

Namespace Client

    ''' <summary>
    ''' The host's end of a punched link: it opens the TCP connection towards the viewer like a client,
    ''' but then plays the server's part, answering the viewer's upgrade request, so the viewer's
    ''' WebSocketClient and this end meet on one connection.
    ''' </summary>
    Public Class WebSocketClientForServer
        Inherits WebSocketBase

        ''' <summary>
        ''' clientID starts as the service ID the viewer is told in the handshake, as on a server.
        ''' </summary>
        Public Sub New(noDelay As Boolean, logger As WebSocketLogger)
            MyBase.New(noDelay, logger)
            clientID = WebSocketServiceID
        End Sub

        ''' <summary>
        ''' Connects to the viewer at uri from localIP:localPort, accepts its upgrade request for uri's
        ''' path and blocks until the link ends or Dispose is called. NetworkName, IsHost and
        ''' AllowedCrossNetworks then hold what the viewer sent.
        ''' </summary>
        Public Sub OpenBlocking(uri As Uri, networkName As String, isHost As Boolean, reuseAddress As Boolean, localIP As String, localPort As String)
            Try
                _logger?.LogInfo($"punched link of network {networkName} (host: {isHost}) to {uri} from {localIP}:{localPort}")
                ConnectTcp(uri, reuseAddress, localIP, localPort)
                If AcceptUpgradeRequest(uri.AbsolutePath) Then RunConnection(isServer:=True)
            Catch ex As Exception
                LogEnd($"punched link to {uri}", ex)
            Finally
                EndConnection()
            End Try
        End Sub

    End Class

End Namespace
