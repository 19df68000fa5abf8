' Keeps one module-wide logger for the viewer library and sends its error and info messages, and
' any caller that asks for it, to that same instance.
Imports PelnoVia

''' <summary>
''' Definiert ein globales Logging
''' </summary>
Module Logging

  Private _Logger As ILogger = New clsSimpleLogger("SiMonViewerLibrary", True, True)

  Public Function GetGlobalViewerLogger() As ILogger
    Return _Logger
  End Function

  Public Sub LogError(ex As Exception)
    _Logger.LogError(ex)
  End Sub

  Public Sub LogInfo(info As String)
    _Logger.LogInfo(info)
  End Sub


End Module
