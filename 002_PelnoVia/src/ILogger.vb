''' <summary>
''' Logging sink for info and debug messages and for exceptions as errors.
''' </summary>
Public Interface ILogger

    Sub LogInfo(msg As String)

    Sub LogError(ex As Exception)

    Sub LogDebug(msg As String)

End Interface
