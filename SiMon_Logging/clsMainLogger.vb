''' <summary>
''' The suite's common logger: writes timestamped info and error lines to the console and/or to a log file
''' per system name (folder "Log" beside the program).
''' </summary>
Public Class clsMainLogger

    ''' <summary>The kind of program that logs; it is written into every line.</summary>
    Public Enum LoggerPlatform
        Wpf
        duckdnsServer
        VB
        NET
    End Enum

    Private ReadOnly _logToConsole As Boolean
    Private ReadOnly _logToFile As Boolean
    Private ReadOnly _system As String
    Private ReadOnly _platform As LoggerPlatform
    Private ReadOnly _withTimestamp As Boolean
    Private ReadOnly _lock As New Object
    Private ReadOnly _logFile As String

    ''' <param name="logToConsole">write each line to the console</param>
    ''' <param name="logToFile">append each line to Log/&lt;system&gt;.log</param>
    ''' <param name="system">name of the logging system, also the file name</param>
    ''' <param name="platform">kind of program that logs</param>
    ''' <param name="withTimestamp">start each line with date and time</param>
    Public Sub New(logToConsole As Boolean, logToFile As Boolean, system As String, platform As LoggerPlatform, withTimestamp As Boolean)
        _logToConsole = logToConsole
        _logToFile = logToFile
        _system = If(String.IsNullOrWhiteSpace(system), "SiMon", system)
        _platform = platform
        _withTimestamp = withTimestamp
        Dim safeName As String = String.Concat(_system.Split(IO.Path.GetInvalidFileNameChars()))
        _logFile = IO.Path.Combine(AppContext.BaseDirectory, "Log", safeName & ".log")
    End Sub

    Public Sub LogInfo(message As String)
        Write("INFO", message)
    End Sub

    Public Sub LogError(ex As Exception)
        If ex Is Nothing Then Return
        Write("ERROR", ex.ToString())
    End Sub

    Private Sub Write(level As String, message As String)
        Dim line As String = $"{If(_withTimestamp, Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " ", "")}[{_platform}] [{_system}] {level}: {message}"
        SyncLock _lock
            Try
                If _logToConsole Then Console.WriteLine(line)
                If _logToFile Then
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(_logFile))
                    IO.File.AppendAllText(_logFile, line & Environment.NewLine)
                End If
            Catch ex As Exception
                ' a log line that cannot be written is dropped; logging must never stop the caller
            End Try
        End SyncLock
    End Sub
End Class
