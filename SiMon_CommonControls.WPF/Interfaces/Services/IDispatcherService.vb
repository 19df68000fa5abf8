Namespace Interfaces.Services

    ''' <summary>
    ''' Runs work on the UI thread (005's clsCache changes its host log collection through it).
    ''' </summary>
    Public Interface IDispatcherService
        Sub Invoke(action As Action)
    End Interface

End Namespace
