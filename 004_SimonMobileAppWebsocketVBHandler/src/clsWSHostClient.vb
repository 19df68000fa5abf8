' Connects to a host first over a router websocket, then swaps TCP punch-through details and, once
' the helper reports step 4, drops the router link and opens a direct websocket to the endpoint
' those details name. Init starts a foreground thread that waits one second and then chooses the
' router or the direct path from isRemoteConnection. Text frames from both clients go through
' TextFrameCalc, which raises the received events, records ping answers and handles "tcppunch"
' messages. When the router link closes, Init runs again unless either kill flag is set; when the
' direct link closes, only the direct client is restarted.
Imports WebSockets.Common.Punchthrough
Imports WebSockets.Client
Imports WebSockets.Common
Imports WebSockets
Imports System.Threading
Imports Newtonsoft.Json

Public Class clsWSHostClient
    Inherits clsWSBase

    ''' <summary>
    ''' Raised when the 10 s initial connect timer for a remote connection fires before it has been
    ''' disposed.
    ''' </summary>
    Public Event ConnectTimeoutReached(sender As Object)

    Public MyWSRouterClient As WebSocketClient = Nothing
    Public MyWSLocalClient As WebSocketClientForServer = Nothing
    Public InitThread As Threading.Thread = Nothing
    ''' <summary>
    ''' Punch-through state; each incoming "tcppunch" message replaces it, so the direct client
    ''' reads the newest endpoints.
    ''' </summary>
    Private myPunchtrough As clsPunchThroughHelper = Nothing
    ''' <summary>
    ''' Created in InitDirectClient only while this field is Nothing and only for remote
    ''' connections; disposed when the local client opens or on its first tick.
    ''' </summary>
    Private InitialConnectTimer As Timer = Nothing
    Private InitialConnectTimerInterval As Integer = 10000
    ''' <summary>
    ''' Set just before the router client is disposed at punch step 4, so that its ConnectionClosed
    ''' handler does not call Init again.
    ''' </summary>
    Private _routerClientWasManuallyKilled As Boolean = False
    Private firstPing As Boolean = True

    ''' <summary>
    ''' Handler exceptions are logged here rather than escaping onto the timer thread that raises
    ''' this.
    ''' </summary>
    Private Sub OnConnectTimeoutReached()
        Try
            RaiseEvent ConnectTimeoutReached(Me)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The ping strings set here drive both what WebSocketPingTimer_Elapsed sends and what
    ''' TextFrameCalc accepts as a ping answer.
    ''' </summary>
    Public Sub New(NewInitInfo As clsWSInitInfo, PunchInfo As clsPunchThroughHelper)
        MyBase.New(NewInitInfo)
        WSConnectionType = Simon_MobileAppWebsocketVBHandler.WSConnectionType.hostclientRouter
        pingMessage = "hostviewerpingreq"
        pingAnswer = "hostviewerpingansw"
        myPunchtrough = PunchInfo
    End Sub

    Public Property routerClientWasManuallyKilled As Boolean
        Get
            Return _routerClientWasManuallyKilled
        End Get
        Set(value As Boolean)
            _routerClientWasManuallyKilled = value
            OnPropertyChanged("routerClientWasManuallyKilled")
        End Set
    End Property

    ''' <summary>
    ''' Runs on a thread-pool thread after 10000 ms. It disposes the timer and the pending local
    ''' client, so the connect attempt is abandoned before listeners are told.
    ''' </summary>
    Private Sub InitialConnectTimer_Elapsed(state As Object)
        Try
            InitialConnectTimer.Dispose()
            MyWSLocalClient.Dispose()
            OnConnectTimeoutReached()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    Private Sub InitRouterClient(Optional forceRouterConnection As Boolean = False)
        Try
            ' Any earlier router client is disposed before it is replaced; a failing Dispose is
            ' only logged, so a new client is still built.
            If MyWSRouterClient IsNot Nothing Then
                Try
                    MyWSRouterClient.Dispose()
                Catch ex As Exception
                    LogError(ex)
                End Try
            End If
            MyWSRouterClient = New WebSocketClient(True, InitInfo.logginObj)
            activeClient = MyWSRouterClient
            AddHandler MyWSRouterClient.TextFrame, AddressOf MyWSRouterClient_TextFrameReceived
            AddHandler MyWSRouterClient.ConnectionClosed, AddressOf MyWSRouterClient_ConnectionClosed
            AddHandler MyWSRouterClient.ConnectionOpened, AddressOf MyWSRouterClient_ConnectionOpened

            Dim newURL As Uri = New Uri(InitInfo.GetWSURL)

            ' Blocks the calling init thread until the open attempt returns.
            MyWSRouterClient.OpenBlocking(newURL, InitInfo.networkname, InitInfo.isHost, False, "", "", "*")

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On router open, the service ID and both TCP endpoints of the router socket are stored as
    ''' step 3 and sent to the peer over the router.
    ''' </summary>
    Private Sub MyWSRouterClient_ConnectionOpened(sender As Object, e As Events.ConnectionOpenedEventArgs)
        Try
            myPunchtrough.SetStep3(MyWSRouterClient.WebSocketServiceID, MyWSRouterClient._tcpClient.Client.LocalEndPoint, MyWSRouterClient._tcpClient.Client.RemoteEndPoint)
            sendTCPPunchInfo(myPunchtrough)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The timer has AutoReset off, so each tick must restart it. The first tick comes 1000 ms
    ''' after the local open, and later ticks use PingTimerInterval. Once WasManuallyKilled is set,
    ''' the timer is not restarted and pinging stops.
    ''' </summary>
    Private Sub WebSocketPingTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)
        Try
            If skipPingTimer = True Then
                'on mobile client there is no need to send ping to host, so it just resets the timer
                WebSocketPingTimer.Start()
                Exit Sub
            End If

            If WebSocketPingTimer IsNot Nothing Then
                WebSocketPingTimer.Stop()
                WebSocketPingTimer.Interval = PingTimerInterval
            End If
            If Not WasManuallyKilled Then
                Call SendWebSocket(pingMessage, "", "", "value", Nothing)

                WebSocketPingTimer.Start()

            End If

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Sub MyWSRouterClient_ConnectionClosed(sender As Object, e As EventArgs)
        Try
            ' Both flags must be False. At step 4 the router is disposed on purpose, and
            ' routerClientWasManuallyKilled keeps that close from starting a reconnect.
            If WasManuallyKilled = False And routerClientWasManuallyKilled = False Then
                Init()
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub MyWSRouterClient_TextFrameReceived(sender As Object, e As Events.TextFrameEventArgs)
        Try
            TextFrameCalc(sender, e)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub TextFrameCalc(sender As Object, e As Events.TextFrameEventArgs)
        Try
            ' The raw text event fires before parsing, so listeners still get frames that are not
            ' valid JSON; the parse exception is then logged.
            RaiseEventTextReceived(sender, e)
            Dim json As Newtonsoft.Json.Linq.JObject
            json = Newtonsoft.Json.Linq.JObject.Parse(e.Text)
            If json IsNot Nothing Then
                RaiseEventJObjectReceived(sender, json)
                Dim query As String = ""
                ' The "m" field picks the message kind; frames without it, or with other values,
                ' only produce the events above.
                If json.TryGetValue("m", query) Then
                    Select Case query
                        Case pingAnswer
                            ' Stored as total seconds of the current local time's ticks, so
                            ' callers can compare pings by subtracting seconds.
                            Me.LastReceivedPing = TimeSpan.FromTicks(Date.Now.Ticks).TotalSeconds
                            ConnectionUsable = True
                        Case "tcppunch"
                            Dim TempPunchtrough As Newtonsoft.Json.Linq.JToken = Nothing
                            If json.TryGetValue("v", TempPunchtrough) Then
                                ' The "v" token is turned back into JSON text and deserialized
                                ' into a fresh helper object.
                                Dim myNewPunchthrough = clsPunchThroughHelper.Deserialize(Of clsPunchThroughHelper)(TempPunchtrough.ToString)
                                myPunchtrough = myNewPunchthrough
                                Select Case myPunchtrough.CurrentStep
                                    ' The order matters: the flag is set before Dispose so the
                                    ' close handler sees it, then the direct client starts on its
                                    ' own thread using the helper just received.
                                    Case 4
                                        routerClientWasManuallyKilled = True
                                        MyWSRouterClient.Dispose()
                                        InitDirectClientThread()
                                    Case Else

                                End Select
                            End If
                    End Select
                End If

            End If

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Starts a new punch-through exchange from the router socket's current endpoints and sends it.
    ''' </summary>
    Private Sub InitPunchThroughProcess()
        Try
            myPunchtrough = New clsPunchThroughHelper(InitInfo.networkname, MyWSRouterClient._tcpClient.Client.LocalEndPoint, MyWSRouterClient._tcpClient.Client.RemoteEndPoint)
            sendTCPPunchInfo(myPunchtrough)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub sendTCPPunchInfo(info As clsPunchThroughHelper)
        Try
            ' Sent explicitly on the router client, whichever client activeClient currently points
            ' to.
            SendWebSocket(MyWSRouterClient, "tcppunch", clsPunchThroughHelper.Serialize(info), "", "v", Nothing)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub InitDirectClient()
        Try
            If InitialConnectTimer Is Nothing Then
                If InitInfo.isRemoteConnection = True Then
                    InitialConnectTimer = New Timer(AddressOf InitialConnectTimer_Elapsed, Nothing, InitialConnectTimerInterval, InitialConnectTimerInterval)
                End If
            End If
            If MyWSLocalClient IsNot Nothing Then
                Try
                    MyWSLocalClient.Dispose()
                Catch ex As Exception
                    LogError(ex)
                End Try
            End If
            MyWSLocalClient = New WebSocketClientForServer(True, InitInfo.logginObj)
            activeClient = MyWSLocalClient
            AddHandler MyWSLocalClient.TextFrame, AddressOf MyWSLocalClient_TextFrameReceived
            AddHandler MyWSLocalClient.ConnectionClosed, AddressOf MyWSLocalClient_ConnectionClosed
            AddHandler MyWSLocalClient.ConnectionOpened, AddressOf MyWSLocalClient_ConnectionOpened
            Dim newURL As New Uri(InitInfo.GetWSURL)
            newURL = New Uri("ws://" & myPunchtrough.ClientExternalIP & ":" & myPunchtrough.ClientExternalPort & "/simon")
            ' The host's internal IP and port from the punch helper go along as extra open
            ' arguments.
            MyWSLocalClient.OpenBlocking(newURL, InitInfo.networkname, False, False, myPunchtrough.HostInternalIP, CStr(myPunchtrough.HostInternalPort))

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the connect timeout, so a successful open is not later reported as a timeout.
    ''' </summary>
    Private Sub MyWSLocalClient_ConnectionOpened(sender As Object, e As Events.ConnectionOpenedEventArgs)
        Try
            If InitialConnectTimer IsNot Nothing Then
                InitialConnectTimer.Dispose()
            End If
            If WebSocketPingTimer Is Nothing Then
                ' Created only once per instance; reconnects reuse this one-shot timer and its
                ' handler.
                WebSocketPingTimer = New System.Timers.Timer(1000)
                WebSocketPingTimer.AutoReset = False
                AddHandler WebSocketPingTimer.Elapsed, AddressOf WebSocketPingTimer_Elapsed
            End If
            WebSocketPingTimer.Start()
            ConnectionUsable = True
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Pinging stops and the link is marked unusable. Reconnecting restarts only the direct client,
    ''' without going back through the router.
    ''' </summary>
    Private Sub MyWSLocalClient_ConnectionClosed(sender As Object, e As EventArgs)
        Try
            If WebSocketPingTimer IsNot Nothing Then WebSocketPingTimer.Stop()
            ConnectionUsable = False
            If WasManuallyKilled = False Then
                InitDirectClientThread()
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Sub MyWSLocalClient_TextFrameReceived(sender As Object, e As Events.TextFrameEventArgs)
        Try
            TextFrameCalc(sender, e)
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Sub InitClient()
        Try
            ' One-second delay before connecting. Without a remote connection, the helper passed
            ' to the constructor supplies the direct endpoint.
            Threading.Thread.Sleep(1000)
            If InitInfo.isRemoteConnection = True Then
                InitRouterClient(InitInfo.forceRouterConnection)
            Else
                InitDirectClient()
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub
    Private Sub InitDirectClientThread()
        Try
            InitThread = New Threading.Thread(AddressOf InitDirectClient)
            ' Foreground threads keep the process alive while a blocking open is still running.
            InitThread.IsBackground = False
            InitThread.Start()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Protected Overrides Sub Init()
        Try
            ' Each call starts a new thread and overwrites InitThread, so only the newest thread
            ' is referenced.
            InitThread = New Threading.Thread(AddressOf InitClient)
            InitThread.IsBackground = False
            InitThread.Start()
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Pushes the current value of dk to the viewer on this link as "RealTimeDK" with
    ''' d = "sName|value|time".
    ''' </summary>
    Public Sub DKLastBeforeLastSet(dk As PelnoVia.clsDataKonfig)
        Try
            ' Sent without naming a client; a failure reading dk or sending is logged and that
            ' value is dropped.
            SendWebSocket("RealTimeDK", $"{dk.sName}|{dk.LastValue}|{PelnoVia.modExtensions.ToWebsocketString(dk.lastvalueupdate())}", "", "d")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Protected Overrides Sub CloseAllConnections()
        Try
            ' Both disposals share one Try, so if the router Dispose throws, the local client is
            ' not disposed here.
            If MyWSRouterClient IsNot Nothing Then MyWSRouterClient.Dispose()
            If MyWSLocalClient IsNot Nothing Then MyWSLocalClient.Dispose()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

End Class
