' Wraps a clsMainLogger for console and file logging, and can also forward formatted messages to
' clients through a caller-supplied push action. Each push is gated by the caller's can-push
' function unless forcePush is set, and is optionally prefixed with the local time. Info, error
' and custom pushes share the shape time, tag, text and differ only in the tag.
Imports SiMon_Logging
Imports SiMon_Logging.clsMainLogger

Public Class clsPushLogger
    Public Sub New(loggingSystem As String, pushAction As Action(Of String), canPushFunc As Func(Of Boolean), Optional logConsole As Boolean = True, Optional logFile As Boolean = True)
        ' If either delegate is Nothing, both fall back to the shared defaults: a push that does
        ' nothing and a check that returns False. A half-supplied pair therefore never pushes, and
        ' even forcePush then only calls the no-op.
        _Logger = New clsMainLogger(logConsole, logFile, loggingSystem, LoggerPlatform.Wpf, True)
        If (pushAction Is Nothing OrElse canPushFunc Is Nothing) Then
            _PushAction = DefaultEmptyPushAction
            _CanPushFunction = DefaultEmptyCanPushFunction
        Else
            _PushAction = pushAction
            _CanPushFunction = canPushFunc
        End If
    End Sub

    ''' <summary>
    ''' The log write happens first and unconditionally. pushToClients only adds a push, which
    ''' CanPush may still suppress.
    ''' </summary>
    Public Sub LogInfo(info As String, Optional pushToClients As Boolean = False)
        _Logger.LogInfo(info)
        If (pushToClients) Then
            PushLogInfo(info)
        End If
    End Sub

    Public Sub LogInfoAndPush(info As String)
        LogInfo(info, True)
    End Sub

    ''' <summary>
    ''' With the default flags the result looks like "[09:05:03.042]: [INF] Started", because the
    ''' time format wraps itself in brackets. When forcePush is True, OrElse short-circuits and
    ''' CanPush is not evaluated.
    ''' </summary>
    Public Sub PushLogInfo(info As String, Optional prependDateString As Boolean = True, Optional forcePush As Boolean = False)
        If (forcePush OrElse CanPush()) Then
            Dim pushString As String = $"{"[INF]"} {info}"
            If (prependDateString) Then
                pushString = GetFormattedTime() & ": " & pushString
            End If
            _PushAction.Invoke(pushString)
        End If
    End Sub

    Public Sub LogError(ex As Exception, Optional pushToClients As Boolean = False)
        _Logger.LogError(ex)
        If (pushToClients) Then
            PushLogError(ex)
        End If
    End Sub

    Public Sub LogErrorAndPush(ex As Exception)
        LogError(ex, True)
    End Sub

    Public Sub PushLogError(ex As Exception, Optional prependDateString As Boolean = True, Optional forcePush As Boolean = False)
        If (forcePush OrElse CanPush()) Then
            ' Interpolating the exception uses its ToString, so the pushed text carries the type,
            ' message and stack trace rather than only the message.
            Dim pushString As String = $"{"[ERR]"} {ex}"
            If (prependDateString) Then
                pushString = $"{GetFormattedTime()}: " & pushString
            End If
            _PushAction.Invoke(pushString)
        End If
    End Sub

    Public Sub PushLogCustom(info As String, Optional prependDateString As Boolean = True, Optional forcePush As Boolean = False, Optional messageIdentifier As String = "[???]")
        If (forcePush OrElse CanPush()) Then
            ' A Nothing identifier becomes an empty string, which leaves a leading space before
            ' the text; the default tag is "[???]".
            Dim idString = If(messageIdentifier, "")
            Dim pushString As String = $"{idString} {info}"
            If (prependDateString) Then
                pushString = GetFormattedTime() & ": " & pushString
            End If
            _PushAction.Invoke(pushString)
        End If
    End Sub

    Private ReadOnly _Logger As clsMainLogger
    Private ReadOnly _PushAction As Action(Of String)
    Private ReadOnly _CanPushFunction As Func(Of Boolean)

    Private Function CanPush() As Boolean
        Return _CanPushFunction.Invoke()
    End Function

    Private Function GetFormattedTime() As String
        ' Local time of day to the millisecond, with no date part.
        Return DateTime.Now.ToString("[HH:mm:ss.fff]")
    End Function

    ''' <summary>
    ''' Shared fallbacks used by the constructor; with them in place, no message ever leaves this
    ''' class.
    ''' </summary>
    Public Shared ReadOnly DefaultEmptyPushAction As Action(Of String) = Sub(x)
                                                                          End Sub
    Public Shared ReadOnly DefaultEmptyCanPushFunction As Func(Of Boolean) = Function()
                                                                                 Return False
                                                                             End Function
End Class
