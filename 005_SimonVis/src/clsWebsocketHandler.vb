' Implements the viewer side of the websocket link: the base class routes each incoming JSON
' request by name to the handlers listed in GetRequestHandler, passing the data item, the cache
' and a callback ID. The init and reconnect handlers fill or merge the cache collections and then
' set a completion flag on the cache. The answer handlers decode their payload and store it as
' ReturnValue of the clsCallBackHandler registered under the callback ID in CachedCallBacks.
' Connection changes and the host version are re-raised as events, and host log messages reach the
' cache only while the debug flag is set.
Imports Newtonsoft.Json.Linq
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports Simon_MobileAppWebsocketVBHandler
Imports PelnoVia

Public Class clsWebsocketHandler
    Inherits clsWebsocketHandlerBase
    Implements IViewerWebsocketHandler

    ''' <summary>
    ''' Set only when the cache passed in is a clsCache, otherwise it stays Nothing; HandleConfigLog
    ''' uses it.
    ''' </summary>
    Private ReadOnly _ViewerCache As clsCache
    ''' <summary>
    ''' Fixed at construction and read only by HandleConfigLog.
    ''' </summary>
    Private ReadOnly _DebugFlag As Boolean
    ''' <summary>
    ''' Shadows the base event so that IViewerWebsocketHandler subscribers get the state; it is
    ''' raised after the base has handled the change.
    ''' </summary>
    Public Shadows Event WebsocketConnectionChanged As EventHandler(Of Boolean) Implements IViewerWebsocketHandler.WebsocketConnectionChanged
    Public Event HostVersionReceived(ByVal sVersion As String) Implements IViewerWebsocketHandler.HostVersionReceived

    Public Sub New(cache As clsCacheBase, socket As IWebsocket, Optional logger As ILogger = Nothing, Optional debugFlag As Boolean = False)
        MyBase.New(cache, socket, logger)
        ' The base always receives the cache unchanged; only the typed copy depends on the type
        ' test.
        If cache IsNot Nothing AndAlso TypeOf cache Is clsCache Then _ViewerCache = DirectCast(cache, clsCache)
        _DebugFlag = debugFlag
    End Sub


    Protected Overrides Function InitWebsocketSender(cache As clsCacheBase) As IWebsocketSender
        ' The sender shares the cache, socket and logger that the base holds.
        Dim d As IWebsocketSender = New clsWebsocketSender(cache, Me._Socket, Me._Logger)

        Return d
    End Function


    Protected Overrides Sub OnInitRequestDone(ByVal sender As Object, ByVal e As clsWebsocketRequestArgs)
        ' Completion of the init request takes the same cache-filling path as the init answer.
        HandleRequestViewerIniComp(e)
    End Sub

    ''' <summary>
    ''' Diese Methode wird genutzt um die Instanz dieser Klasse mit ihren abhängigkeiten initial zu befüllen.
    ''' Abhängig von der Konkreten Anwendung (z.B. Viewer) kann man hier individuelle Zuweisungen tätigen.
    ''' Beispielsweise welche RequestHandler bei JSON Eingang welche Aktionen ausführen.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function GetRequestHandler() As Dictionary(Of String, WebsocketRequestHandler)
        ' Keys are the request names matched against incoming JSON, so a new request needs a pair
        ' here; a repeated key makes the initializer throw because it calls Dictionary.Add.
        Dim retVal As Dictionary(Of String, WebsocketRequestHandler) = New Dictionary(Of String, WebsocketRequestHandler) From {
            {"changewebsocketversion", AddressOf ChangeWebsocketVersion},
            {"hostversion", AddressOf HandleHostVersion},
            {"hostpingansw", AddressOf HandleHostPingAnswer},
            {"requestdkscomp", AddressOf HandleRequestDKsComp},
            {"requestreconnectviewerinicomp", AddressOf HandleRequestReconnectViewerIniComp},
            {"exportrequestcomp", AddressOf HandleExportRequestComp},
            {"requestdiagrammcomp", AddressOf HandleRequestDiagrammComp},
            {"requestimagebinaries", AddressOf HandleRequestImageBinaries},
            {"pwchangelogin", AddressOf HandlePWChangeLogin},
            {"requestvaluelistcomp", AddressOf HandleRequestValueListComp},
            {"pushxamlscomp", AddressOf HandlePushXamlsComp},
            {"exportanswercomp", AddressOf HandleExportAnswerComp},
            {"requestdebugtest", AddressOf HandleRequestDebugTest},
            {"realtimedk", AddressOf RealTimeDK},
            {"configlog", AddressOf HandleConfigLog}
        }
        Return retVal
    End Function

    Protected Overrides Sub OnWebsocketConnectionStateChanged(ByVal sender As Object, ByVal isConnected As Boolean)
        ' The base runs first, so its own state is updated before this class's subscribers are
        ' told.
        MyBase.OnWebsocketConnectionStateChanged(sender, isConnected)
        RaiseEvent WebsocketConnectionChanged(sender, isConnected)
    End Sub


    Public Function GetConnectionInformation() As String Implements IViewerWebsocketHandler.GetConnectionInformation
        Dim retVal As String = ""
        Try
            Dim ci As enumConnectionInformation = Socket.ConnectionInformationEnumValue
            ' Uses the enum member's name as the resource key; when no text exists under that
            ' name, the name itself is returned. If anything throws, the error is logged and an
            ' empty string is returned.
            retVal = My.Resources.ResourceManager.GetString(ci.ToString)

            If String.IsNullOrEmpty(retVal) Then retVal = ci.ToString()
        Catch ex As Exception
            LogError(ex)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Handler for Requests from the Windows Host
    ''' </summary>
    ''' <param name="args"></param>
    Private Sub HandleHostVersion(args As clsWebsocketRequestArgs)
        ' Needs a "d" key; without it GetValue returns Nothing and ToString throws before the
        ' event is raised.
        Dim sVersion As String = args.DataItem.GetValue("d").ToString
        RaiseEvent HostVersionReceived(sVersion)
    End Sub
    Private Shared Sub HandleHostPingAnswer(args As clsWebsocketRequestArgs)
    End Sub

    Private Shared Sub HandleRequestViewerIniComp(ByVal args As clsWebsocketRequestArgs)
        Dim data As JObject = args.DataItem
        Dim cache = DirectCast(args.Cache, clsCache)

        Dim version As Long
        Dim JSONValueVersion As JToken = Nothing
        Dim blnKeyOK As Boolean = data.TryGetValue("version", JSONValueVersion)
        Dim logInfoAction = Sub(message) Logging.LogInfo(message)
        ' With a "version" key only version 1 fills the cache; any other number changes nothing
        ' and leaves DataReceivedFromHost unset.
        If blnKeyOK Then
            version = CInt(JSONValueVersion)
            Select Case version
                Case 1
                    UpdateCollectionIfKeyExists(cache.CachedSchemaXAML, data, "schemaxaml", logInfoAction)
                    UpdateCollectionIfKeyExists(cache.CachedUser, data, "benutzer", logInfoAction)
                    UpdateCollectionIfKeyExists(cache.CachedImages, data, "bilder", logInfoAction)
                    UpdateCollectionIfKeyExists(cache.NewDKCacheDictionary, data, "datenpunkte", logInfoAction)
                    UpdateCollectionIfKeyExists(cache.CachedXNSystem, data, "ini", logInfoAction)
                    ' Must follow the "ini" update because the system variables are filled from
                    ' CachedXNSystem.
                    cache.FillXNSystemVariables()
                    UpdateCollectionIfKeyExists(cache.CachedMacros, data, "macros", logInfoAction)
                    UpdateCollectionIfKeyExists(cache.CachedMacroVorlagen, data, "macrovorlagen", logInfoAction)
                    ' Set last, after every collection has been updated, so a reader of the flag
                    ' sees complete data.
                    cache.DataReceivedFromHost = True
            End Select
        Else
            'Vesrion wurde nicht mitgegeben, daher Legacy Code
            UpdateCollectionIfKeyExists(cache.CachedSchemaXAML, data, "schemaxaml", logInfoAction)
            UpdateCollectionIfKeyExists(cache.CachedUser, data, "benutzer", logInfoAction)
            UpdateCollectionIfKeyExists(cache.CachedImages, data, "bilder", logInfoAction)
            UpdateCollectionIfKeyExists(cache.NewDKCacheDictionary, data, "datenpunkte", logInfoAction)
            UpdateCollectionIfKeyExists(cache.CachedXNSystem, data, "ini", logInfoAction)
            cache.FillXNSystemVariables()
            UpdateCollectionIfKeyExists(cache.CachedMacros, data, "macros", logInfoAction)
            UpdateCollectionIfKeyExists(cache.CachedMacroVorlagen, data, "macrovorlagen", logInfoAction)
            cache.DataReceivedFromHost = True
        End If
    End Sub

    Private Shared Sub HandleRequestReconnectViewerIniComp(ByVal args As clsWebsocketRequestArgs)
        Dim data As JObject = args.DataItem
        Dim cache As clsCacheBase = args.Cache

        ' Nothing or an empty list skips the merge, but the reconnect flag below is still set.
        Dim dataKonfigs As ObservableCollection(Of clsDataKonfig) = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(data, "datenpunkte")
        'PortingHelper - Is Nothing
        If Not IsNothing(dataKonfigs) AndAlso dataKonfigs.Count > 0 Then
            For Each DK As clsDataKonfig In dataKonfigs
                Dim oDKViewer As clsDataKonfig = Nothing
                ' Unknown names are added as received. Known names keep their cached instance,
                ' which takes over the host's type, last value and update time, so any object that
                ' already holds that instance sees the new values.
                If Not cache.NewDKCacheDictionary.TryGetValue(DK.sName, oDKViewer) Then
                    cache.NewDKCacheDictionary.TryAdd(DK.sName, DK)
                Else
                    oDKViewer.valuetyp = DK.valuetyp

                    Select Case oDKViewer.valuetyp
                        Case clsDataKonfig.DataKonfigTyp._Bool
                            ' Booleans are stored as 1 or 0; a lastvalue of "True" becomes 1.
                            oDKViewer.lastvaluebool(True) = If(CBool(DK.lastvalue), 1, 0)
                        Case clsDataKonfig.DataKonfigTyp._Integer
                            oDKViewer.lastvalueint(True) = CLng(DK.lastvalue)
                        Case clsDataKonfig.DataKonfigTyp._Numeric
                            oDKViewer.lastvaluenumeric(True) = CType(DK.lastvalue, Double)
                        Case clsDataKonfig.DataKonfigTyp._String
                            oDKViewer.lastvaluetext(True) = DK.lastvalue
                        Case clsDataKonfig.DataKonfigTyp._String
                            oDKViewer.lastvaluetext(True) = DK.lastvalue
                        Case clsDataKonfig.DataKonfigTyp._nix
                            'valuetyp ist none - Dann gibt es nichts anzupassen?!
                    End Select
                    oDKViewer.lastvalueupdate(True) = DK.lastvalueupdate(True)
                    ' The cache is cast directly here, so merging an existing data point requires
                    ' a clsCache.
                    CType(cache, clsCache).OverrideDKProperties(oDKViewer, DK)
                End If
            Next
        End If

        ' Set on every reconnect answer, whether or not any data points came.
        If TypeOf cache Is clsCache Then
            CType(cache, clsCache).DataReceivedFromHostReconnect = True
        End If

    End Sub

    Private Shared Sub HandleExportRequestComp(ByVal args As clsWebsocketRequestArgs)
        Dim data As JObject = args.DataItem
        Dim cache = args.Cache
        Dim callBackID As JToken = args.CallBackID

        ' The callback receives the decompressed text of "value".
        Dim value = clsWSBase.DecompressString(data.GetValue("value").ToString)

        Dim oCallBackHandler As clsCallBackHandler = Nothing

        ' The answer is delivered only when a non-Nothing handler is registered under the callback
        ' ID; otherwise it is dropped.
        If cache.CachedCallBacks.TryGetValue(CStr(callBackID), oCallBackHandler) AndAlso oCallBackHandler IsNot Nothing Then
            oCallBackHandler.ReturnValue = value
        End If
    End Sub

    Private Shared Sub HandleRequestDiagrammComp(ByVal args As clsWebsocketRequestArgs)
        Dim data As JObject = args.DataItem
        Dim cache = args.Cache
        Dim callBackID As JToken = args.CallBackID

        Dim values = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsValueDate))(data, "value")
        ' A missing payload becomes an empty queue, so the callback never receives Nothing.
        Dim valueDates As ConcurrentQueue(Of clsValueDate) = If(values Is Nothing, New ConcurrentQueue(Of clsValueDate)(), New ConcurrentQueue(Of clsValueDate)(values))


        'fertige Liste für Anzeige
        Dim oCallBackHandler As clsCallBackHandler = Nothing

        If cache.CachedCallBacks.TryGetValue(CStr(callBackID), oCallBackHandler) AndAlso oCallBackHandler IsNot Nothing Then
            oCallBackHandler.ReturnValue = valueDates
        End If
    End Sub

    Private Shared Sub HandleRequestImageBinaries(ByVal args As clsWebsocketRequestArgs)
        Dim data As JObject = args.DataItem
        Dim cache = args.Cache
        Dim callBackID As JToken = args.CallBackID

        Dim imgs = TryReadDataDecompressAndDeserialize(Of List(Of clsBilder))(data, "bilder")

        Dim oCallBackHandler As clsCallBackHandler = Nothing
        If cache.CachedCallBacks.TryGetValue(CStr(callBackID), oCallBackHandler) AndAlso oCallBackHandler IsNot Nothing Then
            oCallBackHandler.ReturnValue = imgs
        End If

    End Sub

    Private Shared Sub HandlePWChangeLogin(ByVal args As clsWebsocketRequestArgs)
        Dim data As JObject = args.DataItem
        Dim cache = args.Cache
        Dim callBackID As JToken = args.CallBackID

        ' The host's "d" value is converted to Integer and passed on unchanged.
        Dim d As Integer = CInt(data.GetValue("d"))

        Dim oCallBackHandler As clsCallBackHandler = Nothing

        If cache.CachedCallBacks.TryGetValue(CStr(callBackID), oCallBackHandler) AndAlso oCallBackHandler IsNot Nothing Then
            oCallBackHandler.ReturnValue = d
        End If
    End Sub

    Private Shared Sub HandleRequestValueListComp(ByVal args As clsWebsocketRequestArgs)
        Dim data As JObject = args.DataItem
        Dim cache = args.Cache
        Dim callBackID As JToken = args.CallBackID

        Dim values As ObservableCollection(Of clsWertMig) = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsWertMig))(data, "value")

        Dim oCallBackHandler As clsCallBackHandler = Nothing

        If cache.CachedCallBacks.TryGetValue(CStr(callBackID), oCallBackHandler) AndAlso oCallBackHandler IsNot Nothing Then
            oCallBackHandler.ReturnValue = values
        End If
    End Sub

    Private Shared Sub HandlePushXamlsComp(ByVal args As clsWebsocketRequestArgs)
        Dim data As JObject = args.DataItem
        Dim cache = args.Cache
        Dim callBackID As JToken = args.CallBackID

        Dim xamls = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsSchemaXAML))(data, "value")

        ' A missing payload ends the handler without touching the cache.
        If xamls Is Nothing Then Exit Sub 'HOT-FIX
        For Each xamlItem In xamls
            ' Entries are matched by sName with ordinal comparison. Existing entries keep their
            ' object and only take the new bXAML, and unknown names are appended; if two incoming
            ' items share a new name, the first is added and the second then overwrites its bXAML.
            Dim x = cache.CachedSchemaXAML.FirstOrDefault(Function(schema) String.Equals(schema.sName, xamlItem.sName))
            If x IsNot Nothing Then
                x.bXAML = xamlItem.bXAML
            Else
                cache.CachedSchemaXAML.Add(xamlItem)
            End If
        Next
    End Sub

    Private Shared Sub HandleExportAnswerComp(ByVal args As clsWebsocketRequestArgs)
        Dim data As JObject = args.DataItem
        Dim cache = args.Cache
        Dim callBackID As JToken = args.CallBackID

        Dim value = clsWSBase.DecompressString(data.GetValue("value").ToString)
        ' Null or empty results are replaced with "nothing", so the callback always receives a
        ' non-empty string.
        If String.IsNullOrEmpty(value) Then value = "nothing"

        Dim oCallBackHandler As clsCallBackHandler = Nothing

        If cache.CachedCallBacks.TryGetValue(CStr(callBackID), oCallBackHandler) AndAlso oCallBackHandler IsNot Nothing Then
            oCallBackHandler.ReturnValue = value
        End If
    End Sub

    Private Shared Sub HandleRequestDebugTest(ByVal args As clsWebsocketRequestArgs)
        Dim data As JObject = args.DataItem
        Dim cache = args.Cache
        Dim callBackID As JToken = args.CallBackID
        Dim d = data.GetValue("d").ToString

        ' Writes "d" into the xNetDKPush data point; no callback is involved.
        Dim dk As clsDataKonfig = cache.xNetDKPush
        dk.LastValue = d
    End Sub

    Private Sub HandleConfigLog(ByVal args As clsWebsocketRequestArgs)

        'Nur wenn Debug ausgegeben werden soll
        If _DebugFlag Then
            ' Forwards "d" to the host log kept by _ViewerCache, which requires the handler to
            ' have been built with a clsCache.
            Dim data As JObject = args.DataItem
            Dim cache = args.Cache
            Dim callBackID As JToken = args.CallBackID
            Dim d = data.GetValue("d").ToString
            _ViewerCache.AddHostLogMessage(d)
        End If

    End Sub
End Class
