' Runs the viewer's startup. Init records the socket and the startup schema, prepares the cache,
' then awaits WebsocketInitRoutine before AllgIniProcess builds the UI. WebsocketInitRoutine
' creates the handler and sender and stores them on both the control and the cache. It then sends
' the init request, and only when that succeeds does it set up the host log, image sync and cache
' startup.
Imports System.Threading
Imports PelnoVia
Imports Simon_MobileAppWebsocketVBHandler

Partial Public Class ViewerControl

#Region "Websocket and Cache Setup"
	''' <summary>
	''' Exceptions are logged and swallowed, so the returned task completes even on failure and
	''' SetWindowTitle is then not raised; an unanswered init request does not throw, and
	''' AllgIniProcess still runs.
	''' </summary>
	Public Async Function Init(profile As clsUserProfile,
							   socket As IWebsocket,
							   Optional startupSchema As String = "",
							   Optional userXamlTag As String = "") As Task

		Try
			Logging.LogInfo("**********************************")
			Logging.LogInfo(SiMon_Languages.Resources.viewer_control_starts)
			Logging.LogInfo("**********************************")

			If Not String.IsNullOrWhiteSpace(startupSchema) Then
				StartUpParamMainSchema = startupSchema
			End If

			_Websocket = socket
			_UserXamlTag = userXamlTag

			Dim cache As clsCache = _Cache
			' A default token is never signalled, so the awaits below cannot be cancelled from
			' here.
			Dim tok As New CancellationToken
			Dim messageAction As Action(Of String) = Sub(msg) SetBusy(True, msg)

			BaseStartupRoutine(cache)
			'INIT Section A
			Await WebsocketInitRoutine(cache, socket, messageAction, tok)
			'Section B
			AllgIniProcess(cache, messageAction)

			'Abschließen
			RaiseEvent SetWindowTitle(profile.DisplayName)


		Catch ex As Exception
			Logging.LogError(ex)
		End Try

	End Function

	Private Async Function WebsocketInitRoutine(cache As clsCache,
												socket As IWebsocket,
												messageAction As Action(Of String),
												token As CancellationToken) As Task

		Dim logger As ILogger = Logging.GetGlobalViewerLogger()
		' The debug flag is read here, so StartUpParamDebug has to be set before Init.
		Dim handler As New clsWebsocketHandler(cache, socket, logger, AppSettings._DebuggerVersion)

		Dim sender As clsWebsocketSender = CType(handler.Sender, clsWebsocketSender)

		'Websocket und Websocketsender festlegen
		_WebsocketHandler = handler
		AddHandler handler.WebsocketConnectionChanged, AddressOf WebsocketHandler_WebsocketConnectionChanged
		_WebsocketSender = sender

		'Cache-lokal übertragen
		cache.WebsocketHandler = handler
		cache.WebsocketSender = sender

		'Init Websocket Connection Status
		InitWebsocketStatusControl(socket)

		'Init  CurrentCultureControl
		InitCurrentCultureControl()

		'INIT Send Section A
		Dim progressTracker As New Progress(Of String)(messageAction)

		messageAction.Invoke(SiMon_Languages.Resources.load_cache)

		Dim result As Boolean =
				Await sender.SendInitRequestAndWaitForAnswerAsync(token, 120, progressTracker)

		' On failure the host log control, image sync and cache startup are skipped; Init
		' continues with AllgIniProcess regardless.
		If Not result Then
			Call LogInfo(SiMon_Languages.Resources.Init_request_not_complete)
			Return
		End If

		'Init the logcontrol
		InitialiseHostLogControl(cache, sender, logger)

		'Bilder synchronisieren
		messageAction.Invoke(SiMon_Languages.Resources.load_images)
		Await cache.SynchronizeCachedImages(token)

		messageAction.Invoke(SiMon_Languages.Resources.load_cache)

		'STARTUP Function, StartRoutine für Cache abarbeiten
		cache.StartupFunction()

		cache.OrderCache()

	End Function


#End Region

End Class
