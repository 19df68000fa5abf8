' Hosts the viewer. A caller constructs it with a dialog service and then calls Init, which wires
' a websocket handler and sender into a shared cache and builds the displayed schema plus a brush
' preview of it. Status, busy and tooltip state are exposed through bindable properties. Toasts
' and busy changes arrive two ways: through messenger messages, and through the LastValue property
' of the cache's push data configuration, which ShowToast writes and a PropertyChanged handler
' reads back. Handlers added during initialisation are removed again in CleanUp, which also closes
' the socket.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports PelnoVia.clsDataKonfig
Imports SiMon_CommonControls.WPF.ViewModels
Imports SiMon_CommonControls.WPF.Views
Imports SiMon_CommonControls.WPF.Controls
Imports SiMon_CommonControls.WPF.Services
Imports System.Windows
Imports System.Windows.Media
Imports SiMon_CommonControls.WPF.Interfaces.Services
Imports PelnoVia
Imports SiMon_CommonControls.WPF.Messages
Imports CryptoLib
Imports Simon_MobileAppWebsocketVBHandler
Imports MahApps.Metro.IconPacks
Imports CommunityToolkit.Mvvm.Messaging
Imports System.Globalization
Imports System.Windows.Markup

''' <summary>
''' Init, in the lifecycle part of this partial class, must complete before RefreshXAMLfromHost or
''' the reconnect handler do anything, because both check IsLoadingRoutingDone.
''' </summary>
Public Class ViewerControl
	Implements INotifyPropertyChanged

	''' <summary>
	''' Shared state: the handler, the sender, the push data configuration and the startup values
	''' all live in the cache, and the startup properties below read and write it directly instead
	''' of keeping their own fields.
	''' </summary>
	ReadOnly _Cache As clsCache
	ReadOnly _DialogService As IDialogService
	ReadOnly _Messenger As IMessenger
	''' <summary>
	''' Set by WebsocketInitRoutine during Init and Nothing before then, which is why CleanUp tests
	''' it and _Websocket before removing handlers.
	''' </summary>
	Private _WebsocketHandler As clsWebsocketHandler
	Private _WebsocketSender As clsWebsocketSender
	Private _Websocket As IWebsocket
	Private _StartupSchema As String
	Private _UserXamlTag As String
	Private _StartUpHostLogCount As Integer

	''' <summary>
	''' The culture is applied before InitializeComponent, so the Language property and the resource
	''' culture are already set when the XAML is built.
	''' </summary>
	Public Sub New(ByVal dialogService As IDialogService, Optional ByVal culture As CultureInfo = Nothing)
		SetCulture(culture)
		' This call is required by the designer.
		Me.InitializeComponent()

		Dim dispatcherService = New DefaultDispatcherService()
		_Cache = New clsCache(dispatcherService, False, 1000)
		_DialogService = dialogService
		' The messenger may be Nothing; AddMessageHandler and RemoveMessageHandler then do
		' nothing.
		_Messenger = dialogService.GetMessenger
	End Sub

	''' <summary>
	''' Falls back to the current culture when none is given; that fallback decides the XmlLanguage
	''' and the resource culture, e.g. Nothing on a de-DE thread yields de-DE for both.
	''' </summary>
	Private Sub SetCulture(Optional culture As CultureInfo = Nothing)
		Dim nextCulture As CultureInfo = culture
		If nextCulture Is Nothing Then nextCulture = CultureInfo.CurrentCulture
		ILocalisationService.SetThreadCulture(culture)
		Language = XmlLanguage.GetLanguage(nextCulture.IetfLanguageTag)

		SiMon_Languages.Resources.Culture = nextCulture
	End Sub

#Region "Event declarations"

	''' <summary>
	''' Raised from XamlControlWantsToCloseHandler, forwarding the displayed schema's close request
	''' with its original EventArgs.
	''' </summary>
	Public Event WantsToQuit As EventHandler
	''' <summary>
	''' Raised once, at the end of Init, with the profile's display name.
	''' </summary>
	Public Event SetWindowTitle(requestedTitle As String)
	''' <summary>
	''' Raised on every SetBusy call after IsBusy and BusyMessage are updated, so a host that does
	''' not bind sees the same state.
	''' </summary>
	Public Event BusyNotification(busyValue As Boolean, busyMessage As String)

#End Region

#Region "Eigenschaften zu Xaml"

	''' <summary>
	''' Set True only near the end of AllgIniProcess, after ParsedXamlContent exists; if an earlier
	''' step throws it stays False.
	''' </summary>
	Public Property IsLoadingRoutingDone As Boolean

	''' <summary>
	''' Stored in the cache rather than in this control, so cache code reading AutoConnect sees the
	''' value.
	''' </summary>
	Public Property StartUpParamTargetIP As String
		Get
			Return _Cache.AutoConnect
		End Get
		Set(value As String)
			_Cache.AutoConnect = value
			Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, "AutoConnect", value))
		End Set
	End Property

	''' <summary>
	''' Init overwrites this with a non-blank startupSchema argument, and AllgIniProcess calls
	''' CheckForCorrectStartupSchema on the cache before building the first XamlDisplay from it.
	''' </summary>
	Public Property StartUpParamMainSchema As String
		Get
			Return _Cache.StartUpSchema
		End Get
		Set(value As String)
			_Cache.StartUpSchema = value

			Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, "StartUpSchema", value))
		End Set
	End Property

	''' <summary>
	''' Writes the shared AppSettings flag, so it has to be set before Init: WebsocketInitRoutine
	''' passes the flag to the websocket handler constructor.
	''' </summary>
	Public Property StartUpParamDebug As Boolean
		Get
			Return AppSettings._DebuggerVersion
		End Get
		Set(value As Boolean)

			AppSettings._DebuggerVersion = value

			Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, "_DebuggerVersion", AppSettings._DebuggerVersion))
		End Set
	End Property

	Public Property StartUpHostLogLimit As Integer
		Get
			Return _Cache.HostLogLimit
		End Get
		Set(value As Integer)
			_Cache.HostLogLimit = value

			Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, "HostLogLimit", value))
		End Set
	End Property

	''' <summary>
	''' The live schema view; CleanUp detaches its events and then sets it to Nothing, which raises
	''' PropertyChanged so bound views drop it.
	''' </summary>
	Public Property ParsedXamlContent As XamlDisplay
		Get
			Return _ParsedXamlContent
		End Get
		Set(Value As XamlDisplay)
			_ParsedXamlContent = Value
			RaisePropertyChanged("ParsedXamlContent")
		End Set
	End Property
	Private _ParsedXamlContent As XamlDisplay

	Public Property ParsedXamlPreview As XamlDisplay
		Get
			Return _ParsedXamlPreview
		End Get
		Set(Value As XamlDisplay)
			_ParsedXamlPreview = Value
			RaisePropertyChanged("ParsedXamlPreview")
		End Set
	End Property
	Private _ParsedXamlPreview As XamlDisplay


	''' <summary>
	''' Created in InitWebsocketStatusControl; its ShowMoreInformation event turns on the connection
	''' tooltip.
	''' </summary>
	Public Property WebsocketStatusControl As WebsocketStatusView
		Get
			Return _WebsocketStatusControl
		End Get
		Set(Value As WebsocketStatusView)
			_WebsocketStatusControl = Value
			RaisePropertyChanged("WebsocketStatusControl")
		End Set
	End Property
	Private _WebsocketStatusControl As WebsocketStatusView

	Public Property CultureControl As CurrentCultureView
		Get
			Return _CultureControl
		End Get
		Set(Value As CurrentCultureView)
			_CultureControl = Value
			RaisePropertyChanged("CultureControl")
		End Set
	End Property
	Private _CultureControl As CurrentCultureView

	''' <summary>
	''' Paints the same XamlDisplay instance as ParsedXamlContent rather than a second control, so
	''' the preview renders whatever the live view shows.
	''' </summary>
	Public Property ParsedXamlPreviewBrush As VisualBrush
		Get
			Return _ParsedXamlPreviewBrush
		End Get
		Set(value As VisualBrush)
			_ParsedXamlPreviewBrush = value
			RaisePropertyChanged("ParsedXamlPreviewBrush")
		End Set
	End Property

	''' <summary>
	''' Does nothing when no schema has been loaded yet.
	''' </summary>
	Public Sub ShowDebug(ownerWindow As Window)
		ParsedXamlContent?.ShowDebug(ownerWindow)
	End Sub

	Private _ParsedXamlPreviewBrush As VisualBrush

	Public Property IsBusy As Boolean
		Get
			Return _IsBusy
		End Get
		Set(value As Boolean)
			_IsBusy = value
			RaisePropertyChanged("IsBusy")
		End Set
	End Property
	Private _IsBusy As Boolean

	Public Property BusyMessage As String
		Get
			Return _BusyMessage
		End Get
		Set(value As String)
			_BusyMessage = value
			RaisePropertyChanged("BusyMessage")
		End Set
	End Property
	Private _BusyMessage As String


	Public Property IsConnected As Boolean
		Get
			Return _IsConnected
		End Get
		Set(value As Boolean)
			_IsConnected = value
			RaisePropertyChanged("IsConnected")
		End Set
	End Property
	Private _IsConnected As Boolean


	Public Property ReadableConnectionStatus As String
		Get
			Return _ReadableConnectionStatus
		End Get
		Set(value As String)
			_ReadableConnectionStatus = value
			RaisePropertyChanged("ReadableConnectionStatus")
		End Set
	End Property
	Private _ReadableConnectionStatus As String = ""

	''' <summary>
	''' Hiermit kann ein Hostlog-Control ein- und ausgeblendet werden
	''' </summary>
	Public Property ShowHostLogControl As Boolean
		Get
			Return _ShowHostLogControl
		End Get
		Set(value As Boolean)
			_ShowHostLogControl = value
			RaisePropertyChanged("ShowHostLogControl")
		End Set
	End Property
	Private _ShowHostLogControl As Boolean

	''' <summary>
	''' Assigned only after the init request got an answer; it stays Nothing if the host did not
	''' reply.
	''' </summary>
	Public Property HostLogControl As HostLogControl
		Get
			Return _HostLogControl
		End Get
		Set(value As HostLogControl)
			_HostLogControl = value
			RaisePropertyChanged("HostLogControl")
		End Set
	End Property
	Private _HostLogControl As HostLogControl

	''' <summary>
	''' Text für den Status des Connection-Tooltip
	''' </summary>
	Public Property ConnectionToolTipText As String
		Get
			Return _ConnectionToolTipText
		End Get
		Set(value As String)
			_ConnectionToolTipText = value
			RaisePropertyChanged("ConnectionToolTipText")
		End Set
	End Property
	Private _ConnectionToolTipText As String

	''' <summary>
	''' Hiermit wird festgelegt, ob der Tooltip für den Websocket-Connectionstatus angezeigt werden soll, oder nicht
	''' </summary>
	Public Property IsConnectionToolTipVisible As Boolean
		Get
			Return _IsConnectionToolTipVisible
		End Get
		Set(value As Boolean)
			_IsConnectionToolTipVisible = value
			RaisePropertyChanged("IsConnectionToolTipVisible")
		End Set
	End Property
	Private _IsConnectionToolTipVisible As Boolean

#End Region 'Eigenschaften für Binding übergeben

#Region "8. Allgemeine Control-Handles"

	Public Sub ToggleHostLogControl()

		ShowHostLogControl = Not ShowHostLogControl

	End Sub

	''' <summary>
	''' Re-renders the current schema locally without contacting the host; RefreshXAMLfromHost is
	''' the variant that asks the host.
	''' </summary>
	Public Sub RefreshXAML()

		ParsedXamlContent?.doRefreshXAML()

	End Sub
	''' <summary>
	''' Asks the host to resend the XAML files and ignores the call until initialisation is done;
	''' writing the push LastValue shows a toast through xNetDKPush_PropertyChangedHandler.
	''' </summary>
	Public Sub RefreshXAMLfromHost()

		Try

			If Not IsLoadingRoutingDone Then Return

			_WebsocketSender.RequestXamls()

			_Cache.xNetDKPush.LastValue = SiMon_Languages.Resources.xaml_files_requested

		Catch ex As Exception
			Call LogError(ex)
		End Try

	End Sub

	''' <summary>
	''' Reverses initialisation: each handler added during Init is detached before the child
	''' controls are cleaned up, and the socket is closed last. Every step tests for Nothing, so
	''' this also runs after an Init that stopped part-way.
	''' </summary>
	Public Sub CleanUp()
		If WebsocketStatusControl IsNot Nothing Then
			RemoveHandler WebsocketStatusControl.ShowMoreInformation, AddressOf WebsocketStatusView_ShowMoreInformation
			WebsocketStatusControl.CleanUp()
		End If

		If CultureControl IsNot Nothing Then
			CultureControl.CleanUp()
		End If

		If ParsedXamlContent IsNot Nothing Then
			RemoveHandler ParsedXamlContent.NavigationToSchema, AddressOf NavigationEventHandler
			RemoveHandler ParsedXamlContent.WantsToClose, AddressOf XamlControlWantsToCloseHandler

			ParsedXamlContent.CleanUp()
			ParsedXamlContent = Nothing
		End If

		UnsubscribeFromSystemDKs()
		RemoveMessageHandler()

		If _WebsocketHandler IsNot Nothing Then RemoveHandler _WebsocketHandler.WebsocketConnectionChanged, AddressOf WebsocketHandler_WebsocketConnectionChanged

		If _Websocket IsNot Nothing Then
			RemoveHandler _Websocket.ConnectionInformationAsEnumChanged, AddressOf Websocket_ConnectionInformationAsEnumChanged
			_Websocket.ManuallyClose()
		End If
	End Sub

#End Region

#Region "First Load and Init"

#Region "INIT Section A, Section B"

	''' <summary>
	''' Start Routine für die Funktionssätze,
	''' die in der Section A des Cache erstmalig initialisieren müssen
	''' </summary>
	Private Sub BaseStartupRoutine(cache As clsCache)

		Try

			If cache IsNot Nothing Then
				' Init calls this before WebsocketInitRoutine, so the cache holds the AES helper
				' before the websocket handler is created; a Nothing cache is skipped.
				cache.xNetAES = New CryptWithSalt(clsCacheBase.AES_Pass, clsCacheBase.AES_Salt)

			End If

		Catch ex As Exception
			Call LogError(ex)
		End Try

	End Sub

	''' <summary>
	''' Section B, run after the init request. The version handler is attached before the version
	''' request is sent, so the reply finds it in place. IsLoadingRoutingDone becomes True only once
	''' the display exists. The Finally block clears the busy indicator even when a step throws.
	''' </summary>
	Private Sub AllgIniProcess(cache As clsCache, messageAction As Action(Of String))

		Try

			'Versionsabfrage, kurzfristig mit Versionabgleich
			AddHandler _WebsocketHandler.HostVersionReceived, AddressOf WebSocketHandler_HostVersionReceived
			_WebsocketSender.RequestHostVersion()

			messageAction.Invoke(SiMon_Languages.Resources.loading_ui)

			'Push-History
			SubscribeToSystemDKs()
			AddMessageHandler()

			'Suche nach dem Startup Schema, dass dann als erstes angezeigt wird
			cache.CheckForGlobalResources()

			cache.CheckForCorrectStartupSchema()

			'Initial Startup Schema
			Dim newParsedXamlContent As XamlDisplay = New XamlDisplay(cache, cache.StartUpSchema, Nothing, True, False, _DialogService, Nothing, False, False)
			ParsedXamlContent = newParsedXamlContent

			'Die Preview ist per Definition eine Kopie des Master Controls.
			'Das erzeugt allerdings einige kleinere Probleme, die erst nach verlassen der Designphase angegangen werden sollen
			ParsedXamlPreviewBrush = New VisualBrush(newParsedXamlContent)

			'Das Steuerelement ist Betriebsbereit
			IsLoadingRoutingDone = True

			'Handle Evenmt registrieren
			AddHandler newParsedXamlContent.NavigationToSchema, AddressOf NavigationEventHandler

			'CloseEvent registrieren
			AddHandler newParsedXamlContent.WantsToClose, AddressOf XamlControlWantsToCloseHandler


		Catch ex As Exception
			Call LogError(ex)
		Finally

			'Busy Indicator wieder 'aus'
			SetBusy(False)

		End Try

	End Sub


	'''' <summary>
	'''' Initialisiert die Hostlog-Anzeige
	'''' </summary>
	Private Sub InitialiseHostLogControl(cache As clsCache, websocketSender As IWebsocketSender, logger As ILogger)
		' Called only after the init request succeeded; the push service and the log control share
		' the cache and the sender created in WebsocketInitRoutine.
		Dim service As New DataKonfigPushService(cache, websocketSender, logger)
		Dim control As New HostLogControl(cache, service)

		HostLogControl = control

	End Sub

#End Region

	''' <summary>
	''' The tooltip text is seeded from the socket's current state and kept in sync through
	''' ConnectionInformationAsEnumChanged; CleanUp removes this handler and the ShowMoreInformation
	''' one.
	''' </summary>
	Private Sub InitWebsocketStatusControl(socket As IWebsocket)

		Dim viewModel As New WebsocketStatusViewModel(socket)
		Dim control As New WebsocketStatusView(viewModel, _Messenger)
		AddHandler control.ShowMoreInformation, AddressOf WebsocketStatusView_ShowMoreInformation

		WebsocketStatusControl = control
		ConnectionToolTipText = socket.ConnectionInformationEnumValue.GetEnumDescription
		AddHandler socket.ConnectionInformationAsEnumChanged, AddressOf Websocket_ConnectionInformationAsEnumChanged
	End Sub

	Private Sub InitCurrentCultureControl()

		Dim viewModel As New CurrentCultureViewModel
		Dim control As New CurrentCultureView(viewModel)

		CultureControl = control
	End Sub

	Private Sub NavigationEventHandler(sender As Object, e As ChangeXamlEventArgs)
	End Sub

	Private Sub XamlControlWantsToCloseHandler(sender As Object, e As EventArgs)
		RaiseEvent WantsToQuit(Me, e)
	End Sub

	''' <summary>
	''' Watches the cache's push data configuration, whose LastValue serves as the toast channel;
	''' nothing is subscribed when the cache holds none, and UnsubscribeFromSystemDKs mirrors this.
	''' </summary>
	Private Sub SubscribeToSystemDKs()
		Dim dkPush As clsDataKonfig = _Cache.xNetDKPush
		If dkPush IsNot Nothing Then
			AddHandler dkPush.PropertyChanged, AddressOf xNetDKPush_PropertyChangedHandler
		End If
	End Sub
	Private Sub UnsubscribeFromSystemDKs()
		Dim dkPush As clsDataKonfig = _Cache.xNetDKPush
		If dkPush IsNot Nothing Then
			RemoveHandler dkPush.PropertyChanged, AddressOf xNetDKPush_PropertyChangedHandler
		End If
	End Sub
	''' <summary>
	''' Reacts only to LastValue changes on a clsDataKonfig sender and ignores blank values. The
	''' toast is hidden before the new text is set and shown again, so a toast that is already
	''' visible restarts with the new message.
	''' </summary>
	Private Sub xNetDKPush_PropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)

		If _
			String.Equals(e.PropertyName, NameOf(clsDataKonfig.LastValue)) AndAlso
			sender IsNot Nothing AndAlso
			TypeOf sender Is clsDataKonfig Then
			With CType(sender, clsDataKonfig)
				Dim inputString = .LastValue

				If Not String.IsNullOrWhiteSpace(inputString) Then
					Status_ToastControl.IsToastVisible = False
					Status_ToastControl.ToastMessage = inputString
					Status_ToastControl.IsToastVisible = True
				End If

			End With

		End If

	End Sub
	''' <summary>
	''' Goes through the push LastValue instead of the toast control, so messenger toasts and host
	''' pushes share one display path; blank messages are dropped here and again in the handler.
	''' </summary>
	Private Sub ShowToast(message As String)
		If Not String.IsNullOrWhiteSpace(message) Then
			_Cache.xNetDKPush.LastValue = message
		End If
	End Sub

	''' <summary>
	''' The order depends on direction: turning busy on sets the message before IsBusy, turning it
	''' off clears IsBusy first. Example: SetBusy(False) after SetBusy(True, "x") hides the
	''' indicator, then empties the message, so no bound view shows an indicator with a stale or
	''' empty text.
	''' </summary>
	Private Sub SetBusy(busyValue As Boolean, Optional busyMessage As String = "")
		If busyValue Then
			BusyMessage = busyMessage
			IsBusy = busyValue
		Else
			IsBusy = busyValue
			BusyMessage = busyMessage
		End If

		RaiseEvent BusyNotification(busyValue, busyMessage)
	End Sub

	''' <summary>
	''' Only the exact string "1.0.0" passes; any other reply, e.g. "1.0.1", shows a warning with
	''' the received version appended, on the default desktop and without an owner window.
	''' </summary>
	Private Sub WebSocketHandler_HostVersionReceived(hostVersion As String)
		If Not hostVersion = "1.0.0" Then
			MessageBox.Show(
				SiMon_Languages.Resources.incompatible_version & hostVersion,
				SiMon_Languages.Resources.version_conflict,
				MessageBoxButton.OK,
				MessageBoxImage.Warning,
				MessageBoxResult.OK,
				MessageBoxOptions.DefaultDesktopOnly)
		End If
	End Sub

	''' <summary>
	''' Same text source as the initial value set in InitWebsocketStatusControl.
	''' </summary>
	Private Sub Websocket_ConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation)

		'ToolTip, Direct
		ConnectionToolTipText = e.GetEnumDescription

	End Sub
	''' <summary>
	''' After the first load, a reconnect asks the host for fresh data points; the answer is
	''' merged by HandleRequestReconnectViewerIniComp.
	''' </summary>
	Private Sub WebsocketHandler_WebsocketConnectionChanged(sender As Object, isConnected As Boolean)
		Try
			' No WebsocketMessageType member carries this text, so the string overload is used.
			If isConnected AndAlso IsLoadingRoutingDone Then _WebsocketSender.SendWebsocketRequest("requestreconnectviewerinicomp")
		Catch ex As Exception
			Call LogError(ex)
		End Try
	End Sub
	Private Sub WebsocketStatusView_ShowMoreInformation(sender As Object, e As EventArgs)

		'Tooltip anzeigen
		IsConnectionToolTipVisible = True

	End Sub
#End Region

#Region "Message handling"

	''' <summary>
	''' Both registrations are keyed on Me, which lets RemoveMessageHandler unregister them by type
	''' without keeping the delegates.
	''' </summary>
	Private Sub AddMessageHandler()
		If _Messenger IsNot Nothing Then
			_Messenger.Register(Of ToastMessage)(Me, AddressOf HandleToastMessage)
			_Messenger.Register(Of BusyMessage)(Me, AddressOf HandleBusyMessage)
		End If
	End Sub

	Private Sub RemoveMessageHandler()
		If _Messenger IsNot Nothing Then
			_Messenger.Unregister(Of ToastMessage)(Me)
			_Messenger.Unregister(Of BusyMessage)(Me)
		End If
	End Sub

	Private Sub HandleToastMessage(receiver As Object, message As ToastMessage)
		ShowToast(message.Message)
	End Sub

	Private Sub HandleBusyMessage(receiver As Object, message As BusyMessage)
		SetBusy(message.IsBusy, message.Message)
	End Sub
#End Region

#Region "8. Helper für Testauswertungen etc."

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' CallerMemberName would supply the name, but every setter in this class passes it explicitly.
	''' </summary>
	Private Sub RaisePropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = "")
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
	End Sub

#End Region 'Helper für Testauswertungen etc.

#Region "Debug functions"


	''' <summary>
	''' Cycles from 1 to 5 across calls to doDebugNorsano and picks the test message sent next.
	''' </summary>
	Private counterType As Integer = 1

	''' <summary>
	''' Sends one test message per call through the socket of the cache's websocket handler. Counter
	''' values 1 to 4 send a changedk for the configuration named writetest, switching its value
	''' type to Bool, Numeric, String or DateTime, and then advance the counter. At 5 it sends two
	''' createdk messages and resets to 1, so five calls cover each case once.
	''' </summary>
	Public Sub doDebugNorsano()

		Try

			Dim jsonDocument As New Newtonsoft.Json.Linq.JObject
			Dim socket As IWebsocket = _Cache.WebsocketHandler.Socket

			'Datenkonfig schreiben
			If counterType = 5 Then
				jsonDocument.Add("m", "createdk")
				' The name carries the time down to milliseconds, so repeated calls create
				' distinct configurations.
				jsonDocument.Add("v", _Cache.Serialize(New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "newdk" & DateTime.Now.ToString("HH_mm_ss_fff")}}))
				socket.Send(jsonDocument.ToString, False)


				'Zweite DK mit kompletter Datenkongig anlegen
				jsonDocument("v") = _Cache.Serialize(_Cache.NewDKCacheDictionary.Item("writetest"))
				' Reuses the same document and replaces only the v field, so m is still createdk;
				' this one copies writetest from the cache.
				socket.Send(jsonDocument.ToString, False)


				counterType = 1
			Else
				jsonDocument.Add("m", "changedk")
				jsonDocument.Add("dksname", "writetest")


				Dim properties As New List(Of clsDataKonfig.enumDKProperties)
				Dim dkTestValues As New clsDataKonfig

				Select Case counterType

					Case 1
						properties.Add(enumDKProperties._valuetyp)
						dkTestValues.valuetyp = DataKonfigTyp._Bool
					Case 2
						properties.Add(enumDKProperties._valuetyp)
						dkTestValues.valuetyp = DataKonfigTyp._Numeric
					Case 3
						properties.Add(enumDKProperties._valuetyp)
						dkTestValues.valuetyp = DataKonfigTyp._String
					Case 4
						properties.Add(enumDKProperties._valuetyp)
						dkTestValues.valuetyp = DataKonfigTyp._DateTime

				End Select

				' properties names the single field set on dk; both are JSON strings nested inside
				' the outer document.
				jsonDocument.Add("properties", JsonConvert.SerializeObject(properties))
				jsonDocument.Add("dk", JsonConvert.SerializeObject(dkTestValues))

				socket.Send(jsonDocument.ToString, False)

				counterType += 1
			End If

		Catch ex As Exception
			Call LogError(ex)
		End Try

	End Sub

#End Region 'Debug functions


End Class
