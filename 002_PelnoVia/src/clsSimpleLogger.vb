Option Explicit On
Option Strict On

Imports SiMon_Logging

''' <summary>
''' Adapts clsMainLogger to ILogger. Platform and the last flag are fixed here; only system name and
''' targets vary.
''' </summary>
Public Class clsSimpleLogger
    Implements ILogger

    ' Das Feld, das unser Logging-Framework enthält ...
    Private ReadOnly _Logger As SiMon_Logging.clsMainLogger

    ' Konstruktor: Übergib hier die gewünschten Parameter,
    ' standardmäßig lokale Konsole und Datei, Testumgebung
    Public Sub New(loggingSystem As String, Optional logConsole As Boolean = True, Optional logFile As Boolean = True)
        ' Hier sind folgende Default-Werte eingetragen
        ' Logger-Plattform: Testserver
        ' Logger-Typ: lokale Konsole und Datei
        _Logger = New SiMon_Logging.clsMainLogger(logConsole, logFile, loggingSystem, clsMainLogger.LoggerPlatform.duckdnsServer, True)
    End Sub

    Public Sub LogInfo(msg As String) Implements ILogger.LogInfo
        _Logger?.LogInfo(msg)
    End Sub

    ''' <summary>
    ''' Passes the exception object through unchanged, with no extra message text.
    ''' </summary>
    Public Sub LogError(ex As Exception) Implements ILogger.LogError
        _Logger?.LogError(ex)
    End Sub

    ' LogDebug je nach Bedarf dazunehmen oder weglassen
    Public Sub LogDebug(msg As String) Implements ILogger.LogDebug
    End Sub
End Class
