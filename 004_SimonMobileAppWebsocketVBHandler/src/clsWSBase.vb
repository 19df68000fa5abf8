' Abstract base for a websocket connection wrapper: it holds the active client, builds and sends
' JSON messages, tracks whether the connection is usable and raises events to subscribers. Setting
' ConnectionUsable runs CheckIfConnectionUseable, which on a real change adjusts the ping timer
' interval, turns a "trying to connect" info state into its matching "connected" state and then
' dispatches the connection state event. Info and state events are posted to the stored
' SynchronizationContext, or raised inline when there is none. Subclasses supply Init, reached
' through InitConnection, and CloseAllConnections, reached through ManuallyClose.
Imports System.ComponentModel
Imports Newtonsoft.Json.Linq
Imports SiMon_Logging
Imports WebSockets.Common
Imports WebSockets.Events
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports PelnoVia

Public MustInherit Class clsWSBase
    Implements INotifyPropertyChanged
    Implements IWebsocket

    Public Event TextReceived(sender As Object, e As TextFrameEventArgs) Implements IWebsocket.TextReceived
    Public Event JObjectReceived(sender As Object, e As JObject) Implements IWebsocket.JObjectReceived
    Public Event ConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation) Implements IWebsocket.ConnectionInformationAsEnumChanged
    Public Event ConnectionStateChanged(ByVal sender As Object, ByVal isConnected As Boolean) Implements IWebsocket.ConnectionStateChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private LogWrapper As clsMainLogger

    ''' <summary>
    ''' Captured from the thread that creates the instance; on a thread without a context this is
    ''' Nothing, so the info and state events are raised synchronously on whichever thread changed
    ''' the value.
    ''' </summary>
    Dim context As SynchronizationContext = SynchronizationContext.Current

    Public Sub New(NewInitInfo As clsWSInitInfo)
        InitInfo = NewInitInfo

        If InitInfo.logginObj Is Nothing Then
            ' MyGUID is already set here, because field initializers run before the constructor
            ' body, so each instance gets its own default log name. The new logger is written back
            ' into the passed InitInfo object.
            InitInfo.logginObj = New WebSocketLogger(New clsMainLogger(True, True, "clsWSBaseLog_" & MyGUID.ToString, clsMainLogger.LoggerPlatform.NET, True))
        End If

        ' Every LogError and LogInfo call goes through this wrapper and does nothing if it is
        ' Nothing.
        LogWrapper = InitInfo.logginObj.GetLogWrapper

    End Sub

    Public Sub InitConnection() Implements IWebsocket.InitConnection
        Init()
    End Sub

    ''' <summary>
    ''' Called only through InitConnection.
    ''' </summary>
    Protected MustOverride Sub Init()

    Protected pingMessage As String = ""
    Protected pingAnswer As String = ""

    ''' <summary>
    ''' This class never creates the timer; CheckIfConnectionUseable only changes its interval when
    ''' one has been assigned.
    ''' </summary>
    Public WebSocketPingTimer As System.Timers.Timer = Nothing
    ''' <summary>
    ''' Milliseconds, as System.Timers.Timer uses them: 1000 ms while the connection is not usable.
    ''' </summary>
    Public PingTimerInterval As Double = 1000

    ''' <summary>
    ''' 5000 ms once the connection becomes usable.
    ''' </summary>
    Public PingTimerIntervalAfterConnect As Double = 5000

    Public InitInfo As clsWSInitInfo = Nothing

    Public activeClient As WebSocketBase = Nothing

    Public MyGUID As Guid = GuidGen()

    Public Function GetActiveClient() As WebSocketBase Implements IWebsocket.GetActiveClient
        Return activeClient
    End Function

    Private Shared GuidLock As New Object()

    ''' <summary>
    ''' Last usable state that was acted on; because it starts False, an initial ConnectionUsable =
    ''' False triggers nothing, while the first True does.
    ''' </summary>
    Dim oldConnectionState As Boolean = False

    Protected Sub OnPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional name As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' The value is passed as Post state, so the handler receives the value from the moment of the
    ''' change even though it runs later.
    ''' </summary>
    Private Sub OnConnectionInformationChangedPost(e As enumConnectionInformation)
        If context IsNot Nothing Then
            context.Post(AddressOf OnConnectionInformationChanged, e)
        Else
            OnConnectionInformationChanged(e)
        End If
    End Sub

    Private Sub OnConnectionInformationChanged(e As enumConnectionInformation)
        RaiseEvent ConnectionInformationAsEnumChanged(Me, e)
    End Sub

    Private Sub OnConnectionStateChanged(isConnected As Boolean)
        RaiseEvent ConnectionStateChanged(Me, isConnected)
    End Sub

    ''' <summary>
    ''' Logs the new state and the current info value before dispatching; any failure is logged
    ''' rather than thrown to the setter.
    ''' </summary>
    Private Sub OnConnectionStateChangedPost(isConnected As Boolean)
        Try
            LogInfo($"ConnectionUseableStateChanged to: {isConnected}")
            LogInfo($"Further connection information: {ConnectionInformationEnumValue.ToString}")
            If context IsNot Nothing Then
                context.Post(AddressOf OnConnectionStateChanged, isConnected)
            Else
                OnConnectionStateChanged(isConnected)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needed because VB allows RaiseEvent only in the declaring class, so subclasses raise
    ''' received data through these helpers.
    ''' </summary>
    Protected Sub RaiseEventTextReceived(sender As Object, e As TextFrameEventArgs)
        RaiseEvent TextReceived(sender, e)
    End Sub


    Protected Sub RaiseEventJObjectReceived(sender As Object, e As JObject)
        RaiseEvent JObjectReceived(sender, e)
    End Sub

    ''' <summary>
    ''' Shared lock, so instances created on several threads generate their IDs one at a time.
    ''' </summary>
    Private Shared Function GuidGen() As Guid
        SyncLock GuidLock
            Return Guid.NewGuid()
        End SyncLock
    End Function

    Private _wasManuallyKilled As Boolean = False

    ''' <summary>
    ''' Raises PropertyChanged on every set, even when the value is unchanged.
    ''' </summary>
    Public Property WasManuallyKilled As Boolean Implements IWebsocket.WasManuallyKilled
        Get
            Return _wasManuallyKilled
        End Get
        Set(value As Boolean)
            _wasManuallyKilled = value
            OnPropertyChanged("WasManuallyKilled")
        End Set
    End Property

    Private _ConnectionInformationEnumValue As enumConnectionInformation = enumConnectionInformation.wsConnInfo_unknown

    Public Property ConnectionInformationEnumValue As enumConnectionInformation Implements IWebsocket.ConnectionInformationEnumValue
        Get
            Return _ConnectionInformationEnumValue
        End Get
        Set(value As enumConnectionInformation)
            ' Equal values are ignored, so neither PropertyChanged nor the info event fires twice
            ' for the same state.
            If Not value = _ConnectionInformationEnumValue Then
                _ConnectionInformationEnumValue = value
                OnPropertyChanged("ConnectionInformationEnumValue")
                OnConnectionInformationChangedPost(_ConnectionInformationEnumValue)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Example: info is tryingToConnectLocal and ConnectionUsable becomes True; the old state flips
    ''' False to True, the timer interval becomes 5000, info becomes connectedLocal and True is
    ''' dispatched. Setting True again does nothing. Going False resets the interval to 1000 and
    ''' dispatches False, but leaves the info value unchanged.
    ''' </summary>
    Private Sub CheckIfConnectionUseable()
        Try
            Dim myConnectionUseable As Boolean = ConnectionUsable

            If Not oldConnectionState = myConnectionUseable Then
                oldConnectionState = myConnectionUseable
                If WebSocketPingTimer IsNot Nothing Then
                    If myConnectionUseable Then
                        WebSocketPingTimer.Interval = PingTimerIntervalAfterConnect
                    Else
                        WebSocketPingTimer.Interval = PingTimerInterval
                    End If
                End If

                If myConnectionUseable Then
                    Select Case ConnectionInformationEnumValue
                        Case enumConnectionInformation.wsConnInfo_tryingToConnectLocal
                            SetConnectionInformation(enumConnectionInformation.wsConnInfo_connectedLocal)
                        Case enumConnectionInformation.wsConnInfo_tryingToConnectPunchThrough
                            SetConnectionInformation(enumConnectionInformation.wsConnInfo_connectedPunchThrough)
                        Case enumConnectionInformation.wsConnInfo_tryingToConnectToRouter
                            SetConnectionInformation(enumConnectionInformation.wsConnInfo_connectedRouter)
                        ' Any other value, including one already in a connected state, is reset to
                        ' unknown.
                        Case Else
                            SetConnectionInformation(enumConnectionInformation.wsConnInfo_unknown)
                    End Select
                End If
                ' The info change has already been dispatched at this point, so the info event is
                ' issued before the state event.
                OnConnectionStateChangedPost(myConnectionUseable)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private _connectionUseable As Boolean

    Public Property ConnectionUsable As Boolean Implements IWebsocket.ConnectionUsable
        Get
            Return _connectionUseable
        End Get
        Set(value As Boolean)
            ' Stored and reported unconditionally; duplicate values are filtered later by
            ' oldConnectionState.
            _connectionUseable = value
            OnPropertyChanged("ConnectionUsable")
            CheckIfConnectionUseable()
        End Set
    End Property


    Private _WSConnectionType As WSConnectionType

    Public Property WSConnectionType As WSConnectionType
        Get
            Return _WSConnectionType
        End Get
        Set(value As WSConnectionType)
            _WSConnectionType = value
            OnPropertyChanged("WSConnectionType")
        End Set
    End Property

    Protected MustOverride Sub CloseAllConnections()

    Private _skipPingTimer As Boolean = False

    Public Property skipPingTimer As Boolean
        Get
            Return _skipPingTimer
        End Get
        Set(value As Boolean)
            _skipPingTimer = value
            OnPropertyChanged("skipPingTimer")
        End Set
    End Property

    Private _lastreceivedPing As Double

    Public Property LastReceivedPing As Double Implements IWebsocket.LastReceivedPing
        Get
            Return _lastreceivedPing
        End Get
        Set(value As Double)
            _lastreceivedPing = value
            OnPropertyChanged("LastReceivedPing")
        End Set
    End Property

    ''' <summary>
    ''' Builds a JSON object with keys m, c_id and clientID, the value under nameforvalue when it is
    ''' not empty, and then each extra pair. The callback id is returned in every path, so callers
    ''' can match replies.
    ''' </summary>
    Public Function SendWebSocket(myClient As WebSocketBase, method As String, Optional value As String = "", Optional callbackid As String = "", Optional nameforvalue As String = "value", Optional parameterKeyValues As Dictionary(Of String, String) = Nothing) As String
        Try
            ' Messages of 1,000,000 characters or more also write a timestamped line to the
            ' console.
            If value.Length >= 1000000 Then
                Console.WriteLine("### " & DateTime.Now.ToString & " SendWebSocket called ###")
            End If

            Dim myMessage As New JObject()

            ' An empty id is replaced by a new GUID before the client check, so a fresh id comes
            ' back even when nothing is sent.
            If callbackid = "" Then callbackid = Guid.NewGuid.ToString

            If myClient Is Nothing Then Return callbackid

            myMessage.Add("m", method)
            myMessage.Add("c_id", callbackid.ToString)

            myMessage.Add("clientID", myClient.WebSocketServiceID)

            If value <> "" Then myMessage.Add(nameforvalue, value)

            ' JObject.Add throws on a key that is already present, so a pair named m, c_id,
            ' clientID or the value name drops the whole message into the catch below.
            If parameterKeyValues IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, String) In parameterKeyValues
                    myMessage.Add(kvp.Key, kvp.Value)
                Next
            End If

            myClient.Send(myMessage.ToString, False)

            myMessage = Nothing

        Catch ex As Exception
            ' Only a generic message is logged; the caught exception itself is not passed on.
            LogError(New Exception("[Websocket] error on send websocket message"))
        End Try

        Return callbackid

    End Function

    ''' <summary>
    ''' Same as the overload above, using activeClient, which may be Nothing, in which case no
    ''' message is sent.
    ''' </summary>
    Public Function SendWebSocket(method As String, Optional value As String = "", Optional callbackid As String = "", Optional nameforvalue As String = "value", Optional parameterKeyValues As Dictionary(Of String, String) = Nothing) As String Implements IWebsocket.SendWebSocket
        Try
            callbackid = SendWebSocket(activeClient, method, value, callbackid, nameforvalue, parameterKeyValues)
        Catch ex As Exception
            LogError(ex)
        End Try
        Return callbackid
    End Function

    ''' <summary>
    ''' A Nothing client causes an exception that is caught and logged with a generic message.
    ''' </summary>
    Public Sub Send(myClient As WebSocketBase, input As String, Optional alreadyEncrypted As Boolean = False)
        Try
            myClient.Send(input, alreadyEncrypted)
        Catch ex As Exception
            LogError(New Exception("[Websocket] error on send websocket message"))
        End Try
    End Sub

    Public Sub Send(input As String, Optional alreadyEncrypted As Boolean = False) Implements IWebsocket.Send
        Try
            Send(activeClient, input, alreadyEncrypted)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Affects only events posted after the change; callbacks already queued stay on the old
    ''' context.
    ''' </summary>
    Public Sub ChangeSyncContext(newContext As SynchronizationContext)
        Try
            context = newContext
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is set first, so it already reads True while CloseAllConnections runs.
    ''' </summary>
    Public Sub ManuallyClose() Implements IWebsocket.ManuallyClose
        Try
            WasManuallyKilled = True
            CloseAllConnections()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Failures inside the logger are swallowed so that logging can never throw into callers.
    ''' </summary>
    Public Sub LogError(ex As Exception)
        Try
            If LogWrapper IsNot Nothing Then
                LogWrapper.LogError(ex)
            End If
        Catch
        End Try
    End Sub

    Public Sub LogInfo(info As String)
        Try
            If LogWrapper IsNot Nothing Then
                ' Each entry is prefixed with this instance's GUID so logs from several
                ' connections can be told apart.
                LogWrapper.LogInfo($"[{MyGUID}]: {info}")
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the target's contents: it is cleared, then refilled in source order.
    ''' </summary>
    Public Shared Sub UpdateMyCollection(Of T)(myTargetCollection As ObservableCollection(Of T), mySourceCollection As ObservableCollection(Of T))
        myTargetCollection.Clear()
        For Each item In mySourceCollection
            myTargetCollection.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' BlockingCollection has no Clear, so items are appended to whatever the target already holds.
    ''' </summary>
    Public Shared Sub UpdateMyCollection(Of T)(myTargetCollection As BlockingCollection(Of T), mySourceCollection As ObservableCollection(Of T))
        For Each item In mySourceCollection
            myTargetCollection.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Both helpers simply forward to modWebsocket.
    ''' </summary>
    Public Shared Function CompressString(text As String) As String
        Return modWebsocket.CompressString(text)
    End Function

    Public Shared Function DecompressString(compressedText As String) As String
        Return modWebsocket.DecompressString(compressedText)
    End Function

    Public Function TryReadData(myData As JObject, valueToRead As String) As String
        Dim ret As String = ""

        Try
            ' GetValue returns Nothing for a missing key, so ToString throws; that is logged and
            ' "" is returned, which cannot be told apart from an empty value. Nested objects come
            ' back as JSON text.
            ret = myData.GetValue(valueToRead).ToString
        Catch ex As Exception
            LogError(ex)
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Returns the first DescriptionAttribute text on the enum member, or the member name when it
    ''' has none.
    ''' </summary>
    Public Function GetEnumDescription(EnumConstant As [Enum]) As String
        Dim fi = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Dim attributes() As DescriptionAttribute = DirectCast(fi.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), DescriptionAttribute())
        If attributes.Length > 0 Then
            Return attributes(0).Description
        Else
            Return EnumConstant.ToString()
        End If
    End Function

    ''' <summary>
    ''' Goes through the property setter, so the change-only check and the posted info event both
    ''' apply.
    ''' </summary>
    Protected Sub SetConnectionInformation(input As enumConnectionInformation)
        Try
            ConnectionInformationEnumValue = input
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

End Class
