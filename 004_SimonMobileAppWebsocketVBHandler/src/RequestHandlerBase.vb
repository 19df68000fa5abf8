' Provides shared plumbing for request handlers that wait for a websocket answer under a timeout,
' with optional cancellation. A waiting thread blocks on _ResetEvent. TimeoutTimerElapsedHandler
' sets it when the timeout wins, checking _WebsocketAnswerWasReceived and the cancellation token
' under _RequestLock. ResetStatusVariables must run before each new request so that flags and the
' event start cleared. Status text is timestamped and raised as an event only when sendMessages
' was true at construction.
Imports System.Threading
Imports System.Timers
Imports PelnoVia

Public MustInherit Class RequestHandlerBase
    Implements IRequestHandler
    Protected ReadOnly _LogWrapper As ILogger
    Protected ReadOnly _ResetEvent As ManualResetEventSlim
    Protected ReadOnly _RequestLock As New Object
    Protected _SendMessages As Boolean
    Protected _TimeoutTimer As New Timers.Timer
    Protected _TimeoutInterval As Integer
    Protected _CanCancel As Boolean
    Protected _CancellationToken As CancellationToken = Nothing

    Protected _WebsocketAnswerWasReceived As Boolean
    Protected _TimeoutHasHappened As Boolean
    Protected _CurrentCallback As String

    ''' <summary>
    ''' Clears every per-request flag and unsignals the event, so a thread waiting on _ResetEvent
    ''' blocks again until the next answer or timeout.
    ''' </summary>
    Protected Overridable Sub ResetStatusVariables()
        _WebsocketAnswerWasReceived = False
        _TimeoutHasHappened = False
        _CurrentCallback = Nothing
        _CanCancel = False
        _CancellationToken = Nothing
        _ResetEvent.Reset()
    End Sub

    Public Event StatusMessage(sender As Object, message As String) Implements IRequestHandler.StatusMessage

    Public Sub New(timeoutInterval As Integer, sendMessages As Boolean, loggingSystem As String)

        _ResetEvent = New ManualResetEventSlim()
        _LogWrapper = New clsSimpleLogger(loggingSystem, True, True)
        _TimeoutInterval = timeoutInterval
        _SendMessages = sendMessages

    End Sub

    ''' <summary>
    ''' The lock pairs this check with the code that records an answer, so only one of them wins. A
    ''' timeout is recorded only when no answer has arrived and the operation was not cancelled;
    ''' setting the event then wakes the waiting thread.
    ''' </summary>
    Protected Sub TimeoutTimerElapsedHandler(sender As Object, e As ElapsedEventArgs)
        SyncLock _RequestLock
            If _WebsocketAnswerWasReceived Then
                'The answer came shortly before the timeout elapsed. Nothing to do here.
                Return
            End If
            If WasOperationCancelled() Then
                Return
            End If
            _TimeoutHasHappened = True
            _ResetEvent.Set()
            _TimeoutTimer?.Stop()
        End SyncLock
    End Sub

    Protected Sub RestartTimer()
        If _TimeoutTimer IsNot Nothing Then
            RestartTimer(_TimeoutTimer, _TimeoutInterval)
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped before Interval changes so the countdown starts fresh at Start. With
    ''' interval 5000, Elapsed fires about 5 s after this call.
    ''' </summary>
    Protected Sub RestartTimer(timer As Timers.Timer, interval As Integer)
        If timer IsNot Nothing Then
            timer.Stop()
            timer.Interval = interval
            timer.Start()
        End If
    End Sub

    Protected Sub SetCancellationToken(options As clsHostLoginOptions)
        If options IsNot Nothing AndAlso options.IsCancellationAllowed Then
            Dim token As CancellationToken = options.CancellationToken
            SetCancellationToken(token)
        End If
    End Sub

    Protected Sub SetCancellationToken(token As CancellationToken)
        _CanCancel = True
        _CancellationToken = token
    End Sub

    ''' <summary>
    ''' Until a token is set, _CanCancel is False and this returns False, so a default token is
    ''' never consulted.
    ''' </summary>
    Protected Function WasOperationCancelled() As Boolean
        If _CanCancel Then
            Return _CancellationToken.IsCancellationRequested
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The timestamp is local time, for example "[14:05:09.123] Connecting".
    ''' </summary>
    Protected Sub SendMessage(message As String)
        Dim time = DateTime.Now
        Dim timetext = String.Format("[{0:HH:mm:ss.fff}]", time)
        Dim text = String.Format("{0} {1}", timetext, message)
        RaiseStatusMessage(text)
    End Sub

    Protected Sub RaiseStatusMessage(message As String)
        If _SendMessages Then
            RaiseEvent StatusMessage(Me, message)
        End If
    End Sub

    Protected Sub LogError(ex As Exception)
        _LogWrapper?.LogError(ex)
    End Sub

    Protected Sub LogInfo(info As String)
        _LogWrapper?.LogInfo(info)
    End Sub

End Class
