Imports System.Net.WebSockets
Imports SiMon_Logging
Imports System.Threading

Imports WebSockets.Client.WebsocketClient
Imports WebSockets.Common
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports System.Collections.ObjectModel
Imports WebSockets.Events

Imports WebSockets.Client
Imports PelnoVia
Imports System.ComponentModel
Imports System.Collections.Concurrent


''' <summary>
''' Passing True makes any reference to this type a compile-time error.
''' </summary>
<Obsolete("Class is deprecated use clsWSBase", True)>
Public MustInherit Class WebsocketClientAllgNew

    Private _URL As String = ""
    Private _Port As String = ""
    Private _Channel As String = ""
    Private _Network As String = ""
    Private _IsHost As Boolean = False
    Private _pingstring As String = ""
    Private LogWrapper As clsMainLogger
    Public WebSocketTimer As Timers.Timer = Nothing
    Public MyClient As WebSocketClient = Nothing
    Public ConnectionTryState As Integer = 0
    Private webclientThread As Thread
    Public _logger As WebSocketLogger
    Public lastReceivedRouterPing As Double = 0
    Public InitBW As New BackgroundWorker
    Public wasManuallyKilled As Boolean = False
    Public CTSToken As CancellationToken = Nothing
    Public TimeBeforeSend As Double = 0
    Public TimerAlreadyRunning As Boolean = False
    Public AliveThread As Thread
    ''' <summary>
    ''' While True, timer ticks send no ping but the timer keeps running.
    ''' </summary>
    Public HoldBackTimer As Boolean = False
    ''' <summary>
    ''' Selects seconds instead of minutes in GetTotalXTime, and a 1100 ms instead of a 30000 ms
    ''' ping interval.
    ''' </summary>
    Public requestTimeInSeconds As Boolean = False
    Private ConnectionStateOpen As Boolean = False
    Public PublicConnectionOpen As Boolean = False

    Public MustOverride Sub ReceivedTextframe(sender As Object, e As TextFrameEventArgs)
    Public MustOverride Sub ConnectionStateChanged(isopen As Boolean)
    Public MustOverride Sub ConnectionStateChangedPost(isopen As Boolean)

    Public Sub New()
    End Sub

    Public Shared Function CompressString(text As String) As String
        Return modWebsocket.CompressString(text)
    End Function

    Public Shared Function DecompressString(compressedText As String) As String
        Return modWebsocket.DecompressString(compressedText)
    End Function

    ''' <summary>
    ''' The logger is built before InitNewClient so connection errors can be logged. The default
    ''' system name gains a role suffix, for example "UnknownWebsocketClientHost" when mIsHost is
    ''' True.
    ''' </summary>
    Public Sub SetBasicValuesAndInit(mUrl As String, mPort As String, mChannel As String, Optional mNetwork As String = "", Optional mIsHost As Boolean = False, Optional systemnameforlogging As String = "UnknownWebsocketClient", Optional myPlatform As clsMainLogger.LoggerPlatform = Nothing)
        Try
            _URL = mUrl
            _Port = mPort
            _Channel = mChannel
            _Network = mNetwork
            _IsHost = mIsHost
            If _IsHost Then
                _pingstring = "hostrouterpingreq"
            Else
                _pingstring = "viewerpingreq"
            End If
            If systemnameforlogging = "UnknownWebsocketClient" Then
                If _IsHost Then
                    systemnameforlogging &= "Host"
                Else
                    systemnameforlogging &= "Viewer"
                End If
            End If
            LogWrapper = New clsMainLogger(True, True, systemnameforlogging, myPlatform, True)
            _logger = New WebSocketLogger(LogWrapper)
            InitNewClient()
            ' The thread is not a background thread, so it keeps the process alive. After
            ' wasManuallyKilled is set it can take up to 60 s to exit, because the flag is checked
            ' only between sleeps.
            AliveThread = New Thread(AddressOf ImJustAnAliveKeeper)
            AliveThread.IsBackground = False
            AliveThread.Start("")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub ImJustAnAliveKeeper(obj As Object)
        Try
            While True
                If wasManuallyKilled Then
                    Return
                End If
                Thread.Sleep(60000)
            End While
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' RunWorkerAsync throws if the worker is still busy; that exception is caught and logged here.
    ''' </summary>
    Public Sub InitNewClient()
        Try
            AddHandler InitBW.DoWork, AddressOf clientInitBW_DoWork
            InitBW.WorkerSupportsCancellation = True
            InitBW.RunWorkerAsync()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub clientInitBW_DoWork(sender As Object, e As DoWorkEventArgs)
        Try
            ' _URL is passed as targetIp, followed by _Channel and _Port, which matches
            ' initClientThread's parameter order.
            initClientThread(_URL, _Channel, _Port)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub WebSocketTimer_Tick(sender As Object, e As Timers.ElapsedEventArgs)
        Try
            If Not HoldBackTimer AndAlso Not TimerAlreadyRunning Then
                TimerAlreadyRunning = True
                ' The interval equals 1000 only right after a connection opens, so the first ping
                ' goes out after 1 s and later pings use the slower rate. A reopen sets it back to
                ' 1000, so the switch happens again.
                If WebSocketTimer.Interval = 1000 Then
                    If requestTimeInSeconds Then
                        WebSocketTimer.Interval = 1100
                    Else
                        WebSocketTimer.Interval = 30000
                    End If
                End If
                ' The empty value leaves the value field out of the message and gives each ping a
                ' new GUID callback id.
                SendWebSocket(_pingstring, "", "", "value")
                TimerAlreadyRunning = False
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Sub initClientThread(targetIp As String, Optional targetChannel As String = "router", Optional targetPort As String = "80")
        Try
            webclientThread = New Thread(AddressOf OpenClient)
            webclientThread.IsBackground = False
            webclientThread.Start("ws://" & targetIp & ":" & targetPort & "/" & targetChannel)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub OpenClient(state As Object)
        Try
            ' Waits one second before each attempt, which also paces the reconnect loop started
            ' from WebsocketClient_ConnectionClosed.
            Thread.Sleep(1000)
            Dim url As String
            Dim targetUri As Uri
            ' The previous client is disposed before being replaced on reconnect; disposal errors
            ' are ignored.
            If Not IsNothing(MyClient) Then
                Try
                    MyClient.Dispose()
                Catch ex As Exception
                End Try
            End If
            url = DirectCast(state, String)
            MyClient = New WebSocketClient(True, _logger)
            targetUri = New Uri(url)
            ' Handlers are attached before the open call so events raised during opening reach
            ' this class.
            AddHandler MyClient.TextFrame, AddressOf ReceivedTextframe
            AddHandler MyClient.ConnectionOpened, AddressOf WebsocketClient_ConnectionOpened
            AddHandler MyClient.ConnectionClosed, AddressOf WebsocketClient_ConnectionClosed
            MyClient.OpenBlocking(targetUri, _Network, _IsHost, False, "", "", "*")
        Catch ex As Exception
            LogError(New Exception("After OpenBlocking with error", ex))
        End Try
    End Sub

    ''' <summary>
    ''' Unless the close was manual, a new connection thread starts; the reconnect chain ends only
    ''' when wasManuallyKilled is set.
    ''' </summary>
    Private Sub WebsocketClient_ConnectionClosed(sender As Object, e As EventArgs)
        Try
            LogInfo("WebsocketClient_ConnectionClose")
            If Not IsNothing(WebSocketTimer) Then
                WebSocketTimer.Stop()
            End If
            ConnectionStateOpen = False
            ConnectionStateChangedPost(False)
            If Not wasManuallyKilled Then
                initClientThread(_URL, _Channel, _Port)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is set first so the close handler does not reconnect. CancelAsync only sets
    ''' CancellationPending, which clientInitBW_DoWork does not read.
    ''' </summary>
    Public Sub ManuallyClose()
        Try
            LogInfo("ManuallyClose Called")
            wasManuallyKilled = True
            InitBW.CancelAsync()
            MyClient._tcpClient.Close()
            MyClient.Dispose()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If ManuallyClose ran while this connection was still opening, the new connection is closed
    ''' at once instead of starting pings.
    ''' </summary>
    Private Sub WebsocketClient_ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
        Try
            LogInfo("############## VIEWER MY CONNECTION GOT OPENED ########################")
            ConnectionStateOpen = True
            ConnectionStateChangedPost(True)
            If wasManuallyKilled Then
                ManuallyClose()
            ElseIf WebSocketTimer Is Nothing Then
                ' The timer is created once and reused across reconnects, each time restarting at
                ' 1000 ms.
                WebSocketTimer = New Timers.Timer() With {.Interval = 1000}
                AddHandler WebSocketTimer.Elapsed, AddressOf WebSocketTimer_Tick
                WebSocketTimer.Start()
            Else
                WebSocketTimer.Interval = 1000
                WebSocketTimer.Start()
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns local time as total seconds or minutes counted from DateTime tick zero, so only
    ''' differences between two calls are meaningful. The minutes value also covers the exception
    ''' path.
    ''' </summary>
    Public Function GetTotalXTime() As Double
        Try
            If requestTimeInSeconds Then
                Return TimeSpan.FromTicks(DateTime.Now.Ticks).TotalSeconds
            End If
            Return TimeSpan.FromTicks(DateTime.Now.Ticks).TotalMinutes
        Catch ex As Exception
            LogError(ex)
        End Try
        Return TimeSpan.FromTicks(DateTime.Now.Ticks).TotalMinutes
    End Function

    ''' <summary>
    ''' The callback id is returned on every path, including when MyClient is Nothing and nothing is
    ''' sent. A supplied id is reused; an empty one is replaced by a new GUID.
    ''' </summary>
    Public Function SendWebSocket(method As String, Optional value As String = "", Optional callbackid As String = "", Optional nameforvalue As String = "value") As String
        Try
            ' Only values of 1,000,000 characters or more produce a console line.
            If value.Length >= 1000000 Then
                Console.WriteLine("### " & DateTime.Now.ToString() & " SendWebSocket called ###")
            End If
            Dim message As New JObject()
            If callbackid = "" Then
                callbackid = Guid.NewGuid().ToString()
            End If
            If MyClient Is Nothing Then
                Return callbackid
            End If
            message.Add("m", method)
            message.Add("c_id", callbackid.ToString())
            message.Add("clientID", MyClient.WebSocketServiceID)
            ' An empty value is left out entirely, so the receiver sees no field named by
            ' nameforvalue.
            If value <> "" Then
                message.Add(nameforvalue, value)
            End If
            MyClient.Send(message.ToString(), False)
            message = Nothing
        Catch ex As Exception
            LogError(ex)
        End Try
        Return callbackid
    End Function

    Public Sub LogError(ex As Exception)
        Try
            If Not IsNothing(LogWrapper) Then
                LogWrapper.LogError(ex)
            End If
        Catch exc As Exception
        End Try
    End Sub

    Public Sub LogInfo(ex As String)
        Try
            If Not IsNothing(LogWrapper) Then
                LogWrapper.LogInfo(ex)
            End If
        Catch exc As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This member takes precedence over the Visual Basic IsNothing function inside this class and
    ''' returns True only for a Nothing reference.
    ''' </summary>
    Public Function IsNothing(sender As Object) As Boolean
        Return sender Is Nothing
    End Function

    ''' <summary>
    ''' A missing key makes GetValue return Nothing, so ToString throws. The error is logged and ""
    ''' is returned, as it is for a Nothing myData.
    ''' </summary>
    Public Function TryReadData(myData As JObject, valueToRead As String) As String
        Dim result As String = ""
        Try
            result = myData.GetValue(valueToRead).ToString()
        Catch ex As Exception
            LogError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Clears the target and then copies, so the target ends in the source's order; an error
    ''' partway leaves only the items copied so far.
    ''' </summary>
    Public Sub UpdateMyCollection(Of T)(myTargetCollection As ObservableCollection(Of T), mySourceCollection As ObservableCollection(Of T))
        Try
            myTargetCollection.Clear()
            For Each item As T In mySourceCollection
                myTargetCollection.Add(item)
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends without clearing. Add blocks while a bounded collection is full and throws once the
    ''' collection is marked complete; that exception is logged, and items added before it remain.
    ''' </summary>
    Public Sub UpdateMyCollection(Of T)(myTargetCollection As BlockingCollection(Of T), mySourceCollection As ObservableCollection(Of T))
        Try
            For Each item As T In mySourceCollection
                myTargetCollection.Add(item)
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

End Class
