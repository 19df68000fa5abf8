' Keeps a viewer-side websocket session to a host alive, either through a router or directly to
' the host, optionally after a TCP punch-through. Init starts a foreground thread running
' InitClient. For a remote connection that is in the firstinit state, or when router use is
' forced, InitClient opens the router client; otherwise it opens the direct client. On the router,
' the first ping answer triggers a "hostpunchthroughinformation" request. The host's reply either
' keeps the router or starts punch-through, which ends with the router being disposed and the
' direct client opened. The state fields currentConnectionState, firstPing, UseRouterConnection,
' InitialConnectTime and myPunchtrough are shared by the thread and event handlers, and every
' close handler re-enters Init unless the connection was manually killed.
Imports SiMon.Classes

Imports WebSockets.Common.Punchthrough

Imports Newtonsoft.Json.Linq
Imports WebSockets.Client
Imports WebSockets.Common
Imports WebSockets.Events

Imports Newtonsoft

Imports System.Threading

Public Class clsWSClient
    Inherits clsWSBase

    Public MyWSRouterClient As WebSocketClient = Nothing
    Public MyWSLocalClient As WebSocketClient = Nothing


    Public InitThread As Thread = Nothing

    Private myPunchtrough As clsPunchThroughHelper = Nothing

    Private InitialConnectTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Length of the window after InitialConnectTime: a remote direct attempt that closes after
    ''' this window has passed stops retrying directly and returns to the router path.
    ''' </summary>
    Private InitialConnectTimeOffset As TimeSpan = New TimeSpan(0, 0, 10)

    ''' <summary>
    ''' firstinit makes InitClient open the router. reinitlocal marks direct attempts that never
    ''' opened. reconnectlocal is set once a direct connection has opened.
    ''' </summary>
    Private currentConnectionState As enumWSState = enumWSState.unknown

    ''' <summary>
    ''' When True, a ping answer alone marks the connection usable and no punch-through request is
    ''' sent. It is set by the host's reply or by the direct-connect fallback.
    ''' </summary>
    Private UseRouterConnection As Boolean = False

    Sub New(NewInitInfo As clsWSInitInfo)
        MyBase.New(NewInitInfo)

        Call SetConnectionInformation(enumConnectionInformation.wsConnInfo_disconnected)

        Me.WSConnectionType = WSConnectionType.clientHost

        Me.pingMessage = "viewerpingreq"
        Me.pingAnswer = "hostpingansw"

        Me.currentConnectionState = enumWSState.firstinit


    End Sub

    Private Sub InitialConnectTimer_Elapsed(state As Object)


    End Sub

    ''' <summary>
    ''' Set True just before the router client is disposed during punch-through, so the router close
    ''' handler neither stops the shared ping timer nor re-initializes. It is reset after the
    ''' direct-connect window expires.
    ''' </summary>
    Private _routerClientWasManuallyKilled As Boolean = False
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
    ''' Ensures that only the first ping answer after each (re)init sends the punch-through request.
    ''' Both direct close handlers set it back to True before calling Init.
    ''' </summary>
    Private firstPing As Boolean = True

    ''' <summary>
    ''' Runs on the init thread: replaces any previous router client, makes it the active client,
    ''' wires its events and opens it. Errors are only logged, so a failed open leaves the state
    ''' unchanged.
    ''' </summary>
    Private Sub InitRouterClient()
        Try

            Call SetConnectionInformation(enumConnectionInformation.wsConnInfo_tryingToConnectToRouter)

            If Me.MyWSRouterClient IsNot Nothing Then
                Try
                    Me.MyWSRouterClient.Dispose()
                Catch ex As Exception
                    Call Me.LogError(ex)
                End Try
            End If

            Me.MyWSRouterClient = New WebSocketClient(True,
                                                           Me.InitInfo.logginObj)

            Me.activeClient = Me.MyWSRouterClient

            AddHandler MyWSRouterClient.TextFrame, AddressOf MyWSRouterClient_TextFrameReceived
            AddHandler MyWSRouterClient.ConnectionClosed, AddressOf MyWSRouterClient_ConnectionClosed
            AddHandler MyWSRouterClient.ConnectionOpened, AddressOf MyWSRouterClient_ConnectionOpened

            Dim uri As New Uri(Me.InitInfo.GetWSURL)
            MyWSRouterClient.OpenBlocking(uri, Me.InitInfo.networkname, Me.InitInfo.isHost, False, "", "", "*")

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The ping timer is one-shot (AutoReset False) and is created only once, then shared by router
    ''' and direct clients. The first tick fires after 1000 ms and each tick re-arms it with
    ''' PingTimerInterval.
    ''' </summary>
    Private Sub MyWSRouterClient_ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
        Try

            If Me.WebSocketPingTimer Is Nothing Then
                Me.WebSocketPingTimer = New Timers.Timer(1000)
                Me.WebSocketPingTimer.AutoReset = False
                AddHandler Me.WebSocketPingTimer.Elapsed, AddressOf WebSocketPingTimer_Elapsed
            End If
            Me.WebSocketPingTimer.Start()

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' While skipPingTimer is set, the timer is re-armed without sending anything. Once
    ''' WasManuallyKilled is True, it is not restarted, so pinging stops for good.
    ''' </summary>
    Private Sub WebSocketPingTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)

        Try

            If Me.skipPingTimer Then
                Me.WebSocketPingTimer.Start()
                Exit Sub
            End If

            If Me.WebSocketPingTimer IsNot Nothing Then
                Me.WebSocketPingTimer.Stop()
                Me.WebSocketPingTimer.Interval = Me.PingTimerInterval
            End If

            If Me.WasManuallyKilled = False Then
                Call SendWebSocket(Me.pingMessage, "", "", "value", Nothing)


                Me.WebSocketPingTimer.Start()
            End If

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' During a punch-through handoff (routerClientWasManuallyKilled True), the timer keeps running
    ''' for the upcoming direct client and no re-init happens. Otherwise the session is marked
    ''' unusable and Init rebuilds it.
    ''' </summary>
    Private Sub MyWSRouterClient_ConnectionClosed(sender As Object, e As EventArgs)
        Try

            If Me.WebSocketPingTimer IsNot Nothing Then
                If Me.routerClientWasManuallyKilled = False Then
                    Me.WebSocketPingTimer.Stop()
                End If
            End If

            If Me.WasManuallyKilled = False And Me.routerClientWasManuallyKilled = False Then
                Me.ConnectionUsable = False
                Call Me.Init()
            End If

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub


    Private Sub MyWSRouterClient_TextFrameReceived(sender As Object, e As TextFrameEventArgs)
        Try
            Call Me.TextFrameCalc(sender, e)
        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Shared by the router and direct clients. Text that is not a JSON object throws inside Parse
    ''' and is only logged, after the raw-text event has already been raised.
    ''' </summary>
    Private Sub TextFrameCalc(sender As Object, e As TextFrameEventArgs)
        Try

            Call RaiseEventTextReceived(sender, e)

            Dim jobj As JObject = JObject.Parse(e.Text)

            If jobj IsNot Nothing Then

                Call RaiseEventJObjectReceived(sender, jobj)

                Dim tmpMessage As String = ""
                If jobj.TryGetValue("m", tmpMessage) Then

                    Select Case tmpMessage
                        Case Me.pingAnswer
                            ' Stored as seconds since tick zero; for example, 25,000,000 ticks
                            ' gives 2.5.
                            Me.LastReceivedPing = TimeSpan.FromTicks(DateTime.Now.Ticks).TotalSeconds

                            ' On the router, the host is asked for punch-through information only
                            ' once per init. After UseRouterConnection is chosen, each answer
                            ' simply confirms usability.
                            If Me.UseRouterConnection = True Then
                                Me.ConnectionUsable = True
                            ElseIf Me.firstPing Then
                                Me.firstPing = False
                                If Me.MyWSRouterClient IsNot Nothing Then
                                    Call Me.SendWebSocket(Me.MyWSRouterClient, "hostpunchthroughinformation", "", "", "value", Nothing)
                                End If
                            End If


                        Case "hostpunchthroughinformation"
                            'in case of punch hostpunchthroughifnormation, maybe respond with information

                            'Preparation for remote connection
                            Dim tmpVal As Boolean = False
                            ' A missing "v" leaves tmpVal False, which means the router connection
                            ' is kept.
                            jobj.TryGetValue("v", tmpVal)

                            ' For example, if the host replies v=True but forceRouterConnection is
                            ' set, the router path is still taken.
                            If Me.InitInfo.forceRouterConnection = True Then
                                tmpVal = False
                            End If

                            If tmpVal = True Then
                                'Connecting with remote
                                Me.InitPunchThroughProcess()
                            Else
                                'forced router connection
                                Me.UseRouterConnection = True
                                Me.ConnectionUsable = True
                            End If

                        Case "tcppunch"
                            'not send from here

                            Dim tmpObj As JToken = Nothing
                            If jobj.TryGetValue("v", tmpObj) Then
                                Dim tmpRespPT As clsPunchThroughHelper = clsPunchThroughHelper.Deserialize(Of clsPunchThroughHelper)(tmpObj.ToString)

                                Me.myPunchtrough = tmpRespPT

                                ' Only step 4 acts here, and other steps only replace the stored
                                ' helper. Step 4 hands the session from the router to a direct
                                ' connection to the host.
                                Select Case Me.myPunchtrough.CurrentStep

                                    Case 4

                                        Me.routerClientWasManuallyKilled = True

                                        Me.MyWSRouterClient.Dispose()

                                        ' Started directly rather than through Init, so
                                        ' currentConnectionState stays firstinit and a failed
                                        ' attempt is counted as reinitlocal in the direct close
                                        ' handler.
                                        Me.InitDirectClientThread()

                                End Select

                            End If

                    End Select

                End If


            End If

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    Private Sub InitPunchThroughProcess()
        Try

            ' Records the router socket's local and remote endpoints, so the router client must
            ' already be connected here.
            Me.myPunchtrough = New clsPunchThroughHelper(Me.InitInfo.networkname, Me.MyWSRouterClient._tcpClient.Client.LocalEndPoint, Me.MyWSRouterClient._tcpClient.Client.RemoteEndPoint)

            Call sendTCPPunchInfo(Me.myPunchtrough)

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    Private Sub sendTCPPunchInfo(ByVal info As clsPunchThroughHelper)
        Try

            ' The serialized helper travels under key "v", the same key the "tcppunch" branch
            ' reads replies from.
            Call Me.SendWebSocket(Me.MyWSRouterClient, "tcppunch", clsPunchThroughHelper.Serialize(info), "", "v", Nothing)

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    Private Sub InitDirectClient()
        Try

            If Me.InitialConnectTime = DateTime.MinValue Then
                If Me.InitInfo.isRemoteConnection = True Then
                    Me.InitialConnectTime = DateTime.Now
                End If
            End If

            If Me.MyWSLocalClient IsNot Nothing Then
                Try
                    Me.MyWSLocalClient.Dispose()
                Catch ex As Exception
                    Call Me.LogError(ex)
                End Try
            End If

            Me.MyWSLocalClient = New WebSocketClient(True,
                                                           Me.InitInfo.logginObj)

            Me.activeClient = Me.MyWSLocalClient

            AddHandler MyWSLocalClient.TextFrame, AddressOf MyWSLocalClient_TextFrameReceived
            AddHandler MyWSLocalClient.ConnectionClosed, AddressOf MyWSLocalClient_ConnectionClosed
            AddHandler MyWSLocalClient.ConnectionOpened, AddressOf MyWSLocalClient_ConnectionOpened


            Dim uri As New Uri(Me.InitInfo.GetWSURL)

            If Me.myPunchtrough Is Nothing Then

                Call Me.SetConnectionInformation(enumConnectionInformation.wsConnInfo_tryingToConnectLocal)


                Call Me.MyWSLocalClient.OpenBlocking(uri, Me.InitInfo.networkname, False, False, "", "", "*")


            Else

                Me.SetConnectionInformation(enumConnectionInformation.wsConnInfo_tryingToConnectPunchThrough)

                Call Me.MyWSLocalClient.OpenBlocking(New Uri("ws://" & Me.myPunchtrough.HostExternalIP & ":" & Me.myPunchtrough.HostExternalPort & "/simon"), Me.InitInfo.networkname, False, False, Me.myPunchtrough.ClientInternalIP, Me.myPunchtrough.ClientInternalPort, "*")

            End If


        Catch ex As Exception
            Call Me.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the router, a direct connection counts as usable as soon as it opens. Clearing
    ''' InitialConnectTime makes the next failure start a fresh window.
    ''' </summary>
    Private Sub MyWSLocalClient_ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
        Try
            Me.currentConnectionState = enumWSState.reconnectlocal

            If Me.InitialConnectTime = DateTime.MinValue = False Then
                Me.InitialConnectTime = DateTime.MinValue
            End If

            If Me.WebSocketPingTimer Is Nothing Then
                Me.WebSocketPingTimer = New Timers.Timer(1000)
                Me.WebSocketPingTimer.AutoReset = False
                AddHandler Me.WebSocketPingTimer.Elapsed, AddressOf WebSocketPingTimer_Elapsed
            End If
            Me.WebSocketPingTimer.Start()

            Me.ConnectionUsable = True

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Local (non-remote) sessions simply retry. Remote sessions retry directly until the window
    ''' runs out. For example, with the first attempt at t=0, a close at t=4 retries directly, while
    ''' a close at t=12 is past 10 s, resets to firstinit and reopens the router. If no direct
    ''' connection had ever opened (reinitlocal), UseRouterConnection is also set, so the router is
    ''' then kept.
    ''' </summary>
    Private Sub MyWSLocalClient_ConnectionClosed(sender As Object, e As EventArgs)
        Try

            If Me.InitInfo.isRemoteConnection = False Then
                Me.ConnectionUsable = False

                If Me.WebSocketPingTimer IsNot Nothing Then
                    Me.WebSocketPingTimer.Stop()
                End If

                If Me.WasManuallyKilled = False Then
                    Me.firstPing = True
                    Call Me.Init()
                End If

            Else

                If Me.currentConnectionState = enumWSState.firstinit Then
                    Me.currentConnectionState = enumWSState.reinitlocal

                End If

                Me.ConnectionUsable = False

                If Me.WebSocketPingTimer IsNot Nothing Then
                    Me.WebSocketPingTimer.Stop()
                End If


                If Me.InitialConnectTime = DateTime.MinValue = False Then
                    If Me.InitialConnectTime.Add(Me.InitialConnectTimeOffset) < DateTime.Now Then
                        Me.InitialConnectTime = DateTime.MinValue
                        Me.routerClientWasManuallyKilled = False
                        Me.MyWSLocalClient.Dispose()
                        If Me.currentConnectionState = enumWSState.reinitlocal Then
                            Me.UseRouterConnection = True
                        End If
                        Me.currentConnectionState = enumWSState.firstinit
                    End If

                End If

                If Me.WasManuallyKilled = False Then
                    Me.firstPing = True
                    Call Me.Init()
                End If

            End If

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    Private Sub MyWSLocalClient_TextFrameReceived(sender As Object, e As TextFrameEventArgs)
        Try

            Call Me.TextFrameCalc(sender, e)

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For remote sessions, firstinit or a forced router selects the router; any other state goes
    ''' straight to a direct connection. Non-remote sessions always connect directly.
    ''' </summary>
    Private Sub InitClient()
        Try

            '#######################################
            ' wait for a little when init, prevent cpu at 100%

            Thread.Sleep(1)

            '#######################################

            Dim tmpIsRemoteConnection As Boolean = Me.InitInfo.isRemoteConnection
            Dim tmpforceRouter As Boolean = Me.InitInfo.forceRouterConnection

            If tmpIsRemoteConnection Then

                If Me.currentConnectionState = enumWSState.firstinit OrElse tmpforceRouter Then
                    'unknown > try Router Connection
                    Call Me.InitRouterClient()

                Else
                    'Remote and Router initialized > direct local connect
                    Call Me.InitDirectClient()

                End If

            Else
                'just init direct client
                Call Me.InitDirectClient()

            End If

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try

    End Sub



    ''' <summary>
    ''' Replaces the InitThread reference. The thread is a foreground thread, so a blocking open
    ''' keeps the process alive until it returns.
    ''' </summary>
    Private Sub InitDirectClientThread()
        Try

            Me.InitThread = New Thread(AddressOf InitDirectClient)
            Me.InitThread.IsBackground = False
            Me.InitThread.Start()

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the blocking open off the caller, which is often a close handler, onto a new
    ''' foreground thread.
    ''' </summary>
    Protected Overrides Sub Init()
        Try

            Call SetConnectionInformation(enumConnectionInformation.wsConnInfo_inInit)

            Me.InitThread = New Thread(AddressOf InitClient)
            Me.InitThread.IsBackground = False
            Me.InitThread.Start()


        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    Protected Overrides Sub CloseAllConnections()

        Try

            If Me.MyWSRouterClient IsNot Nothing Then
                Me.MyWSRouterClient.Dispose()
            End If

            If Me.MyWSLocalClient IsNot Nothing Then
                Me.MyWSLocalClient.Dispose()
            End If

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub
End Class
