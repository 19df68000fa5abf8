Imports System.ComponentModel
Imports System.Net.WebSockets
Imports WebSockets.Events

Namespace Common

    ''' <summary>
    ''' One websocket link over a TCP stream, client or server end. Framing is the runtime's
    ''' (WebSocket.CreateFromStream); the handshake is modHandshake's. Every link ends exactly once:
    ''' then ConnectionClose and ConnectionClosed are raised, whether the other side closed, the stream
    ''' broke, the connect failed or Dispose was called.
    ''' </summary>
    Public MustInherit Class WebSocketBase
        Implements IDisposable
        Implements INotifyPropertyChanged

        Public Event TextFrame(sender As Object, e As TextFrameEventArgs)
        Public Event ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
        Public Event ConnectionClose(sender As Object, e As ConnectionCloseEventArgs)
        Public Event ConnectionClosed(sender As Object, e As EventArgs)
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public _tcpClient As TcpClient
        Public myCurrentStream As Stream

        ''' <summary>
        ''' Websocket protocol version the other side announced (message "changewebsocketversion").
        ''' </summary>
        Public _partnerWebsocketVersion As Double

        ''' <summary>
        ''' ID of the connection. A client takes the one the server sends in the handshake and keeps
        ''' its own when none comes.
        ''' </summary>
        Public Property WebSocketServiceID As String = Guid.NewGuid().ToString()
        Public Property mySimonClientTyp As enumSimonTyp = enumSimonTyp.Unknown
        Public Property ReceiveDKs As Boolean = True
        Public Property UserID As String = ""
        Public Property clientID As String = ""

        ''' <summary>
        ''' The network name, host flag and allowed cross networks of the handshake: those this end
        ''' sent for a client, those the other side sent for a server end.
        ''' </summary>
        Public Property NetworkName As String = ""
        Public Property IsHost As Boolean
        Public Property AllowedCrossNetworks As String = "*"

        Protected ReadOnly _logger As WebSocketLogger
        Protected ReadOnly _noDelay As Boolean
        Protected ReadOnly _cts As New CancellationTokenSource()

        Private _socket As WebSocket
        Private ReadOnly _sendLock As New Object()
        Private _disposed As Integer
        Private _ended As Integer
        Private _closeCode As WebSocketCloseCode = WebSocketCloseCode.GoingAway
        Private _closeReason As String = ""

        Protected Sub New(noDelay As Boolean, logger As WebSocketLogger)
            _noDelay = noDelay
            _logger = logger
        End Sub

        Private _open As Boolean

        Public Property _isOpen As Boolean
            Get
                Return _open
            End Get
            Private Set(value As Boolean)
                If _open = value Then Return
                _open = value
                Try
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(_isOpen)))
                Catch ex As Exception
                    _logger?.LogError(ex)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Sends one text frame. Frames travel as the text given; alreadyEncrypted marks text an upper
        ''' layer has encrypted itself and changes nothing here. Throws when the link is not open.
        ''' </summary>
        Public Sub Send(text As String, Optional alreadyEncrypted As Boolean = False)
            Dim socket As WebSocket = _socket
            If socket Is Nothing OrElse socket.State <> WebSocketState.Open Then Throw New InvalidOperationException("websocket is not open")
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(If(text, ""))
            SyncLock _sendLock
                socket.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, _cts.Token).GetAwaiter().GetResult()
            End SyncLock
        End Sub

        Public Sub SendText(text As String)
            Send(text)
        End Sub

        ''' <summary>
        ''' Opens the TCP connection to the uri's host and port, from localIP:localPort when either is
        ''' given (reuseAddress lets that port be bound again while an earlier link on it is closing).
        ''' </summary>
        Protected Sub ConnectTcp(uri As Uri, reuseAddress As Boolean, localIP As String, localPort As String)
            Dim addresses As IPAddress() = Dns.GetHostAddresses(uri.DnsSafeHost)
            Dim target As IPAddress = If(addresses.FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork), addresses.First())
            Dim client As New TcpClient(target.AddressFamily) With {.NoDelay = _noDelay}
            _tcpClient = client
            _cts.Token.ThrowIfCancellationRequested()
            If reuseAddress Then client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            If Not String.IsNullOrWhiteSpace(localIP) OrElse Not String.IsNullOrWhiteSpace(localPort) Then
                Dim localAddress As IPAddress = If(String.IsNullOrWhiteSpace(localIP), If(target.AddressFamily = AddressFamily.InterNetworkV6, IPAddress.IPv6Any, IPAddress.Any), IPAddress.Parse(localIP))
                client.Client.Bind(New IPEndPoint(localAddress, If(String.IsNullOrWhiteSpace(localPort), 0, CInt(localPort))))
            End If
            client.ConnectAsync(target, uri.Port, _cts.Token).AsTask().GetAwaiter().GetResult()
            myCurrentStream = client.GetStream()
        End Sub

        ''' <summary>
        ''' Server end of the handshake on myCurrentStream. Takes the other side's values into
        ''' NetworkName, IsHost and AllowedCrossNetworks; False when the request was refused.
        ''' </summary>
        Protected Function AcceptUpgradeRequest(expectedPath As String) As Boolean
            Dim query = AcceptUpgrade(myCurrentStream, expectedPath, WebSocketServiceID)
            If query Is Nothing Then Return False
            Dim value As String = Nothing
            If query.TryGetValue(QueryNetwork, value) Then NetworkName = value
            Dim hostFlag As Boolean
            If query.TryGetValue(QueryIsHost, value) AndAlso Boolean.TryParse(value, hostFlag) Then IsHost = hostFlag
            If query.TryGetValue(QueryCrossNetworks, value) Then AllowedCrossNetworks = value
            Return True
        End Function

        ''' <summary>
        ''' Client end of the handshake on myCurrentStream; takes over the service ID the server gave.
        ''' </summary>
        Protected Sub RequestUpgrade(uri As Uri, networkName As String, isHost As Boolean, allowedCrossNetworks As String)
            Me.NetworkName = networkName
            Me.IsHost = isHost
            Me.AllowedCrossNetworks = allowedCrossNetworks
            Dim serviceID As String = modHandshake.RequestUpgrade(myCurrentStream, uri, networkName, isHost, allowedCrossNetworks)
            If Not String.IsNullOrEmpty(serviceID) Then WebSocketServiceID = serviceID
        End Sub

        ''' <summary>
        ''' After the handshake: opens the link, raises ConnectionOpened and receives until the link
        ''' ends. Blocks the calling thread for the life of the link.
        ''' </summary>
        Protected Sub RunConnection(isServer As Boolean)
            _cts.Token.ThrowIfCancellationRequested()
            _socket = WebSocket.CreateFromStream(myCurrentStream, isServer, Nothing, WebSocket.DefaultKeepAliveInterval)
            _isOpen = True
            Try
                RaiseEvent ConnectionOpened(Me, New ConnectionOpenedEventArgs())
            Catch ex As Exception
                _logger?.LogError(ex)
            End Try

            Dim buffer(16383) As Byte
            Using message As New MemoryStream()
                Do
                    Dim result As WebSocketReceiveResult = _socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), _cts.Token).GetAwaiter().GetResult()
                    If result.MessageType = WebSocketMessageType.Close Then
                        _closeCode = CType(If(result.CloseStatus, WebSocketCloseStatus.Empty), WebSocketCloseCode)
                        _closeReason = If(result.CloseStatusDescription, "")
                        ' Answers the close so the other side sees a clean end.
                        If _socket.State = WebSocketState.CloseReceived Then
                            SyncLock _sendLock
                                _socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).Wait(1000)
                            End SyncLock
                        End If
                        Exit Do
                    End If
                    message.Write(buffer, 0, result.Count)
                    If result.EndOfMessage Then
                        If result.MessageType = WebSocketMessageType.Text Then
                            Dim text As String = Encoding.UTF8.GetString(message.GetBuffer(), 0, CInt(message.Length))
                            Try
                                RaiseEvent TextFrame(Me, New TextFrameEventArgs(text))
                            Catch ex As Exception
                                _logger?.LogError(ex)
                            End Try
                        End If
                        message.SetLength(0)
                    End If
                Loop
            End Using
        End Sub

        ''' <summary>
        ''' Logs why a link ended; a cancel from Dispose is no error.
        ''' </summary>
        Protected Sub LogEnd(where As String, ex As Exception)
            If _cts.IsCancellationRequested Then
                _logger?.LogInfo($"websocket {where} closed")
            Else
                _logger?.LogInfo($"websocket {where} ended: {ex.GetType().Name}: {ex.Message}")
            End If
        End Sub

        ''' <summary>
        ''' Ends the link once: closes socket and TCP connection, then raises ConnectionClose and
        ''' ConnectionClosed.
        ''' </summary>
        Protected Sub EndConnection()
            If Interlocked.Exchange(_ended, 1) = 1 Then Return
            _isOpen = False
            Try
                _socket?.Abort()
                _tcpClient?.Close()
            Catch ex As Exception
                _logger?.LogError(ex)
            End Try
            Try
                RaiseEvent ConnectionClose(Me, New ConnectionCloseEventArgs(_closeCode, _closeReason))
            Catch ex As Exception
                _logger?.LogError(ex)
            End Try
            Try
                RaiseEvent ConnectionClosed(Me, EventArgs.Empty)
            Catch ex As Exception
                _logger?.LogError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Sends a close frame when open, then stops connect, handshake and receive, so the blocking
        ''' call of this link returns. Safe to call from a handler of this link's own events.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Interlocked.Exchange(_disposed, 1) = 1 Then Return
            Dim socket As WebSocket = _socket
            If socket IsNot Nothing AndAlso socket.State = WebSocketState.Open AndAlso Monitor.TryEnter(_sendLock, 1000) Then
                Try
                    _closeCode = WebSocketCloseCode.Normal
                    socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).Wait(1000)
                Catch ex As Exception
                    ' the link is being torn down anyway
                Finally
                    Monitor.Exit(_sendLock)
                End Try
            End If
            _cts.Cancel()
            Try
                _tcpClient?.Close()
            Catch ex As Exception
                _logger?.LogError(ex)
            End Try
        End Sub

    End Class

End Namespace
