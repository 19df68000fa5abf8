Imports System.ComponentModel
Imports WebSockets.Common
Imports WebSockets.Events
Imports WebSockets.Client
Imports System.Timers
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Collections.ObjectModel

''' <summary>
''' With the error flag set to True, any code that references this type fails to compile.
''' </summary>
<Obsolete("Class is deprecated use clsWSBase",true)>
Public MustInherit Class WebsocketClientAllg

    Private _URL As String = ""
    Private _Port As String = ""
    Private _Channel As String = ""
    Private _Network As String = ""
    Private _IsHost As Boolean = False
    Private _pingstring As String = ""
    ''' <summary>
    ''' Per-instance logger built in SetBasicValuesAndInit; LogError and LogInfo do nothing until it
    ''' exists.
    ''' </summary>
    Private LogWrapper As SiMon_Logging.clsMainLogger

    Public WebSocketTimer As System.Timers.Timer = Nothing
    Public MyClient As WebSocketClient = Nothing
    ''' <summary>
    ''' An Integer compared with Nothing means 0 here: 0 while a connection attempt is running, -1
    ''' when the close handler asks the connect loop for a new attempt, and -999 once connected or
    ''' after the worker was cancelled.
    ''' </summary>
    Public ConnectionTryState As Integer = Nothing
    Private webclientThread As Thread = Nothing
    Public _logger As WebSocketLogger
    ''' <summary>
    ''' Timestamp in the units of GetTotalXTime, compared with the send time on each tick. Within
    ''' this class it is only reset when the timer starts; unless other code advances it, the gap
    ''' check closes the stream once more than two units pass.
    ''' </summary>
    Public lastReceivedRouterPing As Double = Nothing
    Public InitBW As New BackgroundWorker
    Public ReconnectBW As New BackgroundWorker
    ''' <summary>
    ''' Set by ManuallyClose. It ends the keep-alive thread, suppresses reconnects in the close
    ''' handler, and makes a finished connect worker dispose the client.
    ''' </summary>
    Public wasManuallyKilled As Boolean = False
    Public CTSToken As Threading.CancellationToken = Nothing
    Public TimeBeforeSend As Double = 0
    ''' <summary>
    ''' Re-entrancy guard for WebSocketTimer_Tick, since System.Timers.Timer can raise Elapsed on
    ''' another pool thread while an earlier tick is still running.
    ''' </summary>
    Public TimerAlreadyRunning As Boolean = False
    Public AliveThread As Thread
    ''' <summary>
    ''' While True, every tick returns at once without pinging or checking the gap.
    ''' </summary>
    Public HoldBackTimer As Boolean = False

    ''' <summary>
    ''' Fixed-name logger that exists from construction, so messages are written even before
    ''' SetBasicValuesAndInit sets up LogWrapper.
    ''' </summary>
    Private RdLogger As New SiMon_Logging.clsMainLogger(True, True, "Module1REDUNDANZLOG", SiMon_Logging.clsMainLogger.LoggerPlatform.VB, True)

    ''' <summary>
    ''' Chooses the unit of GetTotalXTime and the ping interval. True gives seconds and 1.1 s ticks;
    ''' False gives minutes and 15 s ticks, so the two-unit timeout scales with it.
    ''' </summary>
    Public requestTimeInSeconds As Boolean = False

    Public Function CompressString(text As String) As String
        Return PelnoVia.modWebsocket.CompressString(text)
    End Function

    Public Function DecompressString(compressedText As String) As String
        Return PelnoVia.modWebsocket.DecompressString(compressedText)
    End Function

    Public Sub SetBasicValuesAndInit(mUrl As String, mPort As String, mChannel As String,
                                        Optional mNetwork As String = "",
                                        Optional mIsHost As Boolean = False,
                                        Optional systemnameforlogging As String = "UnknownWebsocketClient",
                                        Optional myPlatform As SiMon_Logging.clsMainLogger.LoggerPlatform = SiMon_Logging.clsMainLogger.LoggerPlatform.VB,
                                        Optional logToConsole As Boolean = True,
                                        Optional logToFile As Boolean = True)
        Try

            RdLogger.LogInfo("hit setbasicvaluesandinit")
            _URL = mUrl
            _Port = mPort
            _Channel = mChannel
            _Network = mNetwork
            _IsHost = mIsHost

            ' The ping method name sent on every timer tick depends on the role.
            If _IsHost = True Then
                _pingstring = "hostrouterpingreq"
            Else
                _pingstring = "viewerpingreq"
            End If

            ' Only the default name gets a role suffix, e.g. a host becomes
            ' UnknownWebsocketClientHost; a name supplied by the caller is kept as is.
            If systemnameforlogging = "UnknownWebsocketClient" Then
                If _IsHost = True Then
                    systemnameforlogging = systemnameforlogging & "Host"
                Else
                    systemnameforlogging = systemnameforlogging & "Viewer"
                End If
            End If

            ' The loggers are created before InitNewClient because the connect worker logs through
            ' LogWrapper and each client is built with _logger.
            LogWrapper = New SiMon_Logging.clsMainLogger(logToConsole, logToFile, systemnameforlogging, myPlatform, True)
            _logger = New WebSocketLogger(LogWrapper)
            InitNewClient()
            ' Foreground thread, so the process cannot exit while the connection is wanted, even
            ' if every other thread is a background one.
            AliveThread = New Thread(AddressOf ImJustAnAliveKeeper)
            AliveThread.IsBackground = False
            AliveThread.Start("")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Polls the flag once a minute, so after ManuallyClose this thread may linger up to 60 seconds
    ''' before ending.
    ''' </summary>
    Private Sub ImJustAnAliveKeeper(obj As Object)
        Try
            Do Until wasManuallyKilled = True
                Thread.Sleep(60000)
            Loop

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Sub InitNewClient()
        Try

            AddHandler InitBW.DoWork, AddressOf clientInitBW_DoWork
            AddHandler InitBW.RunWorkerCompleted, AddressOf InitBW_RunWorkerCompleted

            InitBW.WorkerSupportsCancellation = True
            ' Runs clientInitBW_DoWork on a pool thread, so the caller returns at once while
            ' TryConnectInfinite loops.
            InitBW.RunWorkerAsync()
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Shared by InitBW and ReconnectBW. If ManuallyClose ran while the worker was connecting, the
    ''' client that the loop may have opened is disposed here.
    ''' </summary>
    Private Sub InitBW_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Try
            If wasManuallyKilled = True Then ManuallyClose()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub clientInitBW_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

        Try

            TryConnectInfinite(_URL, sender, e, _Channel, _Port)

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Blocks its thread until MyClient reports open, restarting attempts that the close handler
    ''' marks as failed, then starts or restarts the ping timer. Cancelling myBW ends the loop with
    ''' ConnectionTryState set to -999.
    ''' </summary>
    Public Sub TryConnectInfinite(targetIp As String, Optional myBW As BackgroundWorker = Nothing, Optional myEvent As DoWorkEventArgs = Nothing, Optional targetChannel As String = "router", Optional targetPort As String = "80")
        Try
            RdLogger.LogInfo("hit tryconnectinfinite")
            ' 0 marks the first attempt as in progress before its thread starts.
            ConnectionTryState = Nothing
            initClientThread(targetIp, targetChannel, targetPort)

            Do Until Not IsNothing(MyClient) AndAlso MyClient._isOpen = True

                If Not IsNothing(myBW) AndAlso myBW.CancellationPending = True Then
                    If Not IsNothing(myEvent) Then
                        myEvent.Cancel = True
                    End If
                    ConnectionTryState = -999
                    Exit Sub
                End If

                If IsNothing(MyClient) = True Then
                    Threading.Thread.Sleep(100)
                    LogInfo("Waiting for Router to be more than nothing")
                    Threading.Thread.Sleep(100)
                ElseIf ConnectionTryState = Nothing Then
                    Threading.Thread.Sleep(100)
                    LogInfo("Waiting for Routerstate to change")
                    Threading.Thread.Sleep(100)
                Else
                    Threading.Thread.Sleep(100)
                    LogInfo("initClientThread")
                    Threading.Thread.Sleep(100)
                    ConnectionTryState = Nothing
                    initClientThread(targetIp, targetChannel, targetPort)
                End If
            Loop
            LogInfo("FoundServer")
            ' -999 tells the close handler that a live connection is being lost, so it disposes
            ' the client and starts ReconnectBW instead of only flagging a retry.
            ConnectionTryState = -999
            If WebSocketTimer Is Nothing Then
                WebSocketTimer = New System.Timers.Timer With {.Interval = 1000}
                AddHandler WebSocketTimer.Elapsed, AddressOf WebSocketTimer_Tick
                WebSocketTimer.Start()
            Else
                WebSocketTimer.Interval = 1000
                lastReceivedRouterPing = GetTotalXTime()
                WebSocketTimer.Start()
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Sub WebSocketTimer_Tick(sender As Object, e As ElapsedEventArgs)
        Try
            If HoldBackTimer = False Then

            Else
                Exit Sub
            End If

            If TimerAlreadyRunning = True Then
                Exit Sub
            Else
                TimerAlreadyRunning = True
            End If

            ' An interval of exactly 1000 marks the first tick after a (re)start: switch to the
            ' real interval and start the timeout baseline now.
            If WebSocketTimer.Interval = 1000 Then
                If requestTimeInSeconds Then
                    WebSocketTimer.Interval = 1100
                Else
                    WebSocketTimer.Interval = 15000
                End If

                lastReceivedRouterPing = GetTotalXTime()
            End If

            TimeBeforeSend = GetTotalXTime()
            SendWebSocket(_pingstring)
            ' Example in minute mode: last ping at 1000.0 and send at 1002.5 gives 2.5 > 2, so the
            ' stream is closed; in second mode the same check allows only 2 seconds.
            If (TimeBeforeSend - lastReceivedRouterPing) > 2 Then
                Console.WriteLine("$$$$$$$$$$$$$$$$$$$$$$$$$$$$$")
                Console.WriteLine("TimeBeforeSend: " & TimeBeforeSend.ToString & " - lastReceivedRouterPing: " & lastReceivedRouterPing.ToString & " (=" & (TimeBeforeSend - lastReceivedRouterPing).ToString & ") > 2 = " & (TimeBeforeSend - lastReceivedRouterPing > 2).ToString)
                Console.WriteLine("$$$$$$$$$$$$$$$$$$$$$$$$$$$$$")
                If IsNothing(MyClient) = False AndAlso MyClient._isOpen = True Then
                    RdLogger.LogInfo("hit connectionclosing by timer")
                    ' The handler is detached first so a close event raised by this client does
                    ' not reach WebsocketClient_ConnectionClose; recovery is left to the direct
                    ' calls in OpenClient once OpenBlocking returns or throws.
                    RemoveHandler MyClient.ConnectionClose, AddressOf WebsocketClient_ConnectionClose
                    Console.WriteLine("closecall in timertick " & Date.Now.ToString)
                    LogError(New Exception("close currentstream"))
                    MyClient.myCurrentStream.Close()
                End If
            End If
            TimerAlreadyRunning = False
        Catch ex As Exception
            LogError(ex)
            ' Cleared on failure too; otherwise every later tick would exit at the guard.
            TimerAlreadyRunning = False
        End Try
    End Sub

    Public Sub initClientThread(targetIp As String, Optional targetChannel As String = "router", Optional targetPort As String = "80")
        Try

            webclientThread = New Thread(AddressOf OpenClient)
            webclientThread.IsBackground = False
            RdLogger.LogInfo("starting new clientconnectiontry to: " & "ws://" & targetIp & ":" & targetPort & "/" & targetChannel)
            webclientThread.Start("ws://" & targetIp & ":" & targetPort & "/" & targetChannel)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub OpenClient(state As Object)
        Try
            ' The previous client is disposed before MyClient is replaced; failures there are
            ' ignored because that client is discarded anyway.
            If Not IsNothing(MyClient) Then
                Try
                    MyClient.Dispose()
                Catch ex As Exception
                End Try
            End If
            Dim targetUri = CType(state, String)
            MyClient = New WebSocketClient(True, _logger)
            ' Kept to tell whether the close handler has already replaced MyClient by the time
            ' OpenBlocking returns.
            Dim thisClient = MyClient
            Dim uri As New Uri(targetUri)

            AddHandler MyClient.TextFrame, AddressOf ReceivedTextframe
            AddHandler MyClient.ConnectionOpened, AddressOf WebsocketClient_ConnectionOpened
            AddHandler MyClient.ConnectionClose, AddressOf WebsocketClient_ConnectionClose
            AddHandler MyClient.PropertyChanged, AddressOf WebsocketClient_PropertyChanged

            Dim dateBeforeOpenBlocking As Date = Date.Now
            LogError(New Exception("Before OpenBlocking"))
            MyClient.OpenBlocking(uri, _Network, _IsHost, False, "", "", "*")
            LogError(New Exception("After OpenBlocking"))
            Console.WriteLine("AFTER OPENBLOCKINGTIME: " & dateBeforeOpenBlocking.ToString)

            ' When OpenBlocking returns, the handler is called with a reason starting with
            ' "lostConnectionwith", which passes its filter even though sender is Nothing. A close
            ' event that the handler already took for this client has replaced MyClient, and is not
            ' handled twice.
            If MyClient Is thisClient Then WebsocketClient_ConnectionClose(Nothing, New WebSockets.Events.ConnectionCloseEventArgs(WebSockets.Common.WebSocketCloseCode.GoingAway, "lostConnectionwithoutex"))
        Catch ex As Exception
            LogError(New Exception("After OpenBlocking with error", ex))
            ' Any failure, including a refused connect, is reported as a lost connection so the
            ' close handler can flag a retry or start a reconnect.
            WebsocketClient_ConnectionClose(Nothing, New WebSockets.Events.ConnectionCloseEventArgs(WebSockets.Common.WebSocketCloseCode.GoingAway, "lostConnectionwithex"))
        End Try

    End Sub
    ''' <summary>
    ''' Attached to each new client's TextFrame event and receives its incoming text messages.
    ''' </summary>
    Public MustOverride Sub ReceivedTextframe(sender As Object, e As TextFrameEventArgs)

    ''' <summary>
    ''' Central recovery path for library close events and for the calls from OpenClient, which pass
    ''' Nothing as sender.
    ''' </summary>
    Private Sub WebsocketClient_ConnectionClose(sender As Object, e As ConnectionCloseEventArgs)
        Try
            RdLogger.LogInfo("hit connectionclose")
            ' Only an empty reason or one of the lostConnectionwith reasons continues; a close
            ' from the server with any other reason is ignored here.
            If String.IsNullOrWhiteSpace(e.Reason) OrElse e.Reason.StartsWith("lostConnectionwith") Then

            Else

                Exit Sub
            End If

            LogInfo("Got Pushed a Close from Server. Reason: " & If(String.IsNullOrWhiteSpace(e.Reason), "No Reason", e.Reason))
            Console.WriteLine("#########################################Hit Close#############################################")
            ' Stopped so no ping or gap check runs against a dead client; TryConnectInfinite
            ' restarts it after the next successful connect.
            If Not IsNothing(WebSocketTimer) Then WebSocketTimer.Stop()

            ' Detaching all four handlers keeps late events from the dying client from re-entering
            ' this method or the subclass handlers.
            If Not IsNothing(MyClient) Then
                RemoveHandler MyClient.TextFrame, AddressOf ReceivedTextframe
                RemoveHandler MyClient.ConnectionOpened, AddressOf WebsocketClient_ConnectionOpened
                RemoveHandler MyClient.ConnectionClose, AddressOf WebsocketClient_ConnectionClose
                RemoveHandler MyClient.PropertyChanged, AddressOf WebsocketClient_PropertyChanged
            End If
            ' A non-zero state is -999 (was connected) or -1 (a failure was already flagged); 0
            ' means a connect loop is still running.
            If ConnectionTryState <> Nothing Then
                RdLogger.LogInfo("lost connection")
                If MyClient IsNot Nothing Then
                    Try
                        MyClient.Dispose()

                    Catch ex As Exception

                    End Try
                    ' Cleared so the new worker's connect loop waits until OpenClient has built a
                    ' fresh client.
                    MyClient = Nothing
                End If
                ConnectionTryState = -1
                If Not wasManuallyKilled Then
                RdLogger.LogInfo("i will try to reconnect with a new worker")
                Console.WriteLine("Init new Connectionbw")
                LogInfo("Init new Connectionbw")
                LogInfo(New StackTrace().ToString)
                ' A new BackgroundWorker is made for each reconnect. It runs the same DoWork and
                ' completion handlers as InitBW, with cancellation enabled so ManuallyClose can
                ' stop it.
                ReconnectBW = New BackgroundWorker

                AddHandler ReconnectBW.DoWork, AddressOf clientInitBW_DoWork
                    AddHandler ReconnectBW.RunWorkerCompleted, AddressOf InitBW_RunWorkerCompleted

                    ReconnectBW.WorkerSupportsCancellation = True
                    ReconnectBW.RunWorkerAsync()
                Else
                    RdLogger.LogInfo("manaullykilled = true | i should not be hit")
                End If
            ElseIf wasManuallyKilled Then
                RdLogger.LogInfo("i was manually killed | prob. in connect")
                ManuallyClose()
                InitBW.CancelAsync()
                ReconnectBW.CancelAsync()
            Else
                RdLogger.LogInfo("im still trying to connect")
                ConnectionTryState = -1
            End If


        Catch ex As Exception
            Console.WriteLine("Hit exception")
            LogError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Sets the flag before cancelling, so the close handler, the keep-alive thread and the worker
    ''' completion handler all see the shutdown.
    ''' </summary>
    Public Sub ManuallyClose()
        Try
            LogInfo("ManuallyClose Called")
            wasManuallyKilled = True
            InitBW.CancelAsync()

            ' CancelAsync is used only on a running ReconnectBW; InitBW has had cancellation
            ' enabled since InitNewClient.
            If ReconnectBW.IsBusy = True Then
                ReconnectBW.CancelAsync()
            End If

            MyClient.Dispose()
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Sub WebsocketClient_ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
        Try
            LogInfo("############## VIEWER MY CONNECTION GOT OPENED ########################")
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns local time as seconds or minutes counted from DateTime.MinValue, matching
    ''' requestTimeInSeconds; only differences between two calls matter. The fallback after an error
    ''' uses minutes.
    ''' </summary>
    Public Function GetTotalXTime() As Double
        Try
            If requestTimeInSeconds Then
                Return TimeSpan.FromTicks(DateTime.Now.Ticks).TotalSeconds
            Else
                Return TimeSpan.FromTicks(DateTime.Now.Ticks).TotalMinutes
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
        Return TimeSpan.FromTicks(DateTime.Now.Ticks).TotalMinutes
    End Function

    ''' <summary>
    ''' Wraps method, a callback id and the client's WebSocketServiceID in a JSON object and sends
    ''' it. The callback id is returned even when nothing was sent, so callers can match replies.
    ''' </summary>
    Public Function SendWebSocket(method As String, Optional value As String = "", Optional callbackid As String = "", Optional nameforvalue As String = "value") As String

        Try
            Dim sendObj As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject
            ' An empty id gets a new GUID, e.g. SendWebSocket("viewerpingreq") sends only m, a
            ' fresh c_id and clientID.
            If callbackid = "" Then callbackid = Guid.NewGuid.ToString

            ' With no client nothing is sent, but the generated id is still returned.
            If MyClient Is Nothing Then Return callbackid

            sendObj.Add("m", method)
            sendObj.Add("c_id", callbackid.ToString)
            sendObj.Add("clientID", MyClient.WebSocketServiceID)

            ' An empty value is left out; otherwise it is stored under nameforvalue, which
            ' defaults to value.
            If Not value = "" Then
                sendObj.Add(nameforvalue, value)
            End If

            MyClient.Send(sendObj.ToString, False)

        Catch ex As Exception
            LogError(ex)
        End Try

        Return callbackid
    End Function

    ''' <summary>
    ''' Both logging helpers do nothing until SetBasicValuesAndInit creates LogWrapper, and they
    ''' swallow logger exceptions so a logging failure does not interrupt connection handling.
    ''' </summary>
    Public Sub LogError(ex As Exception)
        Try
            If Not IsNothing(LogWrapper) Then
                LogWrapper.LogError(ex)
            End If
        Catch exInner As Exception
        End Try
    End Sub

    Public Sub LogInfo(ex As String)
        Try
            If Not IsNothing(LogWrapper) Then
                LogWrapper.LogInfo(ex)
            End If
        Catch exInner As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Hides the Visual Basic IsNothing function within this class; returns True only for a Nothing
    ''' reference.
    ''' </summary>
    Public Function IsNothing(sender As Object) As Boolean

        If sender Is Nothing Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Returns the property's string form. It returns an empty string, after logging the exception,
    ''' when the key is missing (GetValue yields null and ToString throws) or myData is Nothing.
    ''' </summary>
    Public Function TryReadData(myData As JObject, valueToRead As String) As String
        Dim anser As String = ""
        Try
            anser = myData.GetValue(valueToRead).ToString

        Catch ex As Exception
            LogError(ex)

        End Try

        Return anser
    End Function

    Public MustOverride Sub WebsocketClient_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)

    ''' <summary>
    ''' Replaces the target's contents with the source items in order; each Clear and Add raises its
    ''' own change notification.
    ''' </summary>
    Public Sub UpdateMyCollection(Of T)(myTargetCollection As ObservableCollection(Of T), mySourceCollection As ObservableCollection(Of T))
        Try

            myTargetCollection.Clear()
            For Each item In mySourceCollection

                myTargetCollection.Add(item)

            Next
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Appends without clearing, so items already in the target stay. An Add on a collection marked
    ''' complete throws, which is logged and ends the copy early.
    ''' </summary>
    Public Sub UpdateMyCollection(Of T)(myTargetCollection As Concurrent.BlockingCollection(Of T), mySourceCollection As ObservableCollection(Of T))
        Try

            For Each item In mySourceCollection

                myTargetCollection.Add(item)

            Next

        Catch ex As Exception
            LogError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' As an Async Sub it cannot be awaited by callers. OpenClient runs on a long-running task, and
    ''' CTSToken stops it only if the token is already cancelled before the task starts.
    ''' </summary>
    Public Async Sub initClientThreadAsync(targetIp As String, Optional targetChannel As String = "router", Optional targetPort As String = "80")
        Try
            Await Task.Factory.StartNew(Sub() OpenClient("ws://" & targetIp & ":" & targetPort & "/" & targetChannel),
                                        CTSToken, TaskCreationOptions.LongRunning, TaskScheduler.Default)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

End Class
