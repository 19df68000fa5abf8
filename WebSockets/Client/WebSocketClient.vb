Imports WebSockets.Common

Namespace Client

    ''' <summary>
    ''' Client end of a link: connects, sends the upgrade request and then carries frames.
    ''' </summary>
    Public Class WebSocketClient
        Inherits WebSocketBase

        ''' <param name="noDelay">switch off Nagle's delay on the TCP connection</param>
        Public Sub New(noDelay As Boolean, logger As WebSocketLogger)
            MyBase.New(noDelay, logger)
        End Sub

        ''' <summary>
        ''' Connects to uri (ws://host:port/channel) and blocks until the link ends or Dispose is called.
        ''' The handshake's request target carries networkName, isHost and allowedCrossNetworks as the
        ''' query values network, ishost and crossnetworks. With localIP or localPort the connection is
        ''' made from that local address; reuseAddress lets its port be bound again while an earlier
        ''' link on it is still closing. A failed connect ends like a closed link.
        ''' </summary>
        Public Sub OpenBlocking(uri As Uri, networkName As String, isHost As Boolean, reuseAddress As Boolean, localIP As String, localPort As String, Optional allowedCrossNetworks As String = "*")
            Try
                ConnectTcp(uri, reuseAddress, localIP, localPort)
                RequestUpgrade(uri, networkName, isHost, allowedCrossNetworks)
                RunConnection(isServer:=False)
            Catch ex As Exception
                LogEnd($"client to {uri}", ex)
            Finally
                EndConnection()
            End Try
        End Sub

    End Class

End Namespace
