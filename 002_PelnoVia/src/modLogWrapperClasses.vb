''' <summary>
''' Forwards error and info logging to one shared clsPushLogger, which has no push action or push
''' check until InitialiseLogger replaces it with a logger that can push to clients.
''' </summary>
Friend Module modLogWrapperClasses

    Private Const _SystemName As String = "PelnoVia"

    Private _LogWrapper As New clsPushLogger(_SystemName, Nothing, Nothing, True, True)

    Sub InitialiseLogger(pushAction As Action(Of String), canPushFunc As Func(Of Boolean), Optional logConsole As Boolean = True, Optional logFile As Boolean = True)
        _LogWrapper = New clsPushLogger(_SystemName, pushAction, canPushFunc, logConsole, logFile)
    End Sub


    Sub LogError(ex As Exception, Optional pushToClients As Boolean = True)
        _LogWrapper.LogError(ex, pushToClients)
    End Sub

    Sub LogInfo(info As String, Optional pushToClients As Boolean = True)
        _LogWrapper.LogInfo(info, pushToClients)
    End Sub


End Module
