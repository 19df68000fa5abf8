' Sends one init request over a websocket and blocks until a matching reply arrives, the timeout
' timer fires, or the token is cancelled. The constructor turns the enum into its description
' string, which is both the outgoing message and the value replies must carry in their "m" field.
' SendAndWaitForInitRequest attaches the timer and socket handlers, starts the timer, sends, then
' waits on a ManualResetEventSlim. Whichever handler first takes _RequestLock records its outcome
' and releases the wait. The Finally block then stops the timer and detaches both handlers.
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Timers
Imports PelnoVia
Imports System.Threading.Tasks

Public Class clsInitRequest
    Implements IInitRequest

    Private ReadOnly _Socket As IWebsocket
    Private ReadOnly _RequestEnumValue As clsCacheBase.WebsocketMessageType
    Private ReadOnly _RequestString As String
    Private ReadOnly _Progress As IProgress(Of String)
    Private ReadOnly _Logger As ILogger
    Private ReadOnly _Token As CancellationToken
    Private ReadOnly _ResetEvent As New ManualResetEventSlim
    Private ReadOnly _RequestLock As New Object
    Private _TimeoutTimer As New Timers.Timer
    Private _TimeoutInterval As Integer
    Private _TimeoutHasHappened As Boolean
    Private _WebsocketAnswerWasReceived As Boolean
    Private _WebsocketAnswerItem As JObject
    Private _WebsocketAnswerText As String

    Public Sub New(socket As IWebsocket, initRequest As clsCacheBase.WebsocketMessageType, token As CancellationToken, Optional progress As IProgress(Of String) = Nothing, Optional timeoutIntervalInMS As Integer = 10000)
        _Token = token
        _Socket = socket
        _RequestEnumValue = initRequest
        _RequestString = initRequest.GetEnumDescription()
        _Progress = progress
        ' A zero or negative timeout becomes Integer.MaxValue milliseconds, about 24.8 days, so
        ' passing 0 in practice disables the timeout.
        _TimeoutInterval = If(timeoutIntervalInMS <= 0, Integer.MaxValue, timeoutIntervalInMS)
        _Logger = New clsSimpleLogger("SiMonInitRequest", True, True)
    End Sub
    Public Function SendAndWaitForInitRequest() As clsInitRequestResultArgs Implements IInitRequest.SendAndWaitForInitRequest
        Try
            SendMessage("Trying send init request and waiting for answer")

            ' Both handlers are attached before the send, so a reply that arrives straight after
            ' SendWebSocket is still seen.
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler _Socket.TextReceived, AddressOf WebsocketReceivedHandler
            RestartTimer(_TimeoutTimer, _TimeoutInterval)

            Dim additionalValues = New Dictionary(Of String, String) From {
            {"version", 1.ToString}
        }
            _Socket.SendWebSocket(_RequestString, "", "", "value", additionalValues)
            SendMessage("Before wait")

            ' If the token is cancelled during the wait, Wait throws OperationCanceledException;
            ' the Catch logs it and the method returns Unknown.
            _ResetEvent.Wait(_Token)
            SendMessage("After wait")

            ' Outcomes are checked in a fixed order: cancellation first, then timeout, then a
            ' missing answer, then success.
            If _Token.IsCancellationRequested Then
                SendMessage("Cancelled")
                Return New clsInitRequestResultArgs(clsInitRequestResultArgs.UnsuccessfulInitRequestReason.Cancelled)
            End If

            If _TimeoutHasHappened Then
                SendMessage("Timeout")
                Return New clsInitRequestResultArgs(clsInitRequestResultArgs.UnsuccessfulInitRequestReason.Timeout)
            End If
            If Not _WebsocketAnswerWasReceived Then
                SendMessage("No answer received")
                Return New clsInitRequestResultArgs(clsInitRequestResultArgs.UnsuccessfulInitRequestReason.NoPayload)
            End If
            If _WebsocketAnswerWasReceived AndAlso _WebsocketAnswerItem IsNot Nothing Then
                SendMessage("Init successful")
                Return New clsInitRequestResultArgs(_WebsocketAnswerText, _WebsocketAnswerItem)
            End If
        Catch ex As Exception
            LogError(ex)
        Finally
            ' Finally runs on every return path, so the handlers never outlive this call, whatever
            ' the result.
            _TimeoutTimer?.Stop()
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            RemoveHandler _Socket.TextReceived, AddressOf WebsocketReceivedHandler
        End Try
        Return New clsInitRequestResultArgs(clsInitRequestResultArgs.UnsuccessfulInitRequestReason.Unknown)
    End Function
    ''' <summary>
    ''' The unlocked check is a cheap early exit. The recheck under the lock decides the race with
    ''' WebsocketReceivedHandler, so only one of timeout or answer is ever recorded.
    ''' </summary>
    Private Sub TimeoutTimerElapsedHandler(sender As Object, e As ElapsedEventArgs)
        If Not _WebsocketAnswerWasReceived Then
            SyncLock _RequestLock
                If _WebsocketAnswerWasReceived Then Return
                If _Token.IsCancellationRequested Then Return
                _TimeoutHasHappened = True
                _ResetEvent.Set()
                _TimeoutTimer?.Stop()
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Frames whose "m" value is missing or differs from the request string, ignoring case, are
    ''' dropped. The wait and the timer continue until a matching frame or the timeout.
    ''' </summary>
    Private Sub WebsocketReceivedHandler(sender As Object, e As WebSockets.Events.TextFrameEventArgs)
        Dim aText As String = DirectCast(e, WebSockets.Events.TextFrameEventArgs).Text
        Dim aResult As JObject = JsonConvert.DeserializeObject(aText)
        Dim aMessageValue = aResult.GetValue("m")
        If aMessageValue Is Nothing Then
            Exit Sub
        End If
        Dim aMessage As String = aMessageValue.ToString
        Dim aClientId = aResult.GetValue("c_id")
        If Not String.Equals(aMessage, _RequestString, StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        'Timeout has occured -> exit sub
        If _TimeoutHasHappened Then Exit Sub

        ' Once timeout or cancellation has won, a late matching reply is discarded, and the
        ' waiting method sees the earlier outcome.
        SyncLock _RequestLock
            If _TimeoutHasHappened Then Return
            If _Token.IsCancellationRequested Then Return
            _WebsocketAnswerText = aText
            _WebsocketAnswerItem = aResult
            _WebsocketAnswerWasReceived = True
            _ResetEvent.Set()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Clears the outcome flags and the stored reply and unsignals the event, so a later wait would
    ''' block again.
    ''' </summary>
    Private Sub ResetStatusVariables()
        _TimeoutHasHappened = False
        _WebsocketAnswerWasReceived = False
        _WebsocketAnswerItem = Nothing
        _ResetEvent.Reset()
    End Sub
    ''' <summary>
    ''' Stopping before setting Interval makes the countdown start again from the full interval
    ''' rather than continuing an earlier one.
    ''' </summary>
    Private Sub RestartTimer(timer As Timers.Timer, interval As Integer)
        If timer Is Nothing Then Exit Sub
        timer.Stop()
        timer.Interval = interval
        timer.Start()
    End Sub
    Public Event StatusMessage(sender As Object, message As String)

    Private Sub SendMessage(message As String)
        Dim aNow = Date.Now
        Dim aDate = String.Format("[{0:HH:mm:ss.fff}]", aNow)
        Dim aFullMessage As String = String.Format("{0} {1}", aDate, message)
        RaiseStatusMessage(aFullMessage)
    End Sub
    Private Sub RaiseStatusMessage(message As String)
        If _Progress IsNot Nothing Then
            _Progress.Report(message)
        End If
        ' The event is raised whether or not an IProgress was supplied.
        RaiseEvent StatusMessage(Me, message)
    End Sub
    Public Sub LogError(ex As Exception)
        _Logger?.LogError(ex)
    End Sub
    Public Sub LogInfo(info As String)
        _Logger?.LogInfo(info)
    End Sub


    Public Async Function SendAndWaitForInitRequestAsync() As Task(Of clsInitRequestResultArgs) Implements IInitRequest.SendAndWaitForInitRequestAsync
        ' The blocking method runs on a thread-pool thread. If the token is already cancelled,
        ' Task.Run never starts it, and the Await throws instead.
        Return Await Task.Run(Function() SendAndWaitForInitRequest(), _Token)
    End Function
End Class
