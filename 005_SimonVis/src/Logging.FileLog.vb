' Log file writes go to the single file named through SetViewerLogFileName, which deletes any
' existing file of that name so a run starts with an empty log. LogToFileInfo and LogToFileError
' append a line only while enableLogging is True and a name has been set. LogInfo, LogError and
' LogDebug do not touch the file: they prefix an optional module name and pass the text to
' WriteinLoginfosX.
Imports System.IO
Imports System.Windows

Partial Module Logging
    'Swicht Flag ob logging stattfinden soll bzw. die entsprechenden Level angezeigt werden sollen. Noch ist der eigentliche Ablaufcode noch nicht auf Loglevel geprüft/umgestellt
    Public Property enableLogging As Boolean = False
    Public Property enableLoggingInfo As Boolean = False
    Public Property enableLoggingDebug As Boolean = False

    'At the moment no locking mechanism is required. Only in conjunction with IO-Operations Locking would be needed
    Private _ViewerLogFileName As String

    ''' <summary>
    ''' The name is stored before the delete, so it stays set even when the delete fails and the
    ''' exception is swallowed.
    ''' </summary>
    Public Sub SetViewerLogFileName(logfileName As String)
        _ViewerLogFileName = logfileName
        Try
            If My.Computer.FileSystem.FileExists(_ViewerLogFileName) = True Then
                'Add File Override
                My.Computer.FileSystem.DeleteFile(_ViewerLogFileName)
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Failures are never reported to the caller; a False from _LogToFile only ends the Sub.
    ''' </summary>
    Public Sub LogToFileInfo(text As String)
        If enableLogging Then
            If Not _LogToFile(text) Then Exit Sub
        End If
    End Sub
    Public Sub LogToFileError(text As String)
        If enableLogging Then
            If Not _LogToFile(text) Then Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Returns False without writing when no name is set or the append throws; WriteAllText with
    ''' append True creates the file if it is missing.
    ''' </summary>
    Private Function _LogToFile(text As String) As Boolean
        If String.IsNullOrEmpty(_ViewerLogFileName) Then Return False
        Try
            My.Computer.FileSystem.WriteAllText(_ViewerLogFileName, text & vbCrLf, True)
        Catch
            Return False
        End Try
        Return True
    End Function
    Public Sub LogInfo(ByVal text As String, Optional modulename As String = Nothing)

        ' With modulename "Net" and text "down" the message becomes "Net: down".
        If modulename Is Nothing Then
            WriteinLoginfosX(text)
        Else
            WriteinLoginfosX($"{modulename}: " & text)
        End If
    End Sub

    Public Sub LogError(ByVal text As String, Optional modulename As String = Nothing)

        If modulename Is Nothing Then
            WriteinLoginfosX(text)
        Else
            WriteinLoginfosX($"{modulename}: " & text)
        End If

    End Sub

    Public Sub LogDebug(ByVal text As String, Optional modulename As String = Nothing)

        If modulename Is Nothing Then
            WriteinLoginfosX(text)
        Else
            WriteinLoginfosX($"{modulename}: " & text)
        End If

    End Sub

    Private Sub WriteinLoginfosX(ByVal message As String)
    End Sub
End Module
