' Holds shared helpers for data configs and the websocket traffic of the base class.
' AddTempDataKonfig builds a config and registers it through DKCacheAdd in _newDataConfigCache,
' and FindDKForFormel collects the config names a formula refers to. Incoming text from the router
' client or from the own server is parsed to JSON and passed to CalcWebsocketMessage, which
' dispatches on the lower-cased "m" field; any non-empty answer goes back on the same connection.
' Outgoing changes run through SendDK2WebsocketAsync on the thread pool: SetValue detects a
' change, GetCompleteDataKonfig builds a client form and a redundancy-host form, and
' WebsocketSendFunction picks one per connection before the router is told. XML Serialize and
' Deserialize pair through GenerateStreamFromString.
Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json.Linq
Imports Simon_MobileAppWebsocketVBHandler
Imports PelnoVia
Imports WebSockets.Client
Imports WebSockets.Common
Imports WebSockets.Events
Imports WebSockets.Server

Partial Public MustInherit Class SQLDBHandlingBase

#Region "Utils_func"

#Region "DataKOnfigTEMP"
    ''' <summary>
    ''' Builds a config with ID -1, ToRefresh 0, history 0 and FilterOUT 1, stores Value in the
    ''' last-value field that matches valtyp, and registers it in the cache. An empty Value becomes
    ''' "0" for the Bool, Integer, String and Numeric branches. Any conversion failure makes the
    ''' function return Nothing before anything is cached. The returned object is ret even when the
    ''' cache already held an entry of that name and kept it.
    ''' </summary>
    Public Function AddTempDataKonfig(ByVal Bez As String, ByVal sName As String, ByVal Value As String, ByVal maxValue As Int64, ByVal minValue As Int64, ByVal valueChangeRange As Int64,
                                  ByVal valueChangeTimeRange As Int64, Optional ByVal valtyp As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._String, Optional einheit As String = "") As clsDataKonfig
        Dim ret As New clsDataKonfig
        Try
            ret.bez = Bez
            ret.ID = -1
            ret.sName = sName
            ret.ToRefresh = 0
            ret.history = 0
            ret.FilterOUT = 1
            ret.maxValue = maxValue
            ret.minValue = minValue
            ret.valueChangeRange = valueChangeRange
            ret.valueChangeTimeRange = valueChangeTimeRange
            ret.Einheit = einheit
            Select Case valtyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    ' Convert.ToInt32 accepts "0" or "1" here, but "True" or "1.5" throws, and the
                    ' function then returns Nothing.
                    If Value = "" Then Value = "0"
                    ret.lastvaluebool = Convert.ToInt32(Value)
                    ret.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
                Case clsDataKonfig.DataKonfigTyp._Integer
                    If Value = "" Then Value = "0"
                    ret.lastvalueint = Convert.ToInt32(Value)
                    ret.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
                Case clsDataKonfig.DataKonfigTyp._String
                    If Value = "" Then Value = "0"
                    ret.lastvaluetext = Value
                    ret.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    If Value = "" Then Value = "0"
                    ' Numeric values also go through Convert.ToInt32, so "3" is stored as 3 while
                    ' "3.5" makes the function return Nothing.
                    ret.lastvaluenumeric = Convert.ToInt32(Value)
                    ret.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
                Case clsDataKonfig.DataKonfigTyp._String
                    ret.lastvaluetext = Value
                    ret.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._String
                    ret.lastvaluetext = Value
                    ret.valuetyp = clsDataKonfig.DataKonfigTyp._String
            End Select
            ' DKCacheAdd may ignore ret when the name is already cached, so callers should look up
            ' the cache entry rather than rely on ret being the stored object.
            DKCacheAdd(ret)
        Catch ex As Exception
            ret = Nothing
        End Try
        Return ret
    End Function


#End Region

    ''' <summary>
    ''' Registers a config under its sName. An unknown name is added. An existing entry whose ID is
    ''' -1337 is overwritten property by property from DK, so the same object instance stays in the
    ''' cache and any reference to it sees the new values. Any other existing entry wins, and DK is
    ''' dropped.
    ''' </summary>
    Public Sub DKCacheAdd(ByVal DK As clsDataKonfig)
        Try
            If IsNothing(DK) Then Exit Sub
            Dim existingEntry As clsDataKonfig = Nothing
            If _newDataConfigCache.TryGetValue(DK.sName, existingEntry) Then
                If existingEntry.ID = -1337 Then
                    Dim myProperties = existingEntry.GetType.GetProperties
                    For Each prop In myProperties
                        Try
                            ' Indexed properties need index arguments for GetValue and SetValue,
                            ' so they are skipped. A property that cannot be set throws, and that
                            ' property is skipped silently.
                            If prop.GetIndexParameters.Count > 0 Then Continue For
                            prop.SetValue(existingEntry, prop.GetValue(DK))
                        Catch ex As Exception

                        End Try

                    Next
                Else
                    Exit Sub
                End If
            Else
                ' TryAdd leaves the cache unchanged if the key is present by then.
                _newDataConfigCache.TryAdd(DK.sName, DK)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the distinct config names a formula refers to, in three syntaxes: SI.Wert("name") or
    ''' SI.DKBeforeLastValue("name"), &lt;&lt;name&gt;&gt;, and {{name}}. Each reference found is
    ''' replaced in the local copy by $DataKonfig:name$, so the next IndexOf finds the next
    ''' reference. The rewritten text is not handed back. On an exception, such as a Nothing
    ''' formula, the error is logged and the names collected so far are returned.
    ''' </summary>
    Public Function FindDKForFormel(ByVal formelText As String) As ObjectModel.ObservableCollection(Of String)
        Dim ret As New ObjectModel.ObservableCollection(Of String)
        Try
            If (formelText.Contains("SI.Wert(""") Or formelText.Contains("SI.DKBeforeLastValue(""")) And formelText.Contains(""")") Then
                Dim myStart As Long = 0
                Dim myEnd As Long = 0
                ' 9 is the length of SI.Wert(" and 22 is the length of SI.DKBeforeLastValue(", so
                ' the name starts right after the opening quote.
                Dim myOffset As Long = 9
                'Position finden
                myStart = formelText.IndexOf("SI.Wert(""")
                ' All SI.Wert calls are taken first; SI.DKBeforeLastValue is searched for only
                ' when no SI.Wert is left.
                If myStart < 0 Then
                    myStart = formelText.IndexOf("SI.DKBeforeLastValue(""")
                    myOffset = 22
                End If
                myEnd = formelText.IndexOf(""")")
                Dim offset As Long = formelText.IndexOf(""")", Convert.ToInt32(myStart))
                Do While (myStart >= 0 And myEnd >= 0)
                    If myEnd > myStart Then
                        ' Worked example: for SI.Wert("Temp")+1, myStart is 0 and myEnd is 13, the
                        ' position of the closing ". The substring is (9, 13-0-9=4), which gives
                        ' Temp.
                        Dim bez As String = formelText.Substring(Convert.ToInt32(myStart + myOffset), Convert.ToInt32(myEnd - myStart - myOffset))
                        If Not ret.Contains(bez) Then
                            ret.Add(bez)
                        End If
                        ' The +2 also removes the two closing characters ", so the whole call from
                        ' S to ) is replaced. In the example that is Remove(0, 15), and the text
                        ' becomes $DataKonfig:Temp$+1.
                        formelText = formelText.Remove(Convert.ToInt32(myStart), Convert.ToInt32(myEnd - myStart + 2))
                        formelText = formelText.Insert(Convert.ToInt32(myStart), "$DataKonfig:" & bez & "$")
                        myStart = formelText.IndexOf("SI.Wert(""")
                        myOffset = 9
                        If myStart < 0 Then
                            myStart = formelText.IndexOf("SI.DKBeforeLastValue(""")
                            myOffset = 22
                        End If
                        ' The closing marker is searched from the start again, which can land
                        ' before the next opening marker. The Else branch then searches again from
                        ' myStart.
                        myEnd = formelText.IndexOf(""")")
                    Else
                        ' If no closer follows myStart, IndexOf gives -1 and the loop ends,
                        ' leaving that reference uncollected.
                        myEnd = formelText.IndexOf(""")", Convert.ToInt32(myStart))
                    End If
                Loop
            End If
            If formelText.Contains("<<") And formelText.Contains(">>") Then
                Dim myStart As Long = 0
                Dim myEnd As Long = 0
                'Position finden
                myStart = formelText.IndexOf("<<")
                myEnd = formelText.IndexOf(">>")
                Dim offset As Long = formelText.IndexOf(">>", Convert.ToInt32(myStart))
                Do While (myStart >= 0 And myEnd >= 0)
                    If myEnd > myStart Then
                        ' Two-character delimiters give an offset of 2. For <<A>>+1, myStart is 0
                        ' and myEnd is 3, so the substring (2, 1) is A and Remove(0, 5) drops
                        ' <<A>>.
                        Dim bez As String = formelText.Substring(Convert.ToInt32(myStart + 2), Convert.ToInt32(myEnd - myStart - 2))
                        If Not ret.Contains(bez) Then
                            ret.Add(bez)
                        End If
                        formelText = formelText.Remove(Convert.ToInt32(myStart), Convert.ToInt32(myEnd - myStart + 2))
                        formelText = formelText.Insert(Convert.ToInt32(myStart), "$DataKonfig:" & bez & "$")
                        myStart = formelText.IndexOf("<<")
                        myEnd = formelText.IndexOf(">>")
                    Else
                        myEnd = formelText.IndexOf(">>", Convert.ToInt32(myStart))
                    End If
                Loop
            End If
            ' Same scan for the {{name}} syntax. It runs after the earlier replacements, so the
            ' inserted $DataKonfig:...$ markers are not matched again.
            If formelText.Contains("{{") And formelText.Contains("}}") Then
                Dim myStart As Long = 0
                Dim myEnd As Long = 0
                'Position finden
                myStart = formelText.IndexOf("{{")
                myEnd = formelText.IndexOf("}}")
                Dim offset As Long = formelText.IndexOf("}}", Convert.ToInt32(myStart))
                Do While (myStart >= 0 And myEnd >= 0)
                    If myEnd > myStart Then
                        Dim bez As String = formelText.Substring(Convert.ToInt32(myStart + 2), Convert.ToInt32(myEnd - myStart - 2))
                        If Not ret.Contains(bez) Then
                            ret.Add(bez)
                        End If
                        formelText = formelText.Remove(Convert.ToInt32(myStart), Convert.ToInt32(myEnd - myStart + 2))
                        formelText = formelText.Insert(Convert.ToInt32(myStart), "$DataKonfig:" & bez & "$")
                        myStart = formelText.IndexOf("{{")
                        myEnd = formelText.IndexOf("}}")
                    Else
                        myEnd = formelText.IndexOf("}}", Convert.ToInt32(myStart))
                    End If
                Loop
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Writes a REALTIME line with the local long time through LogError, wrapped in an exception.
    ''' Failures of the logger itself are ignored.
    ''' </summary>
    Public Sub MyFastLog(ByVal myMessage As String)
        Try
            LogError(New Exception($"REALTIME: {Date.Now.ToLongTimeString} {myMessage}"))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes s as UTF-16 into a memory stream and rewinds it so a reader starts at the first byte.
    ''' StreamWriter puts the UTF-16 byte order mark first, which lets XmlReader detect the
    ''' encoding. The writer is not disposed, because disposing it would close the returned stream.
    ''' Returns Nothing on failure.
    ''' </summary>
    Public Function GenerateStreamFromString(ByVal s As String) As Stream
        Try
            Dim stream As New MemoryStream()
            Dim writer As New StreamWriter(stream, Encoding.Unicode)
            writer.Write(s)
            writer.Flush()
            stream.Position = 0
            Return stream
        Catch ex As Exception
            LogError(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetLocalIPv4Addresses() As IPAddress()
        Dim ret = New IPAddress() {}
        Try
            ' Resolves the machine's own host name through DNS, so the result depends on name
            ' resolution. Errors are logged and give an empty array.
            Dim myAllHostAdr() As IPAddress = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList
            ' Keeps only IPv4 addresses that are not loopback; IPv6 and 127.x entries are dropped.
            ret = Array.FindAll(myAllHostAdr, Function(ip) ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork AndAlso Not Net.IPAddress.IsLoopback(ip))
        Catch ex As Exception
            LogError(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Serializes value as XML for the declared type T, not its runtime type. Nothing gives an
    ''' empty string, and a serializer error is logged and also gives an empty string. Because the
    ''' target is a StringWriter, the XML declaration names utf-16, which matches the UTF-16 stream
    ''' Deserialize reads from.
    ''' </summary>
    Public Function Serialize(Of T)(value As T) As String
        Dim retDK As String = ""
        If value Is Nothing Then Return String.Empty
        Try
            Dim xmlserializer = New XmlSerializer(GetType(T))
            Dim stringWriter = New StringWriter()
            Using writer = XmlWriter.Create(stringWriter)
                xmlserializer.Serialize(writer, value)
                xmlserializer = Nothing
                Return stringWriter.ToString()
            End Using
        Catch ex As Exception
            LogError(ex)
        End Try
        Return retDK
    End Function

    ''' <summary>
    ''' Counterpart of Serialize. The text is turned into a UTF-16 stream and read back as T.
    ''' Malformed XML, a type mismatch or a Nothing stream is logged and returns Nothing, so callers
    ''' must check the result.
    ''' </summary>
    Public Function Deserialize(Of T)(value As String) As T

        Dim ret As T = Nothing
        Try
            Dim xmlserializer = New XmlSerializer(GetType(T))
            Using reader = XmlReader.Create(GenerateStreamFromString(value))
                ret = CType(xmlserializer.Deserialize(reader), T)
            End Using
            xmlserializer = Nothing
        Catch ex As Exception
            LogError(ex)
        End Try
        Return ret
    End Function

    Public Function CompressString(ByVal text As String) As String
        ' Compression and its text format are defined in modWebsocket; these wrappers only expose
        ' them on the class.
        Return modWebsocket.CompressString(text)
    End Function

    Public Function DecompressString(ByVal compressedText As String) As String
        Return modWebsocket.DecompressString(compressedText)
    End Function

    ''' <summary>
    ''' Frames from the router connection are parsed and dispatched with wasRouter True, and a
    ''' non-empty answer is sent back to the router over the same client. Text that is not valid
    ''' JSON throws in Parse and is only logged.
    ''' </summary>
    Public Sub RouterClient_TextFrame(sender As Object, e As TextFrameEventArgs)
        Try
            Dim myMessage As JObject = CalcWebsocketMessage(JObject.Parse(e.Text), CType(sender, WebSocketClient), True)
            If Not IsNothing(myMessage) AndAlso myMessage.Count > 0 Then
                CType(sender, WebSocketClient).Send(myMessage.ToString())
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Sub _MyWebServer_rText(sender As Object, e As WebSockets.Common.Events.TextEventArgs)
        Try
            Dim myData As List(Of Object) = e.Data
            ' The event data list carries the parsed JSON at index 1 and the sending server
            ' connection at index 2. The answer goes back to that connection only.
            Dim myMessage As JObject = CalcWebsocketMessage(CType(myData(1), JObject), CType(myData(2), SimonWebSocketService))
            If Not IsNothing(myMessage) AndAlso myMessage.Count > 0 Then
                CType(myData(2), SimonWebSocketService).SendText(myMessage.ToString())
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Dispatches one JSON message to the handler registered under its lower-cased "m" value. The
    ''' answer is pre-filled with c_id as text and with clientID, so the sender can match the reply.
    ''' The handler fills ev.MyAnswer. An unregistered method yields Nothing, so callers send
    ''' nothing. If "m" is missing, the lookup throws, the error is logged, and the pre-filled
    ''' answer is returned.
    ''' </summary>
    Public Function CalcWebsocketMessage(ByVal data As Newtonsoft.Json.Linq.JObject, Optional mySocket As WebSocketBase = Nothing, Optional wasRouter As Boolean = False) As JObject
        Dim myAnswer As JObject = Nothing
        Try
            With data
                Dim callbackid As JToken = .GetValue("c_id")
                Dim meth As JToken = .GetValue("m")
                Dim clientID As JToken = .GetValue("clientID")
                myAnswer = New JObject
                If callbackid IsNot Nothing Then myAnswer.Add("c_id", callbackid.ToString())
                If clientID IsNot Nothing Then myAnswer.Add("clientID", clientID)
                If Not IsNothing(mySocket) Then
                    Try
                        ' Messages whose method starts with save_ or contains reload are copied to
                        ' every redundancy host before they are handled. Messages from a
                        ' redundancy host itself are not copied, so hosts do not echo to each
                        ' other. Calls without a socket never forward. Errors here are ignored so
                        ' that dispatch still runs.
                        If mySocket.mySimonClientTyp <> WebSockets.Common.enumSimonTyp.RW_PortClient AndAlso (meth.ToString.ToLower.StartsWith("save_") Or meth.ToString.ToLower.Contains("reload")) Then
                            SendToRedundanzHosts(data)
                        End If
                    Catch ex As Exception

                    End Try
                End If
                ' The event object carries the original data, the answer to fill, the socket,
                ' routerClient and the router flag, which lets handlers reply or push on their
                ' own.
                Dim ev As New WebsocketMessageArgs(data, myAnswer, callbackid, meth, mySocket, routerClient, wasRouter)
                Dim myDelegate As WebsocketMessageHandler = Nothing
                If _DelegateDictionary.TryGetValue(meth.ToString.ToLower, myDelegate) Then
                    myDelegate.Invoke(ev)
                    myAnswer = ev.MyAnswer
                Else
                    myAnswer = Nothing
                End If
            End With
        Catch ex As Exception
            LogError(ex)
        End Try
        Return myAnswer
    End Function

    ''' <summary>
    ''' Encrypts WERTTEXT in place with FullInitInfo.CryptPW, but only for entries whose BEZ is
    ''' listed in XNSystemToCrypt, whose text is not blank and whose IsCrypted is False. IsCrypted
    ''' is not changed here. A failing entry is logged and the loop goes on.
    ''' </summary>
    Private Sub CryptSpecifiedXNSystemValues(ByRef input As ObjectModel.ObservableCollection(Of clsXNSystem))
        Try
            For Each _xnsys As clsXNSystem In input
                Try
                    If XNSystemToCrypt.Contains(_xnsys.BEZ) AndAlso Not String.IsNullOrWhiteSpace(_xnsys.WERTTEXT) AndAlso Not _xnsys.IsCrypted Then
                        _xnsys.WERTTEXT = BasicSiMonCrypt.EncryptWithParameters(_xnsys.WERTTEXT, FullInitInfo.CryptPW, Nothing)
                    End If
                Catch ex As Exception
                    LogError(ex)
                End Try
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decrypts WERTTEXT in place for listed, non-blank entries without checking IsCrypted. An
    ''' entry whose decryption throws is logged and keeps its text.
    ''' </summary>
    Private Sub DecryptSpecifiedXNSystemValues(ByRef input As ObjectModel.ObservableCollection(Of clsXNSystem))
        Try
            For Each _xnsys As clsXNSystem In input
                Try
                    If XNSystemToCrypt.Contains(_xnsys.BEZ) AndAlso Not String.IsNullOrWhiteSpace(_xnsys.WERTTEXT) Then
                        _xnsys.WERTTEXT = BasicSiMonCrypt.DecryptWithParameters(_xnsys.WERTTEXT, FullInitInfo.CryptPW, Nothing)
                    End If
                Catch ex As Exception
                    LogError(ex)
                End Try
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the JSON text to each open server connection of type RW_PortClient and logs every
    ''' attempt through LogError. A failure on one connection is ignored and the next one is tried.
    ''' </summary>
    Public Sub SendToRedundanzHosts(stringToSend As JObject)
        Try
            For Each _client As SimonWebSocketService In _MyWebServer._openConnections
                Try
                    If _client.mySimonClientTyp = enumSimonTyp.RW_PortClient Then
                        LogError(New Exception($"Trying to send to redundanzhost: {stringToSend.ToString}"))
                        _client.SendText(stringToSend.ToString)
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Broadcasts {"m": _meth, _valuename: _value} and adds c_id unless it is "0" or blank, so
    ''' SendWebsocketToAll("x", "5") sends {"m":"x","d":"5"}. _value is added as a JSON string even
    ''' when it holds JSON text. Without a running server nothing is sent, including to
    ''' punch-through clients and the router.
    ''' </summary>
    Public Sub SendWebsocketToAll(ByVal _meth As String, ByVal _value As String, Optional _valuename As String = "d", Optional _callbackid As String = "")
        Try
            If Not IsNothing(_MyWebServer) Then
                Dim sendbody As String = "{""m"": """ & _meth & """, """ & _valuename & """: "
                Dim myObj As New JObject
                myObj.Add("m", _meth)
                myObj.Add(_valuename, _value)
                If _callbackid <> "0" AndAlso Not String.IsNullOrWhiteSpace(_callbackid) Then myObj.Add("c_id", _callbackid)
                sendbody = myObj.ToString
                For Each _socket As SimonWebSocketService In _MyWebServer._openConnections
                    Try
                        ' Redundancy hosts are left out of broadcasts; they receive data only
                        ' through SendToRedundanzHosts and WebsocketSendFunction.
                        If _socket.mySimonClientTyp = enumSimonTyp.RW_PortClient Then

                        Else
                            _socket.SendText(sendbody)
                        End If
                    Catch ex As Exception
                    End Try
                Next
                For Each activeClient As clsActivePunchThrough In ActivePunchThroughs
                    Try
                        ' Punch-through clients get the raw arguments and build their own message;
                        ' unusable connections are skipped.
                        If activeClient.PunchClient.ConnectionUsable Then activeClient.PunchClient.SendWebSocket(_meth, _value, _callbackid, _valuename)
                    Catch ex As Exception

                    End Try
                Next
                Try
                    ' The router gets the same text as the local clients, and router errors are
                    ' ignored.
                    SendMessageToRouter(sendbody)
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same message shape to one socket, but never to a redundancy host. c_id is always
    ''' present: the caller's value, or a random non-negative integer when the default "0" or a
    ''' blank is passed. Nothing is sent while _MyWebServer is Nothing, even though the socket is
    ''' given.
    ''' </summary>
    Public Sub SendWebsocketToSingle(ByVal _meth As String, ByVal _value As String, ByRef _socket As WebSocketBase, Optional _valuename As String = "d", Optional _callbackid As String = "0")
        Try
            LogInfo("SendWebsocketToSingle: Method: " & _meth)
            If Not IsNothing(_socket) AndAlso _socket.mySimonClientTyp = enumSimonTyp.RW_PortClient Then Exit Sub
            If Not IsNothing(_MyWebServer) Then
                Dim sendbody As String = "{""m"": """ & _meth & """, """ & _valuename & """: "
                Dim myObj As New JObject
                myObj.Add("m", _meth)
                myObj.Add(_valuename, _value)
                If _callbackid <> "0" AndAlso Not String.IsNullOrWhiteSpace(_callbackid) Then
                    myObj.Add("c_id", _callbackid)
                Else
                    myObj.Add("c_id", New Random().Next().ToString())
                End If
                sendbody = myObj.ToString

                If Not IsNothing(_socket) Then _socket.SendText(sendbody)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the work on the thread pool and returns at once; errors in the worker are only
    ''' logged. With wasReceived, _feld3 is serialized XML arguments and _feld1 the numeric config
    ''' ID, and the value is passed on as received. Otherwise, _feld1 is the config name and _feld2
    ''' the new value. The result goes to matching connections, to punch-through clients that hold
    ''' the virtual config, and to the router.
    ''' </summary>
    Private Sub SendDK2WebsocketAsync(ByVal _feld1 As String, ByVal _feld2 As String, ByVal _feld3 As String, Optional ByVal _refDK As clsDataKonfig = Nothing, Optional wasReceived As Boolean = False)

        ThreadPool.QueueUserWorkItem(
        Sub(state)
            Try
                Dim sendbody As String = ""
                Dim _socket As SimonWebSocketService = Nothing
                Dim userid As String = ""
                Dim clientID As String = ""
                Dim dkname As String = ""
                Dim dkvalue As Newtonsoft.Json.Linq.JToken
                Dim _myDK As clsDataKonfig = Nothing
                Dim lastvalueChanged As Nullable(Of Boolean) = Nothing
                Dim callbackid As String = ""
                Dim wasRouter As Boolean = False

                If wasReceived Then
                    ' Deserialize returns Nothing on bad XML. userid and clientID then stay empty,
                    ' and the message reaches every connection.
                    Dim myWSA As Gardena.WebsocketArgs = Deserialize(Of Gardena.WebsocketArgs)(_feld3)
                    Try
                        If Not IsNothing(myWSA) Then
                            sendbody = myWSA.ValueString
                            wasRouter = myWSA.wasRouter
                            userid = myWSA.User.UserID
                            clientID = myWSA.User.clientID
                            dkname = myWSA.Name
                            ' Names starting with @ are client-bound virtual configs in the form
                            ' @name;client. For @7;abc, dkname becomes @7 and clientID becomes
                            ' abc.
                            If dkname.StartsWith("@") Then
                                Dim myParts = myWSA.Name.Split(";")
                                If myParts.Count > 0 Then dkname = myParts(0)
                                If myParts.Count > 1 Then clientID = myParts(1)
                            End If
                            callbackid = myWSA.callbackID.ToString
                        End If
                        ' Received arguments flagged as coming from the router are dropped here,
                        ' so router traffic is not relayed again.
                        If Not IsNothing(myWSA) AndAlso myWSA.wasRouter AndAlso wasRouter Then Exit Sub
                    Catch ex As Exception

                    End Try

                Else
                    dkname = _feld1
                    ' Assigning a String to a JToken stores it as a JSON string value.
                    dkvalue = _feld2
                End If
                Dim myPHostAnswer As JObject = Nothing
                If wasReceived Then
                    'We got a DK from somewhere else, so we just send it to websocket (as if it was a change, independent of the real situation)
                    Dim myNumID_C As Long = Convert.ToInt64(_feld1)
                    sendbody = GetCompleteDataKonfig(wasReceived:=wasReceived, NumID_C:=myNumID_C, sendbody:=sendbody, myPHostAnswer:=myPHostAnswer)
                Else
                    ' For an @ name, a value below -1000000 means removal. CDbl throws for a
                    ' non-numeric value. The name becomes @who; when the prefix is an integer:
                    ' @12;x with -2000000 gives @12;. In this mode userid and clientID are still
                    ' empty, so the lookup key is ";".
                    If dkname.StartsWith("@") AndAlso CDbl(dkvalue) < -1000000 Then
                        Dim parts = dkname.Split(";")
                        If parts.Length > 1 Then
                            Dim who As Integer = 0
                            If Integer.TryParse(parts(0).Replace("@", ""), who) Then
                                dkname = $"@{who};"
                            End If
                        End If
                        ' A removal is treated as unchanged, so the redundancy hosts receive no
                        ' host form.
                        lastvalueChanged = False
                        _myDK = Nothing
                        Dim virtualDKs As Collections.Concurrent.ConcurrentDictionary(Of String, clsDataKonfig) = Nothing
                        If _ExtendedVirtualDataKonfigs.TryGetValue($"{userid};{clientID}", virtualDKs) Then virtualDKs.TryRemove(dkname, _myDK)
                    Else
                        ' SetValue only reads the cache and reports a change; storing the value
                        ' belongs to the caller's write chain.
                        lastvalueChanged = SetValue(name:=dkname, Newvalue:=dkvalue, mydeltaT:=1, myDK:=_myDK, IOBroker:=0, ts:=Date.Now, ignoreFilterout:=False)
                    End If
                    Dim myNumID_C As Long = 0
                    If dkname.StartsWith("@") Then
                        If IsNothing(_myDK) Then
                            myNumID_C = -1
                        Else
                            ' Encodes a virtual config for GetCompleteDataKonfig: ID 5 gives
                            ' -1000000005, which is decoded back to 5. An unknown @ name gives -1
                            ' and an empty message. An unknown plain name leaves 0 and is looked
                            ' up as ID 0.
                            myNumID_C = _myDK.ID * (-1) - 1000000000
                        End If
                    Else
                        If Not IsNothing(_myDK) Then myNumID_C = _myDK.ID
                    End If
                    sendbody = GetCompleteDataKonfig(NumID_C:=myNumID_C, sendbody:=sendbody, myPHostAnswer:=myPHostAnswer, _lastValueChanged:=lastvalueChanged)
                End If
                ' GetCompleteDataKonfig always replaces myPHostAnswer with a new object, so it is
                ' not Nothing here. It is empty when the hosts should get nothing.
                If myPHostAnswer.Count > 0 Then
                    SendToRedundanzHosts(myPHostAnswer)
                End If
                If Not String.IsNullOrWhiteSpace(sendbody) Then
                    For Each _client As SimonWebSocketService In _MyWebServer._openConnections
                        Try
                            ' An empty userid or clientID matches every connection; a set one
                            ' limits delivery to connections with that UserID or clientID. Locally
                            ' triggered changes leave both empty and reach all connections.
                            If String.IsNullOrWhiteSpace(userid) OrElse (Not String.IsNullOrWhiteSpace(userid) AndAlso _client.UserID = userid) Then
                                If String.IsNullOrWhiteSpace(clientID) OrElse (Not String.IsNullOrWhiteSpace(clientID) AndAlso _client.clientID = clientID) Then
                                    ' Each connection gets its own parsed copy of the message, and
                                    ' a failure on one connection does not stop the others.
                                    WebsocketSendFunction(_client, wasReceived, dkname, myPHostAnswer, JObject.Parse(sendbody))
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    For Each activeClient As clsActivePunchThrough In ActivePunchThroughs
                        Try
                            Dim mykey As String = $"{activeClient.User.UserID};{activeClient.User.clientID}"
                            If activeClient.PunchClient.ConnectionUsable Then
                                ' Only punch-through clients whose "UserID;clientID" key holds a
                                ' virtual config named dkname get it, as the config object itself
                                ' rather than as text.
                                If _ExtendedVirtualDataKonfigs.ContainsKey(mykey) AndAlso _ExtendedVirtualDataKonfigs(mykey).ContainsKey(dkname) Then
                                    activeClient.PunchClient.DKLastBeforeLastSet(_ExtendedVirtualDataKonfigs(mykey)(dkname))
                                End If
                            End If
                        Catch ex As Exception

                        End Try

                    Next
                End If
                Try
                    ' The router is told only about changes that did not come from it and were not
                    ' received from elsewhere.
                    SendGardenaMessageToRouter(sendbody, wasRouter, wasReceived)
                Catch ex As Exception

                End Try
            Catch ex As Exception
                LogError(ex)
            End Try
        End Sub)

    End Sub

    ''' <summary>
    ''' Redundancy hosts get the host form, which carries the value time; all other clients get the
    ''' client form. Received configs and @ virtual configs never go to hosts. Plain configs go to
    ''' both, and an empty host form is sent as {}. Send errors are ignored.
    ''' </summary>
    Private Sub WebsocketSendFunction(myClient As WebSocketBase, wasReceived As Boolean, dkname As String, myHostAnswer As JObject, myAnswer As JObject)
        Try
            Dim sendbody As String = ""
            If myClient.mySimonClientTyp = enumSimonTyp.RW_PortClient Then
                sendbody = myHostAnswer.ToString
            Else
                sendbody = myAnswer.ToString
            End If
            If wasReceived Then
                'We got a DK from somewhere else, and we only want to send it to all CLIENTS, not all servers, because it was only changed 1 time and was stored onto database etc. before (the changing server did that)
                If myClient.mySimonClientTyp <> enumSimonTyp.RW_PortClient Then
                    myClient.Send(sendbody)
                End If
            Else
                If Not dkname.StartsWith("@") Then
                    myClient.Send(sendbody)
                Else
                    If myClient.mySimonClientTyp <> enumSimonTyp.RW_PortClient Then
                        myClient.Send(sendbody)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Hands back in myDK the cached data config called name (Nothing when there is none) and
    ''' returns True when Newvalue differs from its stored last value. The value itself is stored
    ''' by the write chain that called SendDK2WebsocketAsync (SetInCacheWithoutTrigger and the DB
    ''' stack); setting it here as well would race with that chain, which compares the cached date
    ''' to decide how the value goes to the database. ts, mydeltaT, IOBroker and ignoreFilterout
    ''' are taken in the caller's form and not used here.
    ''' </summary>
    Private Function SetValue(name As String, Newvalue As JToken, mydeltaT As Integer, ByRef myDK As clsDataKonfig, IOBroker As Integer, ts As DateTime, ignoreFilterout As Boolean) As Boolean
        Dim changed As Boolean = False
        Try
            myDK = Nothing
            ' Compares text forms, so a stored "21.5" and a new value of 21.5 count as unchanged.
            ' An unknown name returns False with myDK Nothing.
            If _newDataConfigCache.TryGetValue(name, myDK) Then changed = myDK.SerialisationLastValue <> Newvalue.ToString
        Catch ex As Exception
            LogError(ex)
        End Try
        Return changed
    End Function

    ''' <summary>
    ''' Builds the message that tells clients the value of one data config and returns it as text;
    ''' myPHostAnswer gets the form for the redundancy hosts, which also carries the time of the
    ''' value, or stays empty. A config received from elsewhere (wasReceived) is passed on as it came
    ''' in sendbody, and the hosts get nothing, since the host that changed it has stored it already.
    ''' NumID_C is the config's ID; virtual configs of a client carry -ID - 1000000000, -1 is none.
    ''' The hosts get nothing either when _lastValueChanged is False.
    ''' </summary>
    Private Function GetCompleteDataKonfig(Optional wasReceived As Boolean = False, Optional NumID_C As Long = -1, Optional sendbody As String = "", Optional ByRef myPHostAnswer As JObject = Nothing, Optional _lastValueChanged As Boolean? = Nothing) As String
        ' Reset before anything else, so callers can read Count on it after every return path.
        myPHostAnswer = New JObject
        Try
            If wasReceived Then Return sendbody
            Dim dk As clsDataKonfig = Nothing
            If NumID_C >= 0 Then
                ' Linear search over all cached configs by ID; the first match wins.
                dk = _newDataConfigCache.Values.FirstOrDefault(Function(x) x.ID = NumID_C)
            ElseIf NumID_C < -1 Then
                Dim virtualID As Long = -(NumID_C + 1000000000)
                ' Searches the virtual configs of every user and client for the decoded ID and
                ' takes the first match.
                dk = _ExtendedVirtualDataKonfigs.Values.SelectMany(Function(x) x.Values).FirstOrDefault(Function(x) x.ID = virtualID)
            End If
            If IsNothing(dk) Then Return ""
            ' The write chain that queued this message holds the config's lock until it has stored
            ' the new value, so the value is read once that chain is done.
            SyncLock dk.MyLockObject
                Dim clientAnswer As New JObject
                clientAnswer.Add("m", "RealTimeDK")
                ' Client form is "name|value", for example Temp|21.5.
                clientAnswer.Add("d", dk.sName & "|" & dk.LastValue)
                ' An unknown change state (Nothing) counts as changed, so the hosts receive the
                ' value.
                If _lastValueChanged.GetValueOrDefault(True) Then
                    myPHostAnswer.Add("m", "RealTimeDK")
                    ' The host form appends lastvalueupdate as text in the current culture's date
                    ' format.
                    myPHostAnswer.Add("d", dk.sName & "|" & dk.LastValue & "|" & dk.lastvalueupdate.ToString)
                End If
                Return clientAnswer.ToString
            End SyncLock
        Catch ex As Exception
            LogError(ex)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Sends the message on to the router, unless it came from the router or was received from
    ''' elsewhere.
    ''' </summary>
    Private Sub SendGardenaMessageToRouter(sendbody As String, wasRouter As Boolean, wasReceived As Boolean)
        Try
            If Not wasRouter AndAlso Not wasReceived AndAlso Not String.IsNullOrWhiteSpace(sendbody) Then
                SendMessageToRouter(sendbody, False, False)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#End Region

End Class
