Imports PelnoVia

Module modLogWrapperDLL
    Const _LoggingSystem = "SiMonDLL"

    '' SiMonLogger.dll allows us to create in our system a logger for our logger systems 
    Dim _CanStoreStartupInfo As Boolean = False
    ''' <summary>
    ''' Holds messages only while _CanStoreStartupInfo is True, between InitStartUpLogging and
    ''' the next GetStartupLogs.
    ''' </summary>
    Private ReadOnly _StartUpInformationCollection As New List(Of clsHostLogMessage)

    'first lets generate a dummy logger
    Private _LogWrapper As clsPushLogger = New clsPushLogger(_LoggingSystem, Nothing, Nothing, True, True)

    ''' <summary>
    '''   initialiases the DLL logger system with the package-in push action and establishes the push system
    '''   this can only be done once during startup of the system where this dll is linked into
    ''' </summary>
    ''' <param name="pushAction">a say to push function which enqueues the data to any of the available websocket server services</param>
    ''' <param name="logConsole"></param>
    ''' <param name="logFile"></param>
    Sub InitialiseLogger(pushAction As Action(Of String), canPushFunc As Func(Of Boolean), Optional logConsole As Boolean = True, Optional logFile As Boolean = True)
        ' Replaces the logger built at module load with Nothing as its push action and push
        ' check. Anything logged before this call goes through that first logger.
        _LogWrapper = New clsPushLogger(_LoggingSystem, pushAction, canPushFunc, logConsole, logFile)

    End Sub

    ''' <summary>
    ''' wrapper function to push the logging to the console/file (ICommonLogging) and the sockets
    ''' </summary>
    ''' <param name="ex"></param>
    ''' <param name="pushToClients"></param>
    Sub LogError(ex As Exception, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogError(ex, pushToClients)

        If storeAsStartupInformation Then

           ' Even with storeAsStartupInformation set, the message is dropped outside the
           ' collection window. Every stored message gets the fixed "[DB]" tag.
           If _CanStoreStartupInfo Then _StartUpInformationCollection.Add(New clsHostLogMessage(ex.ToString, Nothing, "[DB]"))

        End If

    End Sub

    ''' <summary>
    ''' wrapper function to push the logging to the console/file (ICommonLogging) and the sockets
    ''' </summary>
    ''' <param name="info"></param>
    ''' <param name="pushToClients"></param>
    Sub LogInfo(info As String, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogInfo(info, pushToClients)

        If storeAsStartupInformation Then

           If _CanStoreStartupInfo Then _StartUpInformationCollection.Add(New clsHostLogMessage(info, Nothing, "[DB]"))

        End If


    End Sub

    Sub InitStartUpLogging()
        ' Opens the collection window. Calling it again after GetStartupLogs starts a new
        ' window.
        _CanStoreStartupInfo = True
    End Sub

    Function GetStartupLogs() As List(Of clsHostLogMessage)

        ' The window closes before copying, so later log calls no longer add to the list.
        _CanStoreStartupInfo = False
        Dim result As New List(Of clsHostLogMessage)


        ' Any exception is swallowed, and whatever was copied up to that point is returned.
        Try

            ' With nothing stored, an empty list is returned, never Nothing.
            If _StartUpInformationCollection Is Nothing OrElse _StartUpInformationCollection.Count = 0 Then Return result

            result.AddRange(_StartUpInformationCollection)
            ' Cleared after copying, so a second call returns an empty list.
            _StartUpInformationCollection.Clear()

        Catch ex As Exception
        End Try

        Return result

    End Function

End Module
