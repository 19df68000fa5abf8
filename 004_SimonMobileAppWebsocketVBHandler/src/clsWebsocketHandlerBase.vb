' Defines the result and argument objects for host login and init requests, the connection
' settings used to build a websocket URL, and an abstract base handler that routes incoming JSON
' frames to per-method handlers. The handler's constructor asks the subclass for its handler
' dictionary, subscribes to the socket's events, runs a hook, and then creates the sender and
' subscribes to its InitRequestDone event. Each text frame is parsed, its "m" value lowercased and
' looked up in that dictionary, and the matching delegate receives a clsWebsocketRequestArgs whose
' answer object already holds the frame's "c_id". CleanUp undoes these subscriptions and closes
' the socket. Shared helpers then update the cache's data-point dictionary from request payloads.
Imports WebSockets.Common
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports PelnoVia
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent


Public Class clsHostLoginOptions

    Public Property ForceRouter As Boolean
    Public Property IsCancellationAllowed As Boolean

    Public Property CancellationToken As Threading.CancellationToken

    ''' <summary>
    ''' Setting the token through this method also turns IsCancellationAllowed on, while assigning
    ''' CancellationToken directly leaves the flag as it was.
    ''' </summary>
    Public Sub SetCancellationToken(token As Threading.CancellationToken)
        Me.CancellationToken = token
        Me.IsCancellationAllowed = True
    End Sub

End Class

''' <summary>
''' The constructor chosen decides the outcome: the failure constructor leaves ResultingSocket as
''' Nothing and sets both strings to "", and the success constructor leaves both reasons at their
''' enum default.
''' </summary>
Public Class clsHostLoginResultArgs

    ''' <summary>
    ''' When no detail reason is passed, it is recorded as Unknown.
    ''' </summary>
    Public Sub New(unsuccessfulReason As UnsuccessfulHostRequestReason, Optional unsuccessfulDetailReason As UnsuccessfulHostRequestReason = UnsuccessfulHostRequestReason.Unknown)
        _WasSuccessful = False
        _UnsuccessfulReason = unsuccessfulReason
        _UnsuccessfulDetailReason = unsuccessfulDetailReason
        _StartupSchema = ""
        _UserXamlTag = ""
    End Sub
    Public Sub New(socket As IWebsocket, Optional startupschema As String = "", Optional userxamltag As String = "")
        _WasSuccessful = True
        _ResultingSocket = socket
        _StartupSchema = startupschema
        _UserXamlTag = userxamltag
    End Sub

    Public ReadOnly Property WasSuccessful As Boolean
    Public ReadOnly Property ResultingSocket As IWebsocket
    Public ReadOnly Property UnsuccessfulReason As UnsuccessfulHostRequestReason
    Public ReadOnly Property UnsuccessfulDetailReason As UnsuccessfulHostRequestReason
    Public ReadOnly Property StartupSchema As String
    Public ReadOnly Property UserXamlTag As String

End Class

''' <summary>
''' On failure AnswerText and AnswerItem stay Nothing, and on success UnsuccessfulReason keeps its
''' default value, Unknown, the first enum member.
''' </summary>
Public Class clsInitRequestResultArgs

    Public Sub New(unsuccessfulReason As UnsuccessfulInitRequestReason)
        _WasSuccessful = False
        _UnsuccessfulReason = unsuccessfulReason
    End Sub
    Public Sub New(answerText As String, answerItem As JObject)
        _WasSuccessful = True
        _AnswerText = answerText
        _AnswerItem = answerItem
    End Sub

    Public ReadOnly Property WasSuccessful As Boolean
    Public ReadOnly Property AnswerText As String
    Public ReadOnly Property AnswerItem As JObject
    Public ReadOnly Property UnsuccessfulReason As UnsuccessfulInitRequestReason

    Public Enum UnsuccessfulInitRequestReason
        Unknown
        Timeout
        NoPayload
        Cancelled
    End Enum

End Class

Public Class clsWebsocketRequestArgs

    Public Sub New(cache As clsCacheBase, socket As IWebsocket, dataItem As JObject, originalRequestText As String, method As JToken, callBackID As JToken, answerItem As JObject)
        _Cache = cache
        _Socket = socket
        _OriginalRequestText = originalRequestText
        _DataItem = dataItem
        _Method = method
        _CallBackID = callBackID
        ' AnswerItem is the only settable property, so a handler can replace the answer object
        ' that was prepared for it.
        Me.AnswerItem = answerItem
    End Sub

    Public ReadOnly Property Cache As clsCacheBase
    Public ReadOnly Property Socket As IWebsocket

    Public ReadOnly Property OriginalRequestText As String
    Public ReadOnly Property DataItem As JObject
    Public ReadOnly Property Method As JToken
    Public ReadOnly Property CallBackID As JToken

    Public Property AnswerItem As JObject

    ''' <summary>
    ''' The "?." operator makes a Nothing dataItem give Nothing for both the callback id and the
    ''' method, and a missing key also gives Nothing through JObject.GetValue.
    ''' </summary>
    Public Shared Function GenerateRequestArgs(cache As clsCacheBase, socket As IWebsocket, dataItem As JObject, Optional originalRequestText As String = "", Optional answerItem As JObject = Nothing) As clsWebsocketRequestArgs
        Dim callbackID = dataItem?.GetValue("c_id")
        Dim methodValue = dataItem?.GetValue("m")
        Return New clsWebsocketRequestArgs(cache, socket, dataItem, originalRequestText, methodValue, callbackID, answerItem)
    End Function

End Class

Public Class clsWSInitInfo

    Public targetIP As String = ""
    Public targetPort As Integer = 80
    Public targetChannel As String = "simon"

    Public networkname As String = ""
    Public isHost As Boolean = False
    Public logginObj As WebSocketLogger = Nothing

    Public isRemoteConnection As Boolean = False
    Public forceRouterConnection As Boolean = False

    Public AllowedCrossNetworks As String = "*"

    Public Function GetWSURL() As String
        Return "ws://" & targetIP & ":" & targetPort & "/" & targetChannel
    End Function

End Class

Public MustInherit Class clsWebsocketHandlerBase
    Implements IWebsocketHandler

    Public Delegate Sub WebsocketRequestHandler(args As clsWebsocketRequestArgs)

    ''' <summary>
    ''' Lookups use the lowercased "m" value, so keys only match when they are lowercase, unless the
    ''' subclass builds the dictionary with a case-insensitive comparer.
    ''' </summary>
    Protected ReadOnly _AvailableHandler As Dictionary(Of String, WebsocketRequestHandler)
    Protected ReadOnly _Cache As clsCacheBase
    Protected ReadOnly _Socket As IWebsocket
    Protected ReadOnly _Logger As ILogger
    Private _Sender As IWebsocketSender

    Public ReadOnly Property Socket As IWebsocket Implements IWebsocketHandler.Socket
        Get
            Return _Socket
        End Get
    End Property

    Public Property Sender As IWebsocketSender
        Get
            Return _Sender
        End Get
        Protected Set(value As IWebsocketSender)
            _Sender = value
        End Set
    End Property

    ''' <summary>
    ''' The returned sender must not be Nothing, because the constructor subscribes to its
    ''' InitRequestDone event straight away.
    ''' </summary>
    Protected MustOverride Function InitWebsocketSender(cache As clsCacheBase) As IWebsocketSender

    ''' <summary>
    ''' The overridables called here run inside the base constructor, before the derived class's
    ''' field initializers and constructor body, so overrides cannot rely on derived state. The
    ''' socket must not be Nothing, because AddHandler on it would throw.
    ''' </summary>
    Public Sub New(cache As clsCacheBase, socket As IWebsocket, Optional logger As ILogger = Nothing)

        _Cache = cache
        _Socket = socket
        _Logger = logger

        _AvailableHandler = GetRequestHandler()
        AddHandler _Socket.TextReceived, AddressOf Socket_TextReceived

        AddHandler _Socket.ConnectionStateChanged, AddressOf OnWebsocketConnectionStateChanged

        AddHandler _Socket.ConnectionInformationAsEnumChanged, AddressOf OnConnectionInformationAsEnumChanged

        ' This hook runs after the socket events are wired but before the sender exists, which
        ' lets a subclass prepare state that InitWebsocketSender needs.
        BeforeWebsocketSenderInit()
        Me.Sender = InitWebsocketSender(cache)
        AddHandler Me.Sender.InitRequestDone, AddressOf Sender_InitRequestDone

    End Sub

    ''' <summary>
    ''' Closes the socket through ManuallyClose, so the handler owns the socket's lifetime once
    ''' CleanUp is called.
    ''' </summary>
    Public Sub CleanUp() Implements IWebsocketHandler.CleanUp

        If _Socket IsNot Nothing Then
            RemoveHandler _Socket.TextReceived, AddressOf Socket_TextReceived
            RemoveHandler _Socket.ConnectionStateChanged, AddressOf OnWebsocketConnectionStateChanged
            RemoveHandler _Socket.ConnectionInformationAsEnumChanged, AddressOf OnConnectionInformationAsEnumChanged

            _Socket.ManuallyClose()
        End If

        ' Removing the handler covers the case where InitRequestDone never fired; if it did fire,
        ' Sender_InitRequestDone has already removed it, and RemoveHandler on a delegate that is
        ' not attached does nothing.
        If Sender IsNot Nothing Then
            RemoveHandler Sender.InitRequestDone, AddressOf Sender_InitRequestDone
        End If

    End Sub

    Protected MustOverride Function GetRequestHandler() As Dictionary(Of String, WebsocketRequestHandler)
    Protected Overridable Sub BeforeWebsocketSenderInit()
    End Sub

    ''' <summary>
    ''' Called from Sender_InitRequestDone at most once per subscription, because that method
    ''' unsubscribes before it calls this.
    ''' </summary>
    Protected MustOverride Sub OnInitRequestDone(sender As Object, e As clsWebsocketRequestArgs)

    Protected Overridable Sub OnWebsocketConnectionStateChanged(sender As Object, isConnected As Boolean)
    End Sub

    Protected Overridable Sub OnConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation)
    End Sub

    ''' <summary>
    ''' Runs for every frame that has an "m" key, before the dispatch lookup, even when no handler
    ''' matches the method.
    ''' </summary>
    Protected Overridable Sub BeforeSendingRequestMethod(args As clsWebsocketRequestArgs)
    End Sub

#Region "incomming message handle"


    Private Sub Socket_TextReceived(sender As Object, e As WebSockets.Events.TextFrameEventArgs)
        Try
            Dim received As String = e.Text
            ' DirectCast throws for a JSON array or scalar, and empty text deserializes to
            ' Nothing, which makes GetValue throw; both are caught below and the frame is dropped.
            Dim obj As JObject = DirectCast(JsonConvert.DeserializeObject(received), JObject)
            Dim callbackID = obj.GetValue("c_id")
            Dim methodValue = obj.GetValue("m")
            Dim answerObject As New JObject

            ' Frames without a method are ignored and get no reply.
            If methodValue Is Nothing Then Return

            If callbackID IsNot Nothing Then
                ' The callback id is copied as a string into the answer object so a reply built
                ' from it can be matched to this request.
                answerObject.Add("c_id", callbackID.ToString)
            End If

            ' Lowercasing lets "GetData" and "getdata" reach the same dictionary entry.
            Dim method As String = methodValue.ToString.ToLower
            Dim args As clsWebsocketRequestArgs = clsWebsocketRequestArgs.GenerateRequestArgs(_Cache, _Socket, obj, received, answerObject)

            Dim handler As WebsocketRequestHandler = Nothing
            BeforeSendingRequestMethod(args)

            ' Methods with no entry are ignored without any answer.
            If _AvailableHandler.TryGetValue(method, handler) Then
                handler.Invoke(args)
            End If
        Catch ex As Exception
            ' Exceptions thrown by the invoked handler also end up here; without a logger they are
            ' swallowed.
            Me.LogError(ex)
        End Try

    End Sub

    Private Sub Sender_InitRequestDone(sender As Object, e As clsWebsocketRequestArgs)
        ' Only a clsWebsocketSenderBase sender leads to OnInitRequestDone; for other sender types
        ' this handler stays subscribed and the subclass is never called.
        If sender IsNot Nothing AndAlso TypeOf sender Is clsWebsocketSenderBase Then

            RemoveHandler DirectCast(sender, clsWebsocketSenderBase).InitRequestDone, AddressOf Sender_InitRequestDone
            OnInitRequestDone(sender, e)
        End If
    End Sub

#End Region

#Region "Logging"
    Protected Sub LogError(ex As Exception)
        If _Logger IsNot Nothing Then
            _Logger.LogError(ex)
        End If
    End Sub

#End Region

#Region "helper functions"

    ''' <summary>
    ''' The "d" payload is "scenario|value" with an optional trailing timestamp; for a
    ''' dictionary-typed entry every part between the scenario and the timestamp is joined back into
    ''' the value. Only scenarios already present in the cache are updated.
    ''' </summary>
    Protected Shared Sub RealTimeDK(args As clsWebsocketRequestArgs)

        Dim dkCache As ConcurrentDictionary(Of String, clsDataKonfig) = args.Cache.NewDKCacheDictionary
        ' When the dictionary is Nothing, the comparison yields Nothing, and If treats that as
        ' False.
        If dkCache?.Count > 0 Then
            Dim dataStr As String = modWebsocket.TryReadData(args.DataItem, "d")
            If String.IsNullOrWhiteSpace(dataStr) = False Then
                Dim vArr() As String = dataStr.Split("|"c)
                If vArr.Length >= 2 Then 'scenario, 
                    Dim scenario As String = vArr(0)
                    Dim value As String = vArr(1)

                    Dim existingDK As clsDataKonfig = Nothing
                    If dkCache.TryGetValue(scenario, existingDK) Then

                        'Wurde eine Dictionary übertragen?
                        If existingDK.valuetyp = clsDataKonfig.DataKonfigTyp._Dictionary Then

                            ' Example for a dictionary entry: "cfg|a|b|<time>" has four parts, so
                            ' valueCount starts at 3 and drops to 2 when the last part parses as a
                            ' date, giving value "a|b"; "cfg|a|b" keeps valueCount 2 and also
                            ' gives "a|b".
                            Dim lastTimeStr As String = vArr.Last
                            Dim valueCount As Integer = vArr.Count - 1
                            Dim dt As DateTime = Date.Now
                            ' This check uses Date.TryParse, while SetLastValueUpdate uses
                            ' modExtensions.FromWebsocketToDateTime, so the two can judge the last
                            ' part differently.
                            If Date.TryParse(lastTimeStr, dt) Then valueCount = valueCount - 1
                            value = ""
                            Dim isFirstValue As Boolean = True

                            For i As Integer = 1 To valueCount
                                If isFirstValue Then
                                    value = vArr(i)
                                    isFirstValue = False
                                Else
                                    value = value & "|" & vArr(i)
                                End If
                            Next

                        End If

                        existingDK.LastValue = value
                        ' Receives the full split array, so any array with three or more parts has
                        ' its last element tried as the update time, including a plain value such
                        ' as "x|1|2".
                        SetLastValueUpdate(existingDK, vArr)

                    End If
                End If

            End If
        End If
    End Sub

    Protected Shared Sub HandleRequestDKsComp(args As clsWebsocketRequestArgs)
        'mobile compatible
        HandleRequestDKsCompRequestReturnCreatedDKs(args)
    End Sub

    ''' <summary>
    ''' Reads the "datenpunkte" field as a compressed, serialized collection. Names not yet cached
    ''' are added and returned to the caller, and names already cached have their type, typed last
    ''' value and update time refreshed in place. An empty or unreadable payload returns an empty
    ''' list.
    ''' </summary>
    Protected Shared Function HandleRequestDKsCompRequestReturnCreatedDKs(args As clsWebsocketRequestArgs) As List(Of clsDataKonfig)
        Dim inputNET As JObject = args.DataItem
        Dim cache As clsCacheBase = args.Cache

        Dim returnList As New List(Of clsDataKonfig)
        Dim dks As ObservableCollection(Of clsDataKonfig) = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(inputNET, "datenpunkte")
        If dks Is Nothing OrElse dks.Count = 0 Then
            Return returnList
        End If

        For Each dk In dks
            Dim existingDK As clsDataKonfig = Nothing
            ' The lookup and the add are separate calls, and the entry is added to returnList
            ' whatever TryAdd returns.
            If cache.NewDKCacheDictionary.TryGetValue(dk.sName, existingDK) = False Then
                cache.NewDKCacheDictionary.TryAdd(dk.sName, dk)
                returnList.Add(dk)

            Else
                existingDK.valuetyp = dk.valuetyp
                ' The Parse calls throw on text that is not a number; the exception leaves the
                ' loop, so later items are not processed, and it is logged by Socket_TextReceived
                ' when the call comes through a frame.
                Select Case existingDK.valuetyp
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        ' Boolean values are expected as integer text such as "0" or "1"; "true"
                        ' would throw here.
                        existingDK.lastvaluebool = Integer.Parse(dk.LastValue)
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        existingDK.lastvalueint = Long.Parse(dk.LastValue)
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        existingDK.lastvaluenumeric = Double.Parse(dk.LastValue)
                    Case clsDataKonfig.DataKonfigTyp._String
                        existingDK.lastvaluetext = dk.LastValue
                    Case clsDataKonfig.DataKonfigTyp._Dictionary 'REMARK: there is evaluated differently
                        existingDK.lastvaluetext = dk.LastValue
                    ' Entries of type _nix keep their old typed values, though their type and
                    ' update time are still overwritten.
                    Case clsDataKonfig.DataKonfigTyp._nix
                End Select

                existingDK.lastvalueupdate = dk.lastvalueupdate 'HACK: das sollte direkt über updatedatapoint passieren
                ' Called after the typed value and timestamp have been set on the cached object,
                ' with the incoming object as its second argument.
                cache.OverrideDKProperties(existingDK, dk)

            End If
        Next

        Return returnList
    End Function

    ''' <summary>
    ''' checks if last value update is valid datetime
    ''' shifts valuearr index by 1 if valid date time
    ''' </summary>
    ''' <param name="outDK">already existing datakonfig object</param>
    ''' <param name="splittedValues">values splitted</param>
    ''' <remarks></remarks>
    Private Shared Sub SetLastValueUpdate(outDK As clsDataKonfig, splittedValues() As String)

        ' The timestamp is read only from the last element. If it is missing or does not convert, the
        ' current time is used.
        Dim hasDate As Boolean = splittedValues IsNot Nothing AndAlso splittedValues.Length >= 3
        Dim hasDateErrors As Boolean = False
        Dim outDate As Date?

        ' Two-part arrays never carry a time, so a plain "scenario|value" update always receives
        ' the current time.
        If hasDate Then
            outDate = modExtensions.FromWebsocketToDateTime(splittedValues(splittedValues.Length - 1))
            If outDate Is Nothing Then hasDateErrors = True

        End If

        If (hasDate = False OrElse hasDateErrors = True) Then
            outDate = Date.Now
        End If

        ' The fallback to Date.Now here only matters if outDate were still Nothing, which the
        ' previous block already rules out.
        outDK.lastvalueupdate = If(outDate, Date.Now)

    End Sub

    ''' <summary>
    ''' Each step of the "?." chain may be Nothing, and then nothing changes; a "d" value that
    ''' cannot convert to Double makes CType throw to the caller.
    ''' </summary>
    Protected Shared Sub ChangeWebsocketVersion(args As clsWebsocketRequestArgs)

        Dim socket As WebSocketBase = args?.Socket?.GetActiveClient
        Dim VersionToken As JToken = args?.DataItem?.GetValue("d")

        If socket IsNot Nothing AndAlso VersionToken IsNot Nothing Then
            socket._partnerWebsocketVersion = CType(VersionToken, Double)
        End If

    End Sub


    ''' <summary>
    ''' Each UpdateCollectionIfKeyExists overload forwards unchanged to modWebsocket; they differ
    ''' only in the collection type and in taking either an ILogger or a logging Action.
    ''' </summary>
    Protected Shared Sub UpdateCollectionIfKeyExists(Of T)(ByVal targetCollection As ObservableCollection(Of T), ByVal dataObject As JObject, ByVal dataIdentifier As String, Optional logger As ILogger = Nothing)
        modWebsocket.UpdateCollectionIfKeyExists(targetCollection, dataObject, dataIdentifier, logger)
    End Sub

    Protected Shared Sub UpdateCollectionIfKeyExists(Of T)(ByVal targetCollection As ObservableCollection(Of T), ByVal dataObject As JObject, ByVal dataIdentifier As String, ByVal loggingAction As Action(Of String))
        modWebsocket.UpdateCollectionIfKeyExists(targetCollection, dataObject, dataIdentifier, loggingAction)

    End Sub


    Protected Shared Sub UpdateCollectionIfKeyExists(targetCollection As ConcurrentDictionary(Of String, clsDataKonfig), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing, Optional isSecondDictionary As Boolean = False)
        modWebsocket.UpdateCollectionIfKeyExists(targetCollection, dataObject, dataIdentifier, logger, isSecondDictionary)
    End Sub

    ''' <summary>
    ''' Each tuple pairs a target dictionary with a string function; the pairs and the remaining
    ''' arguments are passed unchanged to modWebsocket.
    ''' </summary>
    Protected Shared Sub UpdateCollectionsIfKeyExists(
                                                   targetCollectionFuncTuples As List(Of (targetCollection As ConcurrentDictionary(Of String, clsDataKonfig), Value As Func(Of String, String))),
                                                   dataObject As JObject,
                                                   dataIdentifier As String,
                                                   Optional logger As ILogger = Nothing)

        modWebsocket.UpdateCollectionsIfKeyExists(targetCollectionFuncTuples, dataObject, dataIdentifier, logger)
    End Sub


    Protected Shared Sub UpdateCollectionIfKeyExists(targetCollection As ConcurrentDictionary(Of String, clsDataKonfig), dataObject As JObject, dataIdentifier As String, loggingAction As Action(Of String))
        modWebsocket.UpdateCollectionIfKeyExists(targetCollection, dataObject, dataIdentifier, loggingAction)
    End Sub

    ''' <summary>
    ''' These overloads forward to modWebsocket, one for a generic BlockingCollection and one for
    ''' the data-point dictionary with its isSecondDictionary flag.
    ''' </summary>
    Protected Shared Sub UpdateMyCollection(Of T)(ByVal myTargetCollection As BlockingCollection(Of T), ByVal mySourceCollection As ObservableCollection(Of T))
        modWebsocket.UpdateMyCollection(myTargetCollection, mySourceCollection)
    End Sub

    Protected Shared Sub UpdateMyCollection(ByVal myTargetCollection As ConcurrentDictionary(Of String, clsDataKonfig), ByVal mySourceCollection As ObservableCollection(Of clsDataKonfig), Optional isSecondDictionary As Boolean = False)
        modWebsocket.UpdateMyCollection(myTargetCollection, mySourceCollection, isSecondDictionary)
    End Sub

    ''' <summary>
    ''' Used by HandleRequestDKsCompRequestReturnCreatedDKs to read compressed, serialized payload
    ''' fields; the result for missing or unreadable data depends on modWebsocket.
    ''' </summary>
    Protected Shared Function TryReadDataDecompressAndDeserialize(Of TOut)(dataItem As JObject, dataIdentifier As String) As TOut
        Return modWebsocket.TryReadDataDecompressAndDeserialize(Of TOut)(dataItem, dataIdentifier)
    End Function
#End Region

End Class
