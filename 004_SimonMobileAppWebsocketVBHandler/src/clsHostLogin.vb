' Logs a user in to a host over a websocket. The hostname-based TryLogin overloads build a client
' socket, either straight to the host or through a router for remote connections, and hand it to
' the socket-based overloads. Those reset the status, take the cancellation token from the
' options, and block in TryConnect until a connection event, the timeout timer or cancellation
' releases the reset event. EvaluateConnectionResult then turns the flags into success or failure,
' and on success a clsLogin sends the login request. The async overloads run this blocking path on
' the thread pool, and the timer, reset event and flags belong to the instance, so every login on
' one instance uses the same status state.
Imports PelnoVia
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel
Imports System.Security
Imports WebSockets
Imports WebSockets.Events
Imports WebSockets.Common
Imports WebSockets.Client
Imports System.Threading
Imports Newtonsoft.Json

Public Class clsHostLogin
    Inherits RequestHandlerBase
    Implements IHostLogin

    ''' <summary>
    ''' Optional admin credentials, Nothing by default; this class does not read them itself but
    ''' passes them to each clsLogin it creates.
    ''' </summary>
    Private ReadOnly _Adminuser As System.Security.SecureString
    Private ReadOnly _Adminpass As System.Security.SecureString
    ''' <summary>
    ''' Router endpoint, used only for remote connections in GetConnection, where the hostname
    ''' becomes the network name instead of the target address.
    ''' </summary>
    Private ReadOnly _RouterURL As String
    Private ReadOnly _RouterPort As Integer
    ''' <summary>
    ''' Port for direct connections; the hostname overloads pass it to GetConnection, which ignores
    ''' it when isRemote is True.
    ''' </summary>
    Private ReadOnly _HostPort As Integer

    Public Sub New(
                  ByVal routerURL As String,
                  ByVal routerPort As Integer,
                  ByVal hostPort As Integer,
                  Optional ByVal adminuser As System.Security.SecureString = Nothing,
                  Optional ByVal adminpass As System.Security.SecureString = Nothing,
                  Optional ByVal sendMessages As Boolean = False,
                  Optional ByVal timeoutInterval As Integer = 20000,
                  Optional ByVal loggingSystem As String = "SiMonHostLogin")

        ' Timeout, message and logging settings go to the base class, and _TimeoutInterval and
        ' _SendMessages are read back from there when a clsLogin is built.
        MyBase.New(timeoutInterval, sendMessages, loggingSystem)
        _Adminuser = adminuser
        _Adminpass = adminpass
        _RouterURL = routerURL
        _RouterPort = routerPort
        _HostPort = hostPort
    End Sub

    Public Function TryLogin(ByVal hostname As String, ByVal isRemote As Boolean, ByVal username As String, ByVal password As SecureString, Optional ByVal options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
        ' Only builds an unconnected client here; connecting and logging in happen in the socket
        ' overload.
        Dim socket = GetConnection(isRemote, hostname, _HostPort, options)
        If socket Is Nothing Then Return Nothing
        Return TryLogin(socket, username, password, options)
    End Function

    ''' <summary>
    ''' Same as above for a plain-string password; the password type picks which socket overload
    ''' runs.
    ''' </summary>
    Public Function TryLogin(ByVal hostname As String, ByVal isRemote As Boolean, ByVal username As String, ByVal password As String, Optional ByVal options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
        Dim socket = GetConnection(isRemote, hostname, _HostPort, options)
        If socket Is Nothing Then Return Nothing
        Return TryLogin(socket, username, password, options)
    End Function

    Public Function TryLogin(ByVal socket As IWebsocket, ByVal username As String, ByVal password As SecureString, Optional ByVal options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
        'Reset Status variables
        If socket Is Nothing Then Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull, UnsuccessfulHostRequestReason.Unknown)

        ' Status is reset before the token is set, so flags left by an earlier call on this
        ' instance cannot decide this one.
        ResetStatusVariables()

        'Create cancellation token from options
        SetCancellationToken(options)

        'Try to connect
        If Not TryConnect(socket) Then
            ' The socket is closed on every failed connect, including one this class created in
            ' GetConnection.
            socket.ManuallyClose()

            ' Cancellation is checked first so a cancel is reported as Cancelled; a timeout or
            ' missing answer ends as CouldNotConnectSocket.
            If WasOperationCancelled() Then Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotConnectSocket, UnsuccessfulHostRequestReason.Unknown)
        End If

        'Reset Status variables
        ResetStatusVariables()

        'Get Login
        Dim login As New clsLogin(socket, _Adminuser, _Adminpass, _TimeoutInterval, _SendMessages, "SiMonLogin", options)
        ' The login runs in a separate clsLogin with its own logging name, reusing this handler's
        ' timeout, message setting and options; its result is returned unchanged.
        Return login.SendAndWaitForLoginRequest(socket, username, password)
    End Function

    ''' <summary>
    ''' Mirror of the SecureString overload above; only the password type given to clsLogin differs.
    ''' </summary>
    Public Function TryLogin(ByVal socket As IWebsocket, ByVal username As String, ByVal password As String, Optional ByVal options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
        'Reset Status variables
        If socket Is Nothing Then Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull, UnsuccessfulHostRequestReason.Unknown)

        ResetStatusVariables()

        'Create cancellation token from options
        SetCancellationToken(options)

        'Try to connect
        If Not TryConnect(socket) Then
            socket.ManuallyClose()

            If WasOperationCancelled() Then Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotConnectSocket, UnsuccessfulHostRequestReason.Unknown)
        End If

        'Reset Status variables
        ResetStatusVariables()

        'Get Login
        Dim login As New clsLogin(socket, _Adminuser, _Adminpass, _TimeoutInterval, _SendMessages, "SiMonLogin", options)
        Return login.SendAndWaitForLoginRequest(socket, username, password)
    End Function


    ''' <summary>
    ''' This function will assemble a connection info depending on some settings (i.e. if connection is local or remote) and will then use this connection info to build and pass back a socket
    ''' </summary>
    ''' <param name="isRemote"></param>
    ''' <param name="hostname"></param>
    ''' <param name="hostport"></param>
    ''' <returns></returns>
    Private Function GetConnection(ByVal isRemote As Boolean, ByVal hostname As String, Optional ByVal hostport As Integer = 80, Optional ByVal options As clsHostLoginOptions = Nothing) As IWebsocket
        Dim socketParameters As clsWSInitInfo
        ' Without options the router is not forced.
        Dim forceRouter = False
        If options IsNot Nothing Then forceRouter = options.ForceRouter

        ' For a local call the router part of the message is an empty string, so only remote flag,
        ' hostname and port appear; a remote call adds router URL, port and force flag.
        SendMessage(String.Format("Init connection: [remote: {0}]{1}, [hostname: {2}], [port: {3}]", isRemote, If(isRemote, ", [router-url: " & _RouterURL & "], [router-port: " & _RouterPort & "], [force-router: " & forceRouter & "]", ""), hostname, hostport))

        If isRemote Then
            ' Remote: the socket targets the router's "router" channel and names the host through
            ' networkname; hostport plays no part.
            socketParameters = New clsWSInitInfo() With {.isHost = False, .isRemoteConnection = True, .targetIP = _RouterURL, .targetPort = _RouterPort, .targetChannel = "router", .networkname = hostname, .forceRouterConnection = forceRouter}
        Else
            ' Local: the hostname is used directly as the target address with the given port, and
            ' the router settings are ignored.
            socketParameters = New clsWSInitInfo() With {.isHost = False, .isRemoteConnection = False, .targetIP = hostname, .targetPort = hostport}
        End If

        ' The client is only constructed here; InitConnection is called later in TryConnect.
        Return New clsWSClient(socketParameters)
    End Function

    Private Function TryConnect(ByVal socket As IWebsocket) As Boolean
        ' PropertyChanged is watched only when the socket implements INotifyPropertyChanged;
        ' ConnectionStateChanged alone can still end the wait.
        Dim notifier = TryCast(socket, INotifyPropertyChanged)
        Try
            ' Every handler is attached before the timer starts and InitConnection runs, so an
            ' event raised at once by the connect is not missed.
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            If notifier IsNot Nothing Then AddHandler notifier.PropertyChanged, AddressOf SocketPropertyChangedHandler
            AddHandler socket.ConnectionStateChanged, AddressOf SocketConnectionStateChangedHandler

            SendMessage("Trying to connect, waiting for either timeout, cancellation or connection response")
            RestartTimer(_TimeoutTimer, _TimeoutInterval)
            socket.InitConnection()
            ' Blocks until a handler or the timeout path sets the reset event, or the token is
            ' cancelled; an exception thrown here is logged by the Catch, and
            ' EvaluateConnectionResult still decides the outcome.
            _ResetEvent.Wait(_CancellationToken)

        Catch ex As Exception
            LogError(ex)
        Finally
            ' Cleanup runs on every path: the timer stops and each handler is removed, so later
            ' socket or timer events cannot change this instance's flags during the login step or
            ' a later call.
            _TimeoutTimer.Stop()
            RemoveHandler socket.ConnectionStateChanged, AddressOf SocketConnectionStateChangedHandler
            If notifier IsNot Nothing Then RemoveHandler notifier.PropertyChanged, AddressOf SocketPropertyChangedHandler
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
        End Try

        'Check why we left
        Return EvaluateConnectionResult()
    End Function

    Private Function SendAndWaitForHostInfoRequest(ByVal socket As IWebsocket, ByVal hostname As String) As Boolean
        Try
            SendMessage("Trying to fetch host information, waiting for either timeout or connection response")
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler                          'subscribe to elapsed-events of timer
            AddHandler socket.TextReceived, AddressOf WebsocketReceivedHandler                            'Adds handler to Websocket
            RestartTimer(_TimeoutTimer, _TimeoutInterval)                                       'Start timer
            _CurrentCallback = SendHostInfoRequest(socket, hostname)                            'Send request and save callbackid
            _ResetEvent.Wait(_CancellationToken)                                                'Wait for any resets coming from either the websocket, the timer, or the cancellation token
        Catch ex As Exception
            LogError(ex)
        Finally
            _TimeoutTimer.Stop()                                                                'Stops timer
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler       'Removes handler from timer
            RemoveHandler socket.TextReceived, AddressOf WebsocketReceivedHandler         'Removes handler from Websocket
        End Try

        Return EvaluateConnectionResult()
    End Function

    Private Function SendHostInfoRequest(ByVal socket As IWebsocket, ByVal hostname As String) As String
        Try
            Dim request As New JObject                                          'Create request
            Dim callbackid = Guid.NewGuid.ToString                                  'Define new callbackID
            request.Add("m", "gethostendpointinformation")                               'Add method-string
            request.Add("c_id", callbackid)                                    'Add CallbackID
            request.Add("d", hostname)                                          'Add hostname argument
            socket.Send(request.ToString, False)                             'Sends request to host

            Return callbackid
        Catch ex As Exception
            LogError(ex)
        End Try

        Return Nothing
    End Function

    Private Sub SocketPropertyChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        'Check if we had a timeout --> leave right away if we did
        SyncLock _RequestLock
            ' A connection that comes in after the timeout was flagged is ignored, so the result
            ' stays a timeout; the lock keeps this check and the flag updates together.
            If _TimeoutHasHappened Then Exit Sub
            If sender Is Nothing OrElse Not TypeOf sender Is IWebsocket Then Exit Sub

            Dim socket = DirectCast(sender, IWebsocket)
            ' Only ConnectionUsable turning True counts; other property changes, or
            ' ConnectionUsable becoming False, leave the wait running.
            If String.Equals(e.PropertyName, "ConnectionUsable", StringComparison.InvariantCultureIgnoreCase) AndAlso socket.ConnectionUsable Then
                ' The timer is stopped before signalling so it cannot raise a timeout after
                ' success, and the answer flag is set before Set so the woken thread sees it in
                ' EvaluateConnectionResult.
                _TimeoutTimer?.Stop()
                _WebsocketAnswerWasReceived = True
                _ResetEvent.Set()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Second route to the same outcome as SocketPropertyChangedHandler: the wait ends only when
    ''' the socket reports connected and its connection is also usable; a connect that is not yet
    ''' usable is ignored.
    ''' </summary>
    Private Sub SocketConnectionStateChangedHandler(ByVal sender As Object, ByVal isConnected As Boolean)
        'Check if we had a timeout --> leave right away if we did
        SyncLock _RequestLock
            If _TimeoutHasHappened Then Exit Sub
            If sender Is Nothing OrElse Not TypeOf sender Is IWebsocket Then Exit Sub

            Dim socket = DirectCast(sender, IWebsocket)
            If isConnected AndAlso socket.ConnectionUsable Then
                _TimeoutTimer?.Stop()
                _WebsocketAnswerWasReceived = True
                _ResetEvent.Set()
            End If
        End SyncLock
    End Sub

    Private Sub WebsocketReceivedHandler(ByVal sender As Object, ByVal e As TextFrameEventArgs)
        Dim recJson = DirectCast(JsonConvert.DeserializeObject(e.Text), JObject)
        Dim method = recJson.GetValue("m")
        Dim callbackid = recJson.GetValue("c_id")
        Dim content = method.ToString.ToLower
    End Sub

    ''' <summary>
    ''' Sets all variables that can be reset to their default variable - starts the stopwatch and - if wanted - starts the CurrentTimer
    ''' </summary>
    Protected Overrides Sub ResetStatusVariables()
        MyBase.ResetStatusVariables()
    End Sub

    Private Function EvaluateConnectionResult() As Boolean
        ' Checks run in a fixed order, cancellation, then timeout, then missing answer; for
        ' example a cancelled call reads as cancelled even if the timer also fired, and only when
        ' all three pass does the connection count as established.
        If WasOperationCancelled() Then
            SendMessage("Cancelled")
            Return False
        ElseIf _TimeoutHasHappened Then
            SendMessage("Timeout")
            Return False
        ElseIf Not _WebsocketAnswerWasReceived Then
            SendMessage("No answer received")
            Return False
        End If

        SendMessage("Connection response received")
        Return True
    End Function

    Public Async Function TryLoginAsync(ByVal profile As clsUserProfile, ByVal password As String, Optional ByVal options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        ' A profile counts as remote only when its type is Online; any other type connects
        ' directly, using HostIdentifier as the address.
        Return Await TryLoginAsync(profile.HostIdentifier, profile.ProfileType = PelnoVia.UserProfileType.Online, profile.LoginName, password, options)
    End Function

    Public Async Function TryLoginAsync(ByVal profile As clsUserProfile, ByVal password As SecureString, Optional ByVal options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        Return Await TryLoginAsync(profile.HostIdentifier, profile.ProfileType = PelnoVia.UserProfileType.Online, profile.LoginName, password, options)
    End Function

    Public Async Function TryLoginAsync(ByVal hostname As String, ByVal isRemote As Boolean, ByVal username As String, ByVal password As SecureString, Optional ByVal options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        ' TryLogin blocks on the reset event, so it runs on a thread-pool thread;
        ' ConfigureAwait(False) lets the continuation resume without the caller's synchronization
        ' context.
        Return Await Task.Run(Function() TryLogin(hostname, isRemote, username, password, options)).ConfigureAwait(False)
    End Function

    Public Async Function TryLoginAsync(ByVal hostname As String, ByVal isRemote As Boolean, ByVal username As String, ByVal password As String, Optional ByVal options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        ' Same offload for the plain-string password.
        Return Await Task.Run(Function() TryLogin(hostname, isRemote, username, password, options)).ConfigureAwait(False)
    End Function
End Class
