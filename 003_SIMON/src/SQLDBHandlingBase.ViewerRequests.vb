Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports System.Linq
Imports PelnoVia
Partial Public MustInherit Class SQLDBHandlingBase


    ''' <summary>
    ''' Pairs a current and a target version string with the DBUpdateDelegate to run for that step;
    ''' the private parameterless constructor below means callers outside this class must supply all
    ''' three values.
    ''' </summary>
    Public Class clsDBUpdate
        Private Sub New()

        End Sub

        Public Sub New(cVersion As String, tVersion As String, tFunction As DBUpdateDelegate)
            currentVersion = cVersion
            targetVersion = tVersion
            targetFunction = tFunction
        End Sub

        Public Property currentVersion As String
        Public Property targetVersion As String
        ''' <summary>
        ''' A public field rather than a property, so it can be reassigned directly on any instance.
        ''' </summary>
        Public targetFunction As SQLDBHandlingBase.DBUpdateDelegate
    End Class

    ''' <summary>
    ''' Carries one incoming websocket request through a handler: the parsed request body, the reply
    ''' being built, the callback id, the method name, the socket it arrived on, and the router
    ''' client with a flag telling whether the message came through that router. Only MyAnswer is
    ''' writable, so handlers either add "m"/"d" keys to it or replace it with Nothing, as several
    ''' below do.
    ''' </summary>
    Friend Class WebsocketMessageArgs
        Sub New(myData As Newtonsoft.Json.Linq.JObject,
                myAnswer As Newtonsoft.Json.Linq.JObject,
                callBackID As Newtonsoft.Json.Linq.JToken,
                myMethod As String,
                mySocket As WebSockets.Common.WebSocketBase,
                routerClient As Simon_MobileAppWebsocketVBHandler.clsWSClientHostRouter,
                wasRouter As Boolean)
            _MyData = myData
            Me.MyAnswer = myAnswer
            _CallBackID = callBackID
            _MyMethod = myMethod
            _MySocket = mySocket
            _RouterClient = routerClient
            _WasRouter = wasRouter
        End Sub

        Public ReadOnly Property MyData As Newtonsoft.Json.Linq.JObject
        Public ReadOnly Property CallBackID As Newtonsoft.Json.Linq.JToken
        Public ReadOnly Property MyMethod As String
        Public ReadOnly Property MySocket As WebSockets.Common.WebSocketBase
        Public ReadOnly Property RouterClient As Simon_MobileAppWebsocketVBHandler.clsWSClientHostRouter
        Public ReadOnly Property WasRouter As Boolean
        Public Property MyAnswer As Newtonsoft.Json.Linq.JObject
    End Class

#Region "Globals"


#End Region
#Region "Variabels"

    ''' <summary>
    ''' Answers "d" with all web schemata joined into one text, each block preceded by a
    ''' "&lt;new-file&gt;" marker line and wrapped in a div carrying the schema name. Before
    ''' joining, every "&lt;SimonImg:Name/&gt;" placeholder in a schema's HTML is replaced by the
    ''' Base64 form of the binary of the image whose Orgname equals Name.
    ''' </summary>
    Private Sub RequestSchemes(ByVal messageArgs As WebsocketMessageArgs)

        Dim DBschemata As ObservableCollection(Of clsWWWSchema) = LoadWWWSchemata()
        Dim DBSchemataTemp As New Text.StringBuilder
        ' The image list is loaded once before the loop, so every placeholder lookup across all
        ' schemata reuses the same list.
        Dim allbilder = LoadBilder(False, True)
        For Each schema In DBschemata
            'Suchen und Place-Holder ersetzen
            If Not String.IsNullOrEmpty(schema.bHTML) Then
                ' The loop ends because each pass removes the placeholder it found; the code
                ' relies on every "<SimonImg:" being closed by a later "/>".
                Do While schema.bHTML.Contains("<SimonImg:")
                    Dim imgindex = schema.bHTML.IndexOf("<SimonImg:")
                    Dim endindex = schema.bHTML.IndexOf("/>", imgindex)
                    ' The +2 takes in the closing "/>": for "<SimonImg:logo/>" the "/>" starts 14
                    ' characters after imgindex, so the length is 16 and covers the whole tag, and
                    ' BildName becomes "logo".
                    Dim fullplaceholder = schema.bHTML.Substring(imgindex, endindex - imgindex + 2)
                    Dim BildName = fullplaceholder.Replace("<SimonImg:", "").Replace("/>", "")
                    ' An empty name, an unknown image or a failed conversion all leave this empty,
                    ' so the placeholder is simply deleted.
                    Dim replacestring As String = ""
                    If Not String.IsNullOrEmpty(BildName) Then
                        Dim b = allbilder.FirstOrDefault(Function(x) x.Orgname = BildName)
                        'Base64 ermitteln
                        If Not IsNothing(b) Then
                            Try
                                replacestring = Convert.ToBase64String(b.Binary)
                            Catch ex As Exception
                                LogError(ex, True, False)
                            End Try
                        End If
                    End If

                    ' String.Replace removes every identical occurrence at once, so a picture used
                    ' several times is encoded only once per schema.
                    schema.bHTML = schema.bHTML.Replace(fullplaceholder, replacestring)
                Loop
            End If
            'Suchen und Place-Holder ersetzen ENDE
            DBSchemataTemp.Append(Environment.NewLine)
            DBSchemataTemp.Append("<new-file>")
            DBSchemataTemp.Append(Environment.NewLine)
            DBSchemataTemp.Append(Environment.NewLine)
            DBSchemataTemp.Append("<div data-MySchemeName=""" & schema.sName & """>" & schema.bHTML & "</div>")
        Next
        messageArgs.MyAnswer.Add("d", DBSchemataTemp.ToString)
    End Sub
    ''' <summary>
    ''' Takes a realtime value as "name|value" or "name|value|time" in "d" and writes it through
    ''' schreibeDataWert2DB_byDataKonfig. Nothing happens while the data-config cache is Nothing or
    ''' empty, or when fewer than two tokens arrive. The value is parsed according to the config's
    ''' value type, so a bad number or date throws from Integer.Parse, Double.Parse or Date.Parse.
    ''' </summary>
    Private Sub RealtimeDK(ByVal messageArgs As WebsocketMessageArgs)
        If Not IsNothing(_newDataConfigCache) AndAlso _newDataConfigCache.Count > 0 Then
            Dim DKstring As String = messageArgs.MyData.GetValue("d").ToString()
            If Not String.IsNullOrEmpty(DKstring) Then
                ' StringSplitOptions.None keeps empty tokens in place: "Temp1||12:00" yields an
                ' empty value at index 1 rather than shifting the time into it.
                Dim DKTokens = DKstring.Split(New String() {"|"}, StringSplitOptions.None)
                If DKTokens.Count >= 2 Then
                    Dim dkname As String
                    dkname = DKTokens(0)

                    Dim dkObj As clsDataKonfig = Nothing
                    If Not _newDataConfigCache.TryGetValue(dkname, dkObj) Then
                        'Hier kann der Fall sein, dass bei erstmaligem Start die Datenkonfigs noch nicht vollständig erstellt sind. Daher temporäre noch hinzufügen.
                        'Eigentliche Erstellung erfolgt in Form von neu einlesen nach Hinzufügen einer neuen Datenkonfig.
                        dkObj = AddTempDataKonfig(dkname, dkname, "0", 0, 0, 0, 0, clsDataKonfig.DataKonfigTyp._Numeric, "")
                    End If
                    'Wenn kein Datenkonfig vorhanden dann ignorieren
                    If Not IsNothing(dkObj) Then
                        Dim dkvalue As String = DKTokens(1)
                        Dim dkTime As String
                        ' When no time is sent, the current time is turned into text and later
                        ' parsed back with Date.Parse, both in the current culture.
                        dkTime = Date.Now.ToString
                        If DKTokens.Count >= 3 Then dkTime = DKTokens(2)

                        ' Bool values are read with Integer.Parse, so they must arrive as numbers
                        ' such as "0" or "1". A value type not listed here causes no write. The
                        ' last two arguments are True, False here and False, False in PostDK.
                        Select Case dkObj.valuetyp
                            Case clsDataKonfig.DataKonfigTyp._Bool
                                schreibeDataWert2DB_byDataKonfig(dkObj, dkObj.valuetyp, Date.Parse(dkTime), 0, Integer.Parse(dkvalue), 0.0, "", True, False)
                            Case clsDataKonfig.DataKonfigTyp._Integer
                                schreibeDataWert2DB_byDataKonfig(dkObj, dkObj.valuetyp, Date.Parse(dkTime), Integer.Parse(dkvalue), 0, 0.0, "", True, False)
                            Case clsDataKonfig.DataKonfigTyp._Numeric
                                schreibeDataWert2DB_byDataKonfig(dkObj, dkObj.valuetyp, Date.Parse(dkTime), 0, 0, Double.Parse(dkvalue), "", True, False)
                            Case clsDataKonfig.DataKonfigTyp._String
                                schreibeDataWert2DB_byDataKonfig(dkObj, dkObj.valuetyp, Date.Parse(dkTime), 0, 0, 0.0, dkvalue, True, False)
                            Case clsDataKonfig.DataKonfigTyp._XAML
                                schreibeDataWert2DB_byDataKonfig(dkObj, dkObj.valuetyp, Date.Parse(dkTime), 0, 0, 0.0, dkvalue, True, False)
                        End Select
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same "name|value[|time]" format as RealtimeDK, but with no length check: fewer than two
    ''' tokens throws at tmpar(1). Names missing from the cache are ignored instead of being added
    ''' as temporary configs.
    ''' </summary>
    Private Sub PostDK(ByVal messageArgs As WebsocketMessageArgs)
        Dim tmpstr As String = messageArgs.MyData.GetValue("d").ToString
        Dim tmpar = tmpstr.Split(New String() {"|"}, StringSplitOptions.None)
        Dim dkname As String = tmpar(0)
        Dim dkvalue As String = tmpar(1)
        Dim dkTime As String = ""
        If tmpar.Count >= 3 Then
            dkTime = tmpar(2)
        Else
            ' Without a sent time, the last value of DateTimeDK is used, or the current time when
            ' DateTimeDK or its LastValue is Nothing.
            dkTime = If(DateTimeDK?.LastValue, Date.Now.ToString)
        End If
        Dim dk As clsDataKonfig = Nothing
        If Not IsNothing(_newDataConfigCache) AndAlso _newDataConfigCache.TryGetValue(dkname, dk) Then
            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, Date.Parse(dkTime), 0, Integer.Parse(dkvalue), 0, "", False, False)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, Date.Parse(dkTime), Integer.Parse(dkvalue), 0, 0, "", False, False)
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, Date.Parse(dkTime), 0, 0, Double.Parse(dkvalue), "", False, False)
                Case clsDataKonfig.DataKonfigTyp._String
                    schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, Date.Parse(dkTime), 0, 0, 0, dkvalue, False, False)
                Case clsDataKonfig.DataKonfigTyp._XAML
                    schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, Date.Parse(dkTime), 0, 0, 0, dkvalue, False, False)
            End Select
            dk = Nothing
        End If

        ' "d" = "0" is added to the current reply object, and the next line then removes that
        ' object from messageArgs.
        messageArgs.MyAnswer.Add("d", "0")
        messageArgs.MyAnswer = Nothing
    End Sub


    ''' <summary>
    ''' All three keys "TargetDKs", "_von" and "_bis" must be present, because a missing key gives
    ''' Nothing and ToString then throws. Their text is passed on unchanged and the result is
    ''' answered as "d".
    ''' </summary>
    Private Sub LoadChartDataTest(ByVal messageArgs As WebsocketMessageArgs)
        Dim tmpstr As String = MyLoadChartDataTest(messageArgs.MyData.GetValue("TargetDKs").ToString(),
                                                   messageArgs.MyData.GetValue("_von").ToString(),
                                                   messageArgs.MyData.GetValue("_bis").ToString())

        messageArgs.MyAnswer.Add("d", tmpstr)
    End Sub

    ''' <summary>
    ''' Answers "d" with the data-config names from WWWReceiveDK serialized as a JSON array string,
    ''' e.g. ["A","B"], so the client receives JSON text nested inside the JSON reply.
    ''' </summary>
    Private Sub ReceiveDK(ByVal messageArgs As WebsocketMessageArgs)
        Dim _datenkonfig As List(Of String) = WWWReceiveDK(False)
        Dim DK As String = ""

        Dim DKString As String = ""
        For Each elem In _datenkonfig
            If String.IsNullOrEmpty(DKString) Then
                DKString = """" & elem & """"
            Else
                DKString = DKString & ",""" & elem & """"
            End If
        Next
        DK = DK & DKString
        Dim MyData = Newtonsoft.Json.JsonConvert.SerializeObject(New With {.d = _datenkonfig})
        Dim MyData2 = Newtonsoft.Json.JsonConvert.SerializeObject(_datenkonfig)
        messageArgs.MyAnswer.Add("d", MyData2)
    End Sub
    ''' <summary>
    ''' Looks up the schema XAML by the name in "TargetView" and returns it as "d"; a missing
    ''' "TargetView" key throws at ToString.
    ''' </summary>
    Private Sub ChangeView(ByVal messageArgs As WebsocketMessageArgs)

        Dim TargetView = messageArgs.MyData.GetValue("TargetView")
        Dim targetUIModeValue As String = ""

        Dim SchemaXAML As String = LoadSchemaXAMLBySName(TargetView.ToString, targetUIModeValue)
        messageArgs.MyAnswer.Add("d", SchemaXAML)
    End Sub
    Private Sub HostRouterPingAnswer(ByVal messageArgs As WebsocketMessageArgs)
        ' Ticks counted from DateTime's zero, converted to seconds, stored on the router client.
        ' ViewerPingRequest stores minutes instead, so the two timestamps use different units.
        messageArgs.RouterClient.lastreceivedPing = CDbl(TimeSpan.FromTicks(DateTime.Now.Ticks).TotalSeconds)

        messageArgs.MyAnswer = Nothing
    End Sub
#End Region
    ''' <summary>
    ''' Replies with the method name "routerhostpingansw" and no data.
    ''' </summary>
    Private Shared Sub HostRouterPingRequest(ByVal messageArgs As WebsocketMessageArgs)
        messageArgs.MyAnswer.Add("m", "routerhostpingansw")
    End Sub

    ''' <summary>
    ''' The reported host version is the fixed text "1.0.0".
    ''' </summary>
    Private Shared Sub RequestHostVersion(ByVal messageArgs As WebsocketMessageArgs)
        messageArgs.MyAnswer.Add("m", "hostversion")
        messageArgs.MyAnswer.Add("d", "1.0.0")
    End Sub

    ''' <summary>
    ''' The viewer ping time, in minutes on the same tick-based scale, is recorded only for messages
    ''' that came through the router, but every caller gets the "hostpingansw" reply.
    ''' </summary>
    Private Sub ViewerPingRequest(ByVal messageArgs As WebsocketMessageArgs)
        If messageArgs.WasRouter Then
            lastReceivedViewerPing = CDbl(TimeSpan.FromTicks(DateTime.Now.Ticks).TotalMinutes)
        End If
        messageArgs.MyAnswer.Add("m", "hostpingansw")
    End Sub
    ''' <summary>
    ''' Expects "value" as "username|simonsplit|newpassword". Empty parts are dropped by
    ''' RemoveEmptyEntries, so both parts must be non-empty or the indexes shift. An unknown
    ''' username changes nothing, and no reply keys are added in any case.
    ''' </summary>
    Private Sub PWChange(ByVal messageArgs As WebsocketMessageArgs)
        Dim tmpstr As String = messageArgs.MyData.GetValue("value").ToString
        Dim WebMessageTokens() As String = tmpstr.Split(New String() {"|simonsplit|"}, StringSplitOptions.RemoveEmptyEntries)

        Dim u = LoadUser(False).FirstOrDefault(Function(x) x.Benutzername = WebMessageTokens(0))
        If Not IsNothing(u) Then
            u.SetPassword(WebMessageTokens(1))
            schreibeUserByUsername(u)
        End If
    End Sub

    ''' <summary>
    ''' Checks the credentials sent in "username|simonsplit|password" form and answers "d" as 1 when
    ''' UserLoginWithUserReturning returns a user and 0 otherwise, echoing the request method in
    ''' "m".
    ''' </summary>
    Private Sub PWChangeLogin(ByVal messageArgs As WebsocketMessageArgs)

        Dim tmpstr As String = messageArgs.MyData.GetValue("value").ToString
        Dim WebMessageTokens() As String = tmpstr.Split(New String() {"|simonsplit|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim username As String = WebMessageTokens(0)
        Dim password As String = WebMessageTokens(1)
        Dim u = UserLoginWithUserReturning(username, password)
        If u IsNot Nothing Then
            messageArgs.MyAnswer.Add("d", 1)
        Else
            messageArgs.MyAnswer.Add("d", 0)
        End If
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub


    Private Sub UserLogin(ByVal messageArgs As WebsocketMessageArgs)

        Dim username As String = messageArgs.MyData.GetValue("username").ToString
        Dim password As String = messageArgs.MyData.GetValue("passwort").ToString
        Dim u As clsUser = UserLoginWithUserReturning(username, password)

        If u IsNot Nothing Then

            Dim tempstring As String = u.ID & "|" & u.startupSchema & "|" & u.UserXamlTag
            messageArgs.MyAnswer.Add("d", tempstring)
            LogInfo("Userlogin erfolgreich für: " & username, True, False)
            schreibeDataWert2DB("@UserLogonSuccess", 4, Date.Now, 0, 0, 0, username, False, False)
        Else
            messageArgs.MyAnswer.Add("d", "False")
            LogInfo("Userlogin nicht erfolgreich für: " & username, True, False)
            schreibeDataWert2DB("@UserLogonFailed", 4, Date.Now, 0, 0, 0, username, False, False)
        End If
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    Private Sub UnregisterPushToken(ByVal messageArgs As WebsocketMessageArgs)
        Dim PushToken As String = messageArgs.MyData.GetValue("value").ToString
        Dim dk As clsDataKonfig = Nothing
        If _newDataConfigCache.TryGetValue("@PushTokens", dk) Then
            If Not String.IsNullOrEmpty(dk.lastvaluetext) AndAlso dk.lastvaluetext.Contains(PushToken) Then
                schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, Date.Now, 0, 0, 0.0, dk.lastvaluetext.Replace(PushToken & ";", ""))
            End If
        End If
        messageArgs.MyAnswer = Nothing
    End Sub

    ''' <summary>
    ''' Saves every received schema XAML, then deletes all TSCHEMA rows whose SNAME is not among the
    ''' received names, so the table ends up holding exactly the received set. An empty set clears
    ''' the whole table. The original JSON is then broadcast compressed to all clients, and the
    ''' sender alone gets "increaseimportcount".
    ''' </summary>
    Private Sub SaveXAMLs(ByVal messageArgs As WebsocketMessageArgs)
        Dim FileTable As ObservableCollection(Of clsSchemaXAML) = Deserialize(Of ObservableCollection(Of clsSchemaXAML))(messageArgs.MyData.GetValue("value").ToString)
        Dim SchemaNames = ""
        For Each schemaxaml In FileTable
            schreibeSchemaXAML(schemaxaml)
            If String.IsNullOrEmpty(SchemaNames) Then
                ' Names are quoted for the IN list with single quotes doubled and Nothing treated
                ' as empty: names A and O'B give "'A','O''B'".
                SchemaNames = "'" & If(schemaxaml.sName, "").Replace("'", "''") & "'"
            Else
                SchemaNames = SchemaNames & ",'" & If(schemaxaml.sName, "").Replace("'", "''") & "'"
            End If
        Next
        If Not String.IsNullOrEmpty(SchemaNames) Then
            DoExecuteNonQuery("DELETE FROM TSCHEMA WHERE SNAME NOT IN (" & SchemaNames & ")")
        Else
            DeleteAllFromTable("TSCHEMA")
        End If

        SendWebsocketToAll("pushxamlscomp", CompressString(messageArgs.MyData.GetValue("value").ToString), "value", "")
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    Private Sub RegisterPushToken(ByVal messageArgs As WebsocketMessageArgs)
        Dim PushToken As String = messageArgs.MyData.GetValue("value").ToString
        Dim dk As clsDataKonfig = Nothing
        If _newDataConfigCache.TryGetValue("@PushTokens", dk) Then
            If String.IsNullOrEmpty(dk.lastvaluetext) OrElse (Not dk.lastvaluetext.Contains(PushToken)) Then
                schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, Date.Now, 0, 0, 0.0, dk.lastvaluetext & PushToken & ";")
            End If
        End If
        messageArgs.MyAnswer = Nothing
    End Sub


    ''' <summary>
    ''' Reads the length of "v" and leaves the reply object as it is.
    ''' </summary>
    Private Shared Sub SizeTest(ByVal messageArgs As WebsocketMessageArgs)
        Dim sizeTestValue As String = messageArgs.MyData.GetValue("v").ToString
        Dim size = sizeTestValue.Count

    End Sub


    ''' <summary>
    ''' Drops "clientID" from the prepared reply, where JObject.Remove only returns False when the
    ''' key is absent, and answers a fresh GUID with the method name echoed.
    ''' </summary>
    Private Shared Sub RequestDebugTest(ByVal messageArgs As WebsocketMessageArgs)
        messageArgs.MyAnswer.Remove("clientID")
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        messageArgs.MyAnswer.Add("d", Guid.NewGuid.ToString)
    End Sub

    ''' <summary>
    ''' Reads the punch-through state from "v" and records it per ChannelSessionID in
    ''' ActivePunchThroughs, adding a new entry or replacing the stored info of an existing one. The
    ''' lookup and the add share one lock, so two messages for the same session cannot create two
    ''' entries. Only step 2 starts a client; other steps just update the stored info.
    ''' </summary>
    Private Sub RequestTcppunch(ByVal messageArgs As WebsocketMessageArgs)
        Dim tmpValue As Newtonsoft.Json.Linq.JToken = Nothing
        If messageArgs.MyData.TryGetValue("v", tmpValue) Then
            Dim PunchThroughInfoFromHost = Deserialize(Of WebSockets.Common.Punchthrough.clsPunchThroughHelper)(tmpValue.ToString)
            SyncLock ActivePunchThroughLock
                Dim CurrentPunch As Simon_MobileAppWebsocketVBHandler.clsActivePunchThrough = ActivePunchThroughs.FirstOrDefault(Function(x) x.PunchThroughInfo.ChannelSessionID = PunchThroughInfoFromHost.ChannelSessionID)
                If IsNothing(CurrentPunch) Then
                    CurrentPunch = New Simon_MobileAppWebsocketVBHandler.clsActivePunchThrough(PunchThroughInfoFromHost)
                    ActivePunchThroughs.Add(CurrentPunch)
                Else
                    CurrentPunch.PunchThroughInfo = PunchThroughInfoFromHost
                End If
                Select Case CurrentPunch.PunchThroughInfo.CurrentStep
                    Case 2
                        InitNewPunchClient(CurrentPunch)
                    Case Else
                        'nothing
                End Select
            End SyncLock
        End If
        messageArgs.MyAnswer = Nothing
    End Sub

    ''' <summary>
    ''' Messages from direct connections only, not ones relayed through the router, may switch
    ''' whether this socket receives data-config pushes. "v" must parse as a Boolean ("true" or
    ''' "False", case-insensitive), and anything else is ignored.
    ''' </summary>
    Private Sub RequestNoDKPush(ByVal messageArgs As WebsocketMessageArgs)
        If Not messageArgs.WasRouter Then
            Dim tmpValue As Newtonsoft.Json.Linq.JToken = Nothing
            If messageArgs.MyData.TryGetValue("v", tmpValue) Then
                Dim rwert As Boolean = False
                If Boolean.TryParse(tmpValue.ToString, rwert) Then
                    messageArgs.MySocket.ReceiveDKs = rwert
                End If
            End If
        End If
        messageArgs.MyAnswer = Nothing
    End Sub


    ''' <summary>
    ''' Runs inside the lock in RequestTcppunch. Builds a non-host remote connection aimed at the
    ''' router's channel, IP and port, stores the client and its init info on the punch entry, and
    ''' attaches the text, state and timeout handlers before InitConnection so that events raised
    ''' during connecting reach them.
    ''' </summary>
    Private Sub InitNewPunchClient(ByVal CurrentPunch As Simon_MobileAppWebsocketVBHandler.clsActivePunchThrough)
        Dim tmpwsInfo As New Simon_MobileAppWebsocketVBHandler.clsWSInitInfo With {.isHost = False, .isRemoteConnection = True,
                                                                                    .networkname = TNetwork,
                                                                                    .targetChannel = routerChannel,
                                                                                    .targetIP = routerIP,
                                                                                    .targetPort = CInt(routerPort), .logginObj = _tcpPunchLogger}
        Dim tmpclient As Simon_MobileAppWebsocketVBHandler.clsWSHostClient = New Simon_MobileAppWebsocketVBHandler.clsWSHostClient(tmpwsInfo, CurrentPunch.PunchThroughInfo)

        CurrentPunch.PunchClient = tmpclient
        CurrentPunch.WSInitInfo = tmpwsInfo
        AddHandler CurrentPunch.PunchClient.TextReceived, AddressOf PunchClient_TextReceived
        AddHandler CurrentPunch.PunchClient.ConnectionStateChanged, AddressOf PunchClient_ConnectionStateChanged
        AddHandler CurrentPunch.PunchClient.ConnectTimeoutReached, AddressOf PunchClient_ConnectTimeoutReached
        CurrentPunch.PunchClient.InitConnection()

    End Sub
    ''' <summary>
    ''' Needs "dksname" naming a cached config, "properties" as a JSON list of property ids, and
    ''' "dk" as a full serialized config. Only the listed properties are read from the deserialized
    ''' object and applied to the cached one through DKSetProperty; if any piece is missing or
    ''' empty, nothing changes. A property listed twice makes Dictionary.Add throw an
    ''' ArgumentException outside any Try.
    ''' </summary>
    Private Sub ChangeDKFromWS(ByVal messageArgs As WebsocketMessageArgs)
        Dim tmpValue As Newtonsoft.Json.Linq.JToken = Nothing
        If messageArgs.MyData.TryGetValue("dksname", tmpValue) Then
            Dim dk As clsDataKonfig = Nothing
            If _newDataConfigCache.TryGetValue(CType(tmpValue, String), dk) Then
                Dim tmpPropertiesString As Newtonsoft.Json.Linq.JToken = Nothing
                If messageArgs.MyData.TryGetValue("properties", tmpPropertiesString) Then
                    Dim properties As List(Of clsDataKonfig.enumDKProperties) = Newtonsoft.Json.JsonConvert.DeserializeObject(tmpPropertiesString.ToString, GetType(List(Of clsDataKonfig.enumDKProperties)))
                    If properties.Count > 0 Then
                        Dim tmpdkobjstring As Newtonsoft.Json.Linq.JToken = Nothing
                        If messageArgs.MyData.TryGetValue("dk", tmpdkobjstring) Then
                            Dim dkobj As clsDataKonfig = Newtonsoft.Json.JsonConvert.DeserializeObject(tmpdkobjstring.ToString, GetType(clsDataKonfig))
                            If Not IsNothing(dkobj) Then
                                Dim changeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object) = New Dictionary(Of clsDataKonfig.enumDKProperties, Object)
                                For Each prop In properties
                                    changeDict.Add(prop, clsDataKonfig.GetAttDKPropTypeInfo(prop).GetValue(dkobj))
                                Next
                                DKSetProperty(dk, changeDict)
                            End If
                        End If
                    End If
                End If
            End If
        End If
        messageArgs.MyAnswer = Nothing
    End Sub
    ''' <summary>
    ''' Applies each property change through DKChange, then pushes the config to clients once after
    ''' all of them. Returns 0, or -1 after logging when an exception occurs, in which case the
    ''' changes already applied stay in place and no push happens.
    ''' </summary>
    Public Function DKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer
        Dim result As Integer = 0
        Try
            For Each KeyValuePair In ChangeDict
                DKChange(dkobj, KeyValuePair.Key, KeyValuePair.Value, False)
            Next
            PushSingleDKToClients(dkobj)

        Catch ex As Exception
            result = -1
            LogError(ex, True, False)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Maps ConfigConnection to "xnsystemconfig" and HistoryConnection to "xnsystemhistory"; every
    ''' other connection type gets "xnsystem".
    ''' </summary>
    Public Function getXNSystemNameByConnType(ConnType As DBConnectionType) As String
        Dim tname As String = "xnsystem"
        Try
            Select Case ConnType
                Case DBConnectionType.ConfigConnection : tname = "xnsystemconfig"
                Case DBConnectionType.HistoryConnection : tname = "xnsystemhistory"
            End Select

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return tname
    End Function

End Class
