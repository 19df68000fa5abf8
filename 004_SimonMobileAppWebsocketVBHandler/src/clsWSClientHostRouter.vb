' Maintains a host's websocket connection to the router with a single client. Init spawns a
' foreground thread that waits one second, replaces the client and opens it as host with the
' configured cross-network list. Opening the connection starts a one-shot ping timer, and a ping
' answer marks the connection usable. A close stops the timer and calls Init again unless the
' connection was manually killed, so reconnects repeat indefinitely.
Imports SiMon.Classes

Imports Newtonsoft.Json.Linq

Imports System.Threading

Imports WebSockets.Client
Imports WebSockets.Events
Imports WebSockets.Common

Public Class clsWSClientHostRouter
    Inherits clsWSBase

    Public MyWSClient As WebSocketClient = Nothing

    Public InitThread As Thread = Nothing

    Sub New(NewInitInfo As clsWSInitInfo)
        MyBase.New(NewInitInfo)

        Me.WSConnectionType = WSConnectionType.hostclientRouter

        Me.pingMessage = "hostrouterpingreq"

        Me.pingAnswer = "routerhostpingansw"

    End Sub

    Private Sub InitClient()
        Try

            ' Delays every (re)connect by one second, so a connection that keeps closing is
            ' retried at most about once per second plus connect time.
            Thread.Sleep(1000)

            If Me.MyWSClient IsNot Nothing Then
                Try
                    Me.MyWSClient.Dispose()
                Catch ex As Exception
                    Call Me.LogError(ex)
                End Try
            End If

            Me.MyWSClient = New WebSocketClient(True,
                                                   Me.InitInfo.logginObj)

            Me.activeClient = Me.MyWSClient


            AddHandler MyWSClient.TextFrame, AddressOf MyWSClient_TextFrameReceived
            AddHandler MyWSClient.ConnectionClosed, AddressOf MyWSClient_ConnectionClosed
            AddHandler MyWSClient.ConnectionOpened, AddressOf MyWSClient_ConnectionOpened

            Dim uri As New Uri(Me.InitInfo.GetWSURL)
            ' Opens as host (True) and passes AllowedCrossNetworks where the viewer passes "*".
            MyWSClient.OpenBlocking(uri, Me.InitInfo.networkname, True, False, "", "", Me.InitInfo.AllowedCrossNetworks)

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try

    End Sub

    Private Sub MyWSClient_ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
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
    ''' Uses the same one-shot scheme as the viewer: the first tick comes after 1000 ms, later ticks
    ''' use PingTimerInterval, and the timer is not re-armed once WasManuallyKilled is set. Pings
    ''' are sent explicitly on MyWSClient.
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
                Call SendWebSocket(Me.MyWSClient, Me.pingMessage, "", "", "value", Nothing)
                Me.WebSocketPingTimer.Start()
            End If

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try

    End Sub

    Private Sub MyWSClient_ConnectionClosed(sender As Object, e As EventArgs)
        Try

            If Me.WebSocketPingTimer IsNot Nothing Then
                Me.WebSocketPingTimer.Stop()
            End If

            Me.ConnectionUsable = False

            If Me.WasManuallyKilled = False Then
                Me.Init()
            End If

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    Private Sub MyWSClient_TextFrameReceived(sender As Object, e As TextFrameEventArgs)
        Try

            Call RaiseEventTextReceived(sender, e)

            Dim jobj As JObject = JObject.Parse(e.Text)

            If jobj IsNot Nothing Then

                Call RaiseEventJObjectReceived(sender, jobj)

                Dim tmpMessage As String = ""
                If jobj.TryGetValue("m", tmpMessage) Then
                    ' Only ping answers are handled here, so the connection becomes usable on the
                    ' first answer rather than when it opens.
                    If tmpMessage = Me.pingAnswer Then
                        Me.LastReceivedPing = TimeSpan.FromTicks(DateTime.Now.Ticks).TotalSeconds
                        Me.ConnectionUsable = True
                    End If
                End If


            End If


        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs InitClient on a new foreground thread so the one-second wait and the blocking open
    ''' never run on the close handler that calls this.
    ''' </summary>
    Protected Overrides Sub Init()
        Try

            Me.InitThread = New Thread(AddressOf InitClient)
            Me.InitThread.IsBackground = False
            Me.InitThread.Start()


        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub

    Protected Overrides Sub CloseAllConnections()

        Try

            Me.MyWSClient.Dispose()

        Catch ex As Exception
            Call Me.LogError(ex)
        End Try
    End Sub
End Class
