Imports System.Threading
Imports PelnoVia
Imports System.Timers
Imports System.Threading.Tasks
Imports System.ComponentModel

''' <summary>
''' Base class for websocket sender
''' </summary>
Public MustInherit Class clsWebsocketSenderBase
    Implements IWebsocketSender

    Protected ReadOnly _Cache As clsCacheBase
    Protected ReadOnly _Socket As IWebsocket
    Protected ReadOnly _Logger As ILogger

    Protected MustOverride Function GetInitRequest() As clsCacheBase.WebsocketMessageType

    Public Sub New(ByVal cache As clsCacheBase,
                   socket As IWebsocket,
                   Optional ByVal logger As ILogger = Nothing)
        _Logger = logger
        _Cache = cache
        _Socket = socket
    End Sub
    ''' <summary>
    ''' Method for creating request and sending it via Websocket
    ''' </summary>
    ''' <param name="request">Request to send</param>
    ''' <param name="value">Additional value to send via websocket</param>
    ''' <param name="callBackID">Additional callbackid if the response handler wants to be getting additional informations</param>
    ''' <param name="nameForValue">Overwrites the normal value name. Standard value name is value</param>
    ''' <param name="paramKeyValues">Parameter object as key value pair for additiona parameter in the request</param>
    Public Sub SendWebsocketRequest(ByVal request As clsCacheBase.WebsocketMessageType,
                                    Optional ByVal value As String = "",
                                    Optional ByVal callBackID As String = "",
                                    Optional ByVal nameForValue As String = "value",
                                    Optional ByVal paramKeyValues As Dictionary(Of String, String) = Nothing) Implements IWebsocketSender.SendWebsocketRequest
        ' If the enum value has a blank description, nothing is sent and no error is raised.
        Dim method As String = request.GetEnumDescription
        If String.IsNullOrWhiteSpace(method) = False Then
            SendWebsocketRequest(method, value, callBackID, nameForValue, paramKeyValues)
        End If
    End Sub
    ''' <summary>
    ''' Method for creating request and sending it via Websocket
    ''' </summary>
    ''' <param name="method">Request method to send</param>
    ''' <param name="value">Additional value to send via websocket</param>
    ''' <param name="callbackid">Additional callbackid if the response handler wants to be getting additional informations</param>
    ''' <param name="nameforvalue">Overwrites the normal value name. Standard value name is value</param>
    ''' <param name="paramKeyValues">Parameter object as key value pair for additiona parameter in the request</param>
    ''' <returns>The used callbackid</returns>
    Public Function SendWebsocketRequest(ByVal method As String,
                                         Optional ByVal value As String = "",
                                        Optional ByVal callbackid As String = "",
                                        Optional ByVal nameforvalue As String = "value",
                                        Optional ByVal paramKeyValues As Dictionary(Of String, String) = Nothing) As String Implements IWebsocketSender.SendWebsocketRequest
        ' An empty callback id gets a new GUID in SendWebSocket; that id is returned.
        Return _Socket.SendWebSocket(method, value, callbackid, nameforvalue, paramKeyValues)
    End Function
    ''' <summary>
    ''' Task to Send a login request via websocket. Waits for the answer until timeout
    ''' </summary>
    ''' <param name="Username">Username to be checked</param>
    ''' <param name="Password">Password to be checked</param>
    ''' <param name="Token">CancellationToken for signaling, that the task should end</param>
    ''' <param name="waitingInterval">Interval in sec how long the task may dure</param>
    ''' <returns>Returns True if the connection login was successful</returns>
    Public Function CheckLoginDataAndWaitForAnswer(ByVal username As String,
                                                            ByVal password As String,
                                                            ByVal token As CancellationToken,
                                                            Optional ByVal waitingInterval As Integer = 10) As Boolean Implements IWebsocketSender.CheckLoginDataAndWaitForAnswer
        ' Blank credentials fail without any request being sent.
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
            Return False
        End If

        ' Seconds are converted to milliseconds, e.g. the default 10 becomes 10000. clsLogin
        ' receives the shared AdminUser and AdminPass, while the credentials being checked go to
        ' SendAndWaitForLoginRequest.
        Return CType(New clsLogin(_Socket,
                            clsCacheBase.AdminUser,
                            clsCacheBase.AdminPass,
                            waitingInterval * 1000,
                            False,
                            "ViewerLogin",
                            Nothing), ILogin).SendAndWaitForLoginRequest(username, password).WasSuccessful
    End Function
    ''' <summary>
    ''' Task for requesting image binares trough the websocket
    ''' </summary>
    ''' <param name="images">List of images, whoch should be loaded</param>
    ''' <param name="token">CancellationToken for signaling, that the task should end</param>
    ''' <param name="waitingInterval">Interval in sec. how long the task should be dures</param>
    ''' <param name="progress">Returns the progress as string</param>
    ''' <returns>True if the binaries are loaded</returns>
    Public Function RequestImageBinariesAndWaitForAnswer(ByVal images As List(Of clsBilder),
                                                         ByVal token As CancellationToken,
                                                         Optional ByVal waitingInterval As Integer = 120,
                                                         Optional ByVal progress As IProgress(Of String) = Nothing) As Boolean Implements IWebsocketSender.RequestImageBinariesAndWaitForAnswer

        Dim os As New Object
        ' A null or empty list fails before anything is registered, so nothing needs cleanup.
        If images Is Nothing OrElse
            images.Count = 0 Then
            Return False
        End If
        Dim cb As New clsCallBackHandler
        Dim CallBackID As String = cb.CallBackID
        ' The callback is registered under its id before sending, so the handler for the answer
        ' can find it and set ReturnValue. It is removed again in the Finally.
        _Cache.CachedCallBacks.TryAdd(CallBackID, cb)
        Dim manualReset As New ManualResetEventSlim
        Dim wasSuccessful As Boolean = False
        Dim TokenSignaled As Boolean = False

        ' The timeout is checked only once per 1000 ms tick, so the wait can run up to about one
        ' second past the deadline. For example, 120 s gives a result after 120 to about 121 s.
        Dim aTimer As New System.Timers.Timer(1000)
        ' The deadline is fixed here, before the handlers are attached and the request is sent, so
        ' sending time counts toward the timeout.
        Dim WaitUntil As DateTime = DateTime.Now.AddSeconds(waitingInterval)

        Dim PropertyEventHandler As PropertyChangedEventHandler =
            Sub(sender, args)
                ' TokenSignaled is set only by the timeout. An answer arriving after that is
                ' ignored, so it can neither mark success nor fill binaries once the wait has
                ' ended.
                SyncLock os
                    If TokenSignaled = True Then Exit Sub
                    Select Case args.PropertyName
                        Case "ReturnValue"
                            ' On cancellation the wait is released but wasSuccessful stays False.
                            If token.IsCancellationRequested Then
                                progress?.Report("Received answer, but operation was cancelled")
                                manualReset.Set()
                                Exit Sub
                            End If
                            progress?.Report("Received answer")
                            ' This is set before the type check below, so an answer that is Nothing or
                            ' not a List(Of clsBilder) still returns True without copying any
                            ' binaries.
                            wasSuccessful = True
                            Try
                                Dim workingobject As Object = cb.ReturnValue
                                If workingobject Is Nothing OrElse TypeOf workingobject IsNot List(Of clsBilder) Then
                                    Exit Sub
                                End If
                                Dim bilderlist As List(Of clsBilder) = workingobject
                                For Each bild In bilderlist
                                    ' Returned images are matched by ID. Unknown IDs are skipped, and
                                    ' if images holds duplicate IDs only the first match gets the
                                    ' binary.
                                    Dim curbild As clsBilder = (From x As clsBilder In images
                                                                Where x.ID = bild.ID).FirstOrDefault
                                    If curbild IsNot Nothing Then
                                        curbild.Binary = bild.Binary
                                    End If
                                Next
                            Finally
                                ' The wait is released even when the answer is rejected or copying
                                ' throws.
                                manualReset.Set()
                            End Try
                    End Select
                End SyncLock
            End Sub

        Dim TimerEventHandler As ElapsedEventHandler = _
            Sub(sender, e)
                ' Once the answer has arrived, timer ticks do nothing.
                SyncLock os
                    If wasSuccessful Then Exit Sub
                    If token.IsCancellationRequested Then
                        progress?.Report("Operation has been cancelled")
                        manualReset.Set()
                        Exit Sub
                    End If
                    If e.SignalTime >= WaitUntil Then
                        TokenSignaled = True
                        progress?.Report("Operation timed out")
                        manualReset.Set()
                    End If
                End SyncLock
            End Sub

        Try
            AddHandler aTimer.Elapsed, TimerEventHandler
            AddHandler cb.PropertyChanged, PropertyEventHandler
            ' IDs are joined with "|", e.g. IDs 3, 7 and 12 become "3|7|12".
            Dim strValue = String.Join("|", images.Select(Function(x)
                                                              Return x.ID
                                                          End Function))
            ' Sending happens only after both handlers are attached, so a fast answer cannot be
            ' missed.
            SendWebsocketRequest(clsCacheBase.WebsocketMessageType.viewerrequestimagebinaries, strValue, CallBackID)
            aTimer.Start()
            ' Wait(token) throws OperationCanceledException if the token is cancelled before the
            ' event is set, so cancellation usually ends in an exception rather than a False
            ' result. The Finally still detaches both handlers and removes the callback.
            manualReset.Wait(token)
            ' Reaching here with neither flag set means a cancellation released the wait.
            If TokenSignaled = False AndAlso wasSuccessful = False Then progress?.Report("Operation has been cancelled")
        Finally
            aTimer.Stop()
            RemoveHandler aTimer.Elapsed, TimerEventHandler
            RemoveHandler cb.PropertyChanged, PropertyEventHandler
            ' Finished requests do not stay in the shared callback cache.
            _Cache.CachedCallBacks.TryRemove(CallBackID, Nothing)
        End Try

        Return wasSuccessful
    End Function
    ''' <summary>
    ''' Convert a double value to the needed websocket format and sends the datakonfig to the server
    ''' </summary>
    ''' <param name="datakonfigSname">Serverside name of the datakonfig</param>
    ''' <param name="value">Value as double</param>
    ''' <param name="timestamp">Timestamp as string</param>
    Public Sub PostDKToWebsocket(ByVal datakonfigSname As String, ByVal value As Double, Optional ByVal timestamp As String = "") Implements IWebsocketSender.PostDKToWebsocket
        Dim val As String = value.ToWebsocketString()
        PostDKToWebsocket(datakonfigSname, val, timestamp)
    End Sub
    ''' <summary>
    ''' Convert a double value to the needed websocket format and sends the datakonfig to the server
    ''' </summary>
    ''' <param name="dk">Datakonfig</param>
    ''' <param name="value">Value as double</param>
    ''' <param name="timestamp">Timestamp as string</param>
    Public Sub PostDKToWebsocket(ByVal dk As clsDataKonfig, ByVal value As Double, Optional ByVal timestamp As String = "") Implements IWebsocketSender.PostDKToWebsocket
        Dim val As String = value.ToWebsocketString()
        PostDKToWebsocket(dk, val, timestamp)
    End Sub
    ''' <summary>
    ''' Sends the datakonfig to the server
    ''' </summary>
    ''' <param name="datakonfigSname">Serverside name of the datakonfig</param>
    ''' <param name="value">Value as string</param>
    ''' <param name="timestamp">Timestamp as string</param>
    Public Sub PostDKToWebsocket(ByVal datakonfigSname As String, ByVal value As String, Optional ByVal timestamp As String = "") Implements IWebsocketSender.PostDKToWebsocket
        Dim dk As clsDataKonfig = Nothing
        ' Known datakonfigs go through the dk overload, where viewer variables stay local. Unknown
        ' names are sent straight to the server.
        If _Cache.NewDKCacheDictionary.TryGetValue(datakonfigSname, dk) Then
            PostDKToWebsocket(dk, value, timestamp)
        Else
            HandleDKSendWebsocket(datakonfigSname, value, timestamp)
        End If
    End Sub
    ''' <summary>
    ''' Sends the datakonfig to the server
    ''' </summary>
    ''' <param name="dk">Datakonfig</param>
    ''' <param name="value">Value as string</param>
    ''' <param name="timestamp">Timestamp as string</param>
    Public Sub PostDKToWebsocket(ByVal dk As clsDataKonfig, ByVal value As String, Optional ByVal timestamp As String = "") Implements IWebsocketSender.PostDKToWebsocket
        ' A Nothing datakonfig is ignored without error.
        If dk Is Nothing Then Exit Sub
        ' Viewer variables never reach the server; only the local datakonfig is updated.
        If dk.ViewerVariable Then
            HandleDKViewerVariable(dk, value, timestamp)
        Else
            HandleDKSendWebsocket(dk.sName, value, timestamp)
        End If
    End Sub
    ''' <summary>
    ''' Message handler for datakonfig trough websocket
    ''' </summary>
    ''' <param name="dksname">Serverside name of the datakonfig</param>
    ''' <param name="value">Value as string</param>
    ''' <param name="timestamp">Timestamp as string</param>
    Private Sub HandleDKSendWebsocket(ByVal dksname As String, ByVal value As String, Optional ByVal timestamp As String = "")
        ' The message is "sName|value" or "sName|value|time", e.g. "Temp1|21.5". It is sent under
        ' the value name "d" instead of "value".
        Dim message As String = $"{dksname}|{value}"
        Dim datumzeit As DateTime = Nothing
        ' A timestamp that cannot be parsed with the current culture is dropped, and the value is
        ' sent without a time.
        If String.IsNullOrWhiteSpace(timestamp) = False AndAlso
            DateTime.TryParse(timestamp, datumzeit) Then
            Dim Strzeit As String = datumzeit.ToWebsocketString
            message = $"{message}|{Strzeit}"
        End If
        SendWebsocketRequest(clsCacheBase.WebsocketMessageType.viewerpostdk, message, "", "d")
    End Sub
    ''' <summary>
    ''' Special handler for viewer variables
    ''' </summary>
    ''' <param name="dk">Datakonfig from type viewervariable</param>
    ''' <param name="value">Value as string</param>
    ''' <param name="timestamp">Timestamp as string</param>
    ''' <remarks>Should be set if the datakonfig is from type WebOrLocalVar, there is no corrosponding serverside datatree and there are actions on the client with this datakonfig</remarks>
    Private Sub HandleDKViewerVariable(ByVal dk As clsDataKonfig, ByVal value As String, Optional ByVal timestamp As String = "")
        Dim datumzeit As DateTime = Nothing
        ' Unlike the server path, a missing or unparsable timestamp is replaced by the local
        ' current time.
        If String.IsNullOrWhiteSpace(timestamp) OrElse
                DateTime.TryParse(timestamp, datumzeit) = False Then
            datumzeit = DateTime.Now
        End If
        ' The update time is recorded before LastValue changes, so it is already in place when the
        ' new value is set.
        dk.lastvalueupdate(True, 1) = datumzeit
        dk.LastValue = value
    End Sub
    ''' <summary>
    ''' Init Request process finished, sender sends the init response Event
    ''' </summary>
    ''' <param name="args">Additional informations and result of the Init request</param>
    Protected Sub OnInitRequestDone(ByVal args As clsWebsocketRequestArgs)
        ' Handlers run synchronously on the thread that raises the event.
        RaiseEvent InitRequestDone(Me, args)
    End Sub
    ''' <summary>
    ''' Event for Init Request done
    ''' </summary>
    Public Event InitRequestDone As EventHandler(Of clsWebsocketRequestArgs) Implements IWebsocketSender.InitRequestDone

    ''' <summary>
    ''' Task for send the Init Request to the server. Waits for the response
    ''' </summary>
    ''' <param name="token">CancellationToken for signal, that the task should end</param>
    ''' <param name="waitingTimeInSeconds">Timeout in seconds</param>
    ''' <param name="progress">Outputs the progess as string</param>
    ''' <returns>Returns true if successful</returns>
    Public Async Function SendInitRequestAndWaitForAnswerAsync(ByVal token As CancellationToken,
                                                               Optional ByVal waitingTimeInSeconds As Integer = 100,
                                                               Optional progress As IProgress(Of String) = Nothing) As Task(Of Boolean) Implements IWebsocketSender.SendInitRequestAndWaitForAnswerAsync

        ' The derived class decides which message type starts the init process.
        Dim initrequest As clsCacheBase.WebsocketMessageType = GetInitRequest()
        Dim latestInit As New clsInitRequest(_Socket,
                                             initrequest,
                                             token,
                                             progress,
                                             waitingTimeInSeconds * 1000)
        Dim itemResult As clsInitRequestResultArgs = Await latestInit.SendAndWaitForInitRequestAsync()
        ' A Nothing result counts as failure, and InitRequestDone is not raised.
        If itemResult Is Nothing Then
            Return False
        End If
        If itemResult.WasSuccessful = True Then
            Dim jObj As Newtonsoft.Json.Linq.JObject = itemResult.AnswerItem
            Dim antwort As String = itemResult.AnswerText
            ' The event is raised only on success, with args built from the JSON answer and the
            ' answer text.
            Dim requestargslatestInit = clsWebsocketRequestArgs.GenerateRequestArgs(_Cache, _Socket, jObj, antwort, Nothing)
            OnInitRequestDone(requestargslatestInit)
            Return True
        End If
        Return False
    End Function

End Class

''' <summary>
''' Class for storing the errors generated in the config, should not be used!
''' </summary>
Public Class ConfigLogMessage
    Private _LogData As String

    Public ReadOnly Property LogData As String
        Get
            Return _LogData
        End Get
    End Property
    Sub New(ByVal logData As String)
        _LogData = logData
    End Sub

End Class
