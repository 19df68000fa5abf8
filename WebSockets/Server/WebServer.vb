Imports Newtonsoft.Json.Linq
Imports WebSockets.Common
Imports WebSockets.Common.Events
Imports WebSockets.Events

Namespace Server

    ''' <summary>
    ''' Websocket server for one channel (ws://address:port/channel). Each text message of a connection
    ''' that parses as a JSON object is raised as rText with Data = {text, JObject, SimonWebSocketService}.
    ''' </summary>
    Public Class WebServer
        Implements IDisposable

        Public Event rText(sender As Object, e As TextEventArgs)

        Private ReadOnly _listener As TcpListener
        Private ReadOnly _channelPath As String
        Private ReadOnly _logger As WebSocketLogger
        Private ReadOnly _connections As New List(Of SimonWebSocketService)
        Private _stopped As Boolean

        ''' <param name="address">IP address or host name to listen on; "", "*" or "0.0.0.0" for all</param>
        ''' <param name="channel">path of the channel, e.g. "simon"</param>
        Public Sub New(address As String, port As Integer, Optional channel As String = "simon", Optional logger As WebSocketLogger = Nothing)
            Dim listenAddress As IPAddress = Nothing
            If String.IsNullOrWhiteSpace(address) OrElse address = "*" Then
                listenAddress = IPAddress.Any
            ElseIf Not IPAddress.TryParse(address, listenAddress) Then
                listenAddress = Dns.GetHostAddresses(address).First()
            End If
            _listener = New TcpListener(listenAddress, port)
            _channelPath = "/" & channel.Trim("/"c)
            _logger = logger
        End Sub

        ''' <summary>
        ''' The connections whose handshake is done and that are still open, as a snapshot.
        ''' </summary>
        Public ReadOnly Property _openConnections As IEnumerable(Of SimonWebSocketService)
            Get
                SyncLock _connections
                    Return _connections.ToArray()
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Starts listening; connections are accepted on a background thread until Stop.
        ''' </summary>
        Public Sub Start()
            _listener.Start()
            Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "WebServer accept " & _listener.LocalEndpoint.ToString()}
            acceptThread.Start()
            _logger?.LogInfo($"websocket server listening on ws://{_listener.LocalEndpoint}{_channelPath}")
        End Sub

        Private Sub AcceptLoop()
            Do
                Dim client As TcpClient
                Try
                    client = _listener.AcceptTcpClient()
                Catch ex As Exception
                    If Not _stopped Then _logger?.LogError(ex)
                    Return
                End Try
                Dim service As New SimonWebSocketService(client, _logger)
                AddHandler service.ConnectionOpened, AddressOf Service_ConnectionOpened
                AddHandler service.ConnectionClosed, AddressOf Service_ConnectionClosed
                AddHandler service.TextFrame, AddressOf Service_TextFrame
                Dim serviceThread As New Thread(Sub() service.Serve(_channelPath)) With {.IsBackground = True}
                serviceThread.Start()
            Loop
        End Sub

        Private Sub Service_ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
            SyncLock _connections
                _connections.Add(DirectCast(sender, SimonWebSocketService))
            End SyncLock
            ' A connection opened while Stop ran is closed at once.
            If _stopped Then DirectCast(sender, SimonWebSocketService).Dispose()
        End Sub

        Private Sub Service_ConnectionClosed(sender As Object, e As EventArgs)
            SyncLock _connections
                _connections.Remove(DirectCast(sender, SimonWebSocketService))
            End SyncLock
        End Sub

        Private Sub Service_TextFrame(sender As Object, e As TextFrameEventArgs)
            Dim message As JObject
            Try
                message = JObject.Parse(e.Text)
            Catch ex As Exception
                _logger?.LogError(ex)
                Return
            End Try
            RaiseEvent rText(Me, New TextEventArgs(New List(Of Object) From {e.Text, message, sender}))
        End Sub

        ''' <summary>
        ''' Stops listening and closes every open connection.
        ''' </summary>
        Public Sub [Stop]()
            _stopped = True
            _listener.Stop()
            For Each service In _openConnections
                service.Dispose()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub

    End Class

End Namespace
