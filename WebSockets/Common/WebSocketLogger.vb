Imports SiMon_Logging

Namespace Common

    ''' <summary>
    ''' Hands the suite's logger to the websocket classes. A logger built with Nothing logs nothing.
    ''' </summary>
    Public Class WebSocketLogger

        Private ReadOnly _logWrapper As clsMainLogger

        Public Sub New(logWrapper As clsMainLogger)
            _logWrapper = logWrapper
        End Sub

        Public Function GetLogWrapper() As clsMainLogger
            Return _logWrapper
        End Function

        Friend Sub LogInfo(info As String)
            _logWrapper?.LogInfo(info)
        End Sub

        Friend Sub LogError(ex As Exception)
            _logWrapper?.LogError(ex)
        End Sub

    End Class

End Namespace
