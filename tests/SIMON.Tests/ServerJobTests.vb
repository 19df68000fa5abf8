Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Threading
Imports Moq
Imports Newtonsoft.Json.Linq
Imports Simon_MobileAppWebsocketVBHandler

' The server tests and the DB tests share the Firebird databases; one at a time keeps their schema
' creation apart.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The real server, started in-process as Main starts it (modStart.StartServer) on the databases of
''' FirebirdFixture, listening on 127.0.0.1 and SIMON_TEST_PORT (default 18766); stopped at the end.
''' DB is the running server, the new one after a restart.
''' </summary>
Public Class ServerFixture
    Implements IDisposable

    ''' <summary>
    ''' The port is read once per test run; SIMON_TEST_PORT overrides the default 18766.
    ''' </summary>
    Public Shared ReadOnly Port As Integer = CInt(If(Environment.GetEnvironmentVariable("SIMON_TEST_PORT"), "18766"))

    Public Sub New()
        ' The return value of StartServer is not kept. DB reads modStart.Server instead.
        StartServer(FirebirdFixture.IniFor(enumDBType.firebird), "127.0.0.1", Port)
    End Sub

    Public ReadOnly Property DB As SQLDBHandlingBase
        Get
            ' Reading modStart.Server on each access means that after a restart DB is the new
            ' server, not the one started here.
            Return modStart.Server
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This stops whichever server is current when the test class finishes, including one
        ' started by a restart.
        DB.StopWebsocket()
    End Sub
End Class

''' <summary>
''' A viewer as a caller of 004 builds one: a clsWSClient, a cache, a sender whose init request is
''' the viewer's, and handlers that hand the answers to the callbacks waiting for them.
''' </summary>
Public Class TestViewer
    Inherits clsWebsocketHandlerBase

    ''' <summary>
    ''' OnInitRequestDone sets this field when the init request is answered.
    ''' InitRequest_GetsTheHostsViewerIni reads it after awaiting the send.
    ''' </summary>
    Public InitAnswer As clsWebsocketRequestArgs

    Public Sub New(client As clsWSClient)
        ' Moq with CallBase = True gives a clsCacheBase instance whose members run their base
        ' code, because no setups are made.
        MyBase.New((New Mock(Of clsCacheBase) With {.CallBase = True}).Object, client)
    End Sub

    Public ReadOnly Property Cache As clsCacheBase
        Get
            Return _Cache
        End Get
    End Property

    Protected Overrides Function InitWebsocketSender(cache As clsCacheBase) As IWebsocketSender
        ' Returning TestSender is what makes the init request the viewer's
        ' viewerrequestviewerinicomp.
        Return New TestSender(cache, _Socket)
    End Function

    Protected Overrides Function GetRequestHandler() As Dictionary(Of String, WebsocketRequestHandler)
        ' Each answer name maps to a handler that decompresses and deserializes one payload field
        ' and passes the result to the waiting callback. "realtimedk" is left to the base
        ' RealTimeDK, whose update of cached data points the PostDK tests check.
        Return New Dictionary(Of String, WebsocketRequestHandler) From {
            {"realtimedk", AddressOf RealTimeDK},
            {"requestimagebinaries", Sub(a) ToCallback(a, TryReadDataDecompressAndDeserialize(Of List(Of clsBilder))(a.DataItem, "bilder"))},
            {"requestdiagrammcomp", Sub(a) ToCallback(a, TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsValueDate))(a.DataItem, "value"))},
            {"requesthistoryvalues_comp_async", Sub(a) ToCallback(a, TryReadDataDecompressAndDeserialize(Of List(Of clsValueDate))(a.DataItem, "d"))},
            {"exportanswercomp", Sub(a) ToCallback(a, DecompressString(a.DataItem("value").ToString()))}}
    End Function

    Private Shared Sub ToCallback(args As clsWebsocketRequestArgs, value As Object)
        Dim cb As clsCallBackHandler = Nothing
        ' An answer whose callback ID is not registered in the cache is dropped. Setting
        ' ReturnValue is what ends the poll in Ask.
        If args.Cache.CachedCallBacks.TryGetValue(args.CallBackID.ToString, cb) Then cb.ReturnValue = value
    End Sub

    Protected Overrides Sub OnInitRequestDone(sender As Object, e As clsWebsocketRequestArgs)
        InitAnswer = e
    End Sub

    ''' <summary>Sends request with value and returns the answer its handler handed over.</summary>
    Public Function Ask(request As clsCacheBase.WebsocketMessageType, value As String) As Object
        Dim cb As New clsCallBackHandler
        ' The callback is registered before the request is sent, so even a fast answer finds it.
        _Cache.CachedCallBacks.TryAdd(cb.CallBackID, cb)
        Sender.SendWebsocketRequest(request, value, cb.CallBackID)
        ' This polls up to WaitFor's 10 s and ignores the result. On a timeout Ask returns
        ' Nothing, which the caller's next cast or assert then trips on.
        ServerJobTests.WaitFor(Function() cb.ReturnValue IsNot Nothing)
        Return cb.ReturnValue
    End Function
End Class

Public Class TestSender
    Inherits clsWebsocketSenderBase

    Public Sub New(cache As clsCacheBase, socket As IWebsocket)
        MyBase.New(cache, socket)
    End Sub

    Protected Overrides Function GetInitRequest() As clsCacheBase.WebsocketMessageType
        Return clsCacheBase.WebsocketMessageType.viewerrequestviewerinicomp
    End Function
End Class

''' <summary>One short test per job the server does for a viewer, driven with 004's classes.</summary>
Public Class ServerJobTests
    Implements IClassFixture(Of ServerFixture), IDisposable

    Private ReadOnly db As SQLDBHandlingBase
    ''' <summary>
    ''' The time-of-day tag keeps the data point, user, image and export names of each test instance
    ''' apart in the shared databases.
    ''' </summary>
    Private ReadOnly tag As String = DateTime.Now.ToString("HHmmssfff")
    Private ReadOnly sockets As New List(Of clsWSClient)

    Public Sub New(fixture As ServerFixture)
        db = fixture.DB
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This closes every socket made through NewSocket, including the sockets inside each
        ' TestViewer.
        sockets.ForEach(Sub(s) s.ManuallyClose())
    End Sub

    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        ' The loop polls every 50 ms until the condition holds or the deadline passes. With the
        ' default 10 s that is about 200 polls.
        While Not condition() AndAlso DateTime.Now < until
            Thread.Sleep(50)
        End While
        ' The condition is checked once more after the loop. A condition that became true exactly
        ' at the deadline still counts, and the result always reflects the state at return.
        Return condition()
    End Function

    Private Function NewSocket() As clsWSClient
        Dim socket As New clsWSClient(New clsWSInitInfo With {.targetIP = "127.0.0.1", .targetPort = ServerFixture.Port, .targetChannel = "simon", .networkname = "test"})
        socket.ChangeSyncContext(Nothing)
        sockets.Add(socket)
        Return socket
    End Function

    Private Function Connect() As TestViewer
        Dim socket = NewSocket()
        ' The viewer wraps the socket before InitConnection, so its handlers and sender exist
        ' before the first message can arrive.
        Dim viewer As New TestViewer(socket)
        socket.InitConnection()
        ' Connect fails the test if the socket is not usable within 10 s.
        Assert.True(WaitFor(Function() socket.ConnectionUsable))
        Return viewer
    End Function

    Private Function NewDK(Optional suffix As String = "", Optional typ As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._Numeric) As clsDataKonfig
        Dim name = "Server.Test." & tag & suffix
        ' The data point is written with history = 1, and the write must report one row. It is
        ' then read back from the server's data point cache so tests use the server's own
        ' instance.
        Assert.Equal(1, db.schreibeDataKonfig(New clsDataKonfig With {.sName = name, .bez = name, .valuetyp = typ, .history = 1}, True))
        Return db._newDataConfigCache(name)
    End Function

    <Fact>
    Public Sub Viewer_Connects_PingAnsweredWithHostpingansw()
        Dim socket = NewSocket()
        Dim pings As New BlockingCollection(Of JObject)
        ' The handler is attached before InitConnection so the first "hostpingansw" is not missed.
        AddHandler socket.JObjectReceived, Sub(s, j) If j("m")?.ToString() = "hostpingansw" Then pings.Add(j)
        socket.InitConnection()
        Assert.True(WaitFor(Function() socket.ConnectionUsable))
        Assert.True(pings.TryTake(Nothing, 5000))
    End Sub

    <Fact>
    Public Sub HostLoginAndLogin_SavedUser_IdAndStartSchemaBack_WrongPasswordRefused()
        Dim user As New clsUser With {.Benutzername = "viewer" & tag, .startupSchema = "start"}
        user.SetPassword("geheim")
        Assert.Equal(1, db.schreibeUser(user))
        Dim socket = NewSocket()
        Dim answers As New BlockingCollection(Of String)
        AddHandler socket.JObjectReceived, Sub(s, j) If j("m")?.ToString() = "userlogin" Then answers.Add(j("d").ToString())

        ' This is a direct host login on ServerFixture.Port over the socket made here. The same
        ' socket then carries the later plain login requests.
        Dim result = New clsHostLogin("", 0, ServerFixture.Port).TryLogin(socket, "viewer" & tag, "geheim")
        Assert.True(result.WasSuccessful)
        Assert.Equal("start", result.StartupSchema)
        Dim d As String = Nothing
        Assert.True(answers.TryTake(d, 5000))
        Assert.Equal(db.UserLoginWithUserReturning("viewer" & tag, "geheim").ID.ToString(), d.Split("|"c)(0))

        ' A wrong password must fail, and the "userlogin" answer's "d" must be exactly "False",
        ' with no ID field.
        Assert.False(New clsLogin(socket).SendAndWaitForLoginRequest("viewer" & tag, "falsch").WasSuccessful)
        Assert.True(answers.TryTake(d, 5000))
        Assert.Equal("False", d)

        ' the local administrator login takes nothing over from the user logged in before
        Dim login As New clsLogin(socket, CryptWithSalt.ConvertToSecureString("admin"), CryptWithSalt.ConvertToSecureString("pw"))
        ' The same clsLogin first logs in the saved user and must get "start" back.
        Assert.Equal("start", login.SendAndWaitForLoginRequest("viewer" & tag, "geheim").StartupSchema)
        ' The administrator login must then come back with no startup schema.
        Assert.Null(login.SendAndWaitForLoginRequest(socket, "admin", "pw").StartupSchema)
    End Sub

    <Fact>
    Public Async Function InitRequest_GetsTheHostsViewerIni() As Task
        Dim dk = NewDK()
        Dim viewer = Connect()
        Assert.True(Await viewer.Sender.SendInitRequestAndWaitForAnswerAsync(CancellationToken.None, 10))
        ' The init answer is checked for its message name and for version 1 before its
        ' "datenpunkte" list is read.
        Assert.Equal(("requestviewerinicomp", 1), (viewer.InitAnswer.DataItem("m").ToString(), CInt(viewer.InitAnswer.DataItem("version"))))
        Dim dks = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(viewer.InitAnswer.DataItem, "datenpunkte")
        Assert.Contains(dks, Function(x) x.sName = dk.sName)
    End Function

    <Fact>
    Public Sub PostDK_IsStored_AndComesBackToASecondClientAsRealtimedk()
        Dim dk = NewDK()
        Dim poster = Connect()
        Dim watcher = Connect()
        Dim watched As New clsDataKonfig With {.sName = dk.sName, .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric}
        ' The watcher only follows data points in its NewDKCacheDictionary. The realtimedk update
        ' for dk therefore lands in the watched object.
        watcher.Cache.NewDKCacheDictionary.TryAdd(dk.sName, watched)

        poster.Sender.PostDKToWebsocket(dk.sName, 21.5)
        Assert.True(WaitFor(Function() watched.lastvaluenumeric = 21.5))
        ' The value must both reach the watcher and be stored. The wait covers the DB stack
        ' draining and the stored last value matching.
        Assert.True(WaitFor(Function() db.CountOfDBStack = 0 AndAlso db.LoadDataKonfigBySName(dk.sName).lastvaluenumeric = 21.5))
    End Sub

    <Fact>
    Public Sub HistoryValues_ComeBackForADateRange()
        Dim dk = NewDK()
        Dim t As New Date(2024, 5, 1, 12, 0, 0)
        db.schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, t, _WertNumeric:=21.5)
        ' The second value is one minute after t, outside both requested ranges, so each answer
        ' must hold only (t, 21.5).
        db.schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, t.AddMinutes(1), _WertNumeric:=22.5)
        Assert.True(WaitFor(Function() db.CountOfDBStack = 0))

        Dim values As ObservableCollection(Of clsValueDate) = Connect().Ask(clsCacheBase.WebsocketMessageType.viewerrequestdiagrammcomp,
                                                                             $"{dk.sName}|{t.AddSeconds(-1).ToWebsocketString()}|{t.AddSeconds(30).ToWebsocketString()}")
        Assert.Equal({(t, 21.5)}, values.Select(Function(v) (v.Datum, v.WertNumeric)))
        ' an empty from-date leaves the start open
        Dim open As List(Of clsValueDate) = Connect().Ask(clsCacheBase.WebsocketMessageType.apirequest_history_compasync, $"{dk.sName}||{t.AddSeconds(30).ToWebsocketString()}")
        Assert.Equal({(t, 21.5)}, open.Select(Function(v) (v.Datum, v.WertNumeric)))
    End Sub

    <Fact>
    Public Sub ImageBinaries_ComeBackForTheIdsAsked()
        Assert.Equal(1, db.schreibeBild(New clsBilder With {.pfad = "img/s" & tag, .Orgname = "serverbild" & tag, .Binary = {4, 5, 6}}))
        ' Only the ID is sent, looked up by the tag-unique Orgname from a load without binaries.
        ' The answer must fill in Binary.
        Dim asked As New List(Of clsBilder) From {New clsBilder With {.ID = db.LoadBilder(withBinary:=False).Single(Function(b) b.Orgname = "serverbild" & tag).ID}}
        ' The request waits up to 10 s, and its answer writes the binaries into the asked objects
        ' themselves.
        Assert.True(Connect().Sender.RequestImageBinariesAndWaitForAnswer(asked, CancellationToken.None, 10))
        Assert.Equal(New Byte() {4, 5, 6}, asked(0).Binary)
    End Sub

    <Fact>
    Public Sub ExportByName_TwoDataPoints_ComesBackAsOneCsvFileWithThePostedValues()
        Dim first = NewDK(".1"), second = NewDK(".2")
        Dim viewer = Connect()
        viewer.Sender.PostDKToWebsocket(first.sName, 21.5)
        viewer.Sender.PostDKToWebsocket(second.sName, 22.5)
        ' Waiting on the second value alone assumes the first, posted earlier, is stored by then.
        ' The DB stack drain covers the rest.
        Assert.True(WaitFor(Function() db.CountOfDBStack = 0 AndAlso db.LoadDataKonfigBySName(second.sName).lastvaluenumeric = 22.5))
        ' The range is one hour either side of now, so it contains the values just posted.
        Dim export As New clsExport With {.sName = "export" & tag, .singleFile = 1, .von = Date.Now.AddHours(-1).ToWebsocketString(), .bis = Date.Now.AddHours(1).ToWebsocketString()}
        export.TargetDataKonfigs.Add(New clsExportDataKonfigs With {.sName = first.sName, .refExport = export.sName})
        export.TargetDataKonfigs.Add(New clsExportDataKonfigs With {.sName = second.sName, .refExport = export.sName})
        viewer.Sender.SendWebsocketRequest(clsCacheBase.WebsocketMessageType.configsave_exportscomp, CompressString(Serialize(New ObservableCollection(Of clsExport) From {export})))

        ' The export answer is split on "|simonsplit|". With singleFile = 1 it must give one
        ' Base64 file and "csv".
        Dim tokens = CStr(viewer.Ask(clsCacheBase.WebsocketMessageType.viewerrequestexportbyname, export.sName)).Split("|simonsplit|")
        Assert.Equal(2, tokens.Length)
        Assert.Equal("csv", tokens(1))
        Dim file = Text.Encoding.UTF8.GetString(Convert.FromBase64String(tokens(0)))
        Assert.StartsWith($"Datum;{first.sName};{second.sName}", file)
        ' The values appear with a comma decimal separator, so "21,5" and not "21.5".
        Assert.Contains("21,5", file)
        Assert.Contains("22,5", file)

        ' one file per data point, an integer one among them
        Dim third = NewDK(".3", clsDataKonfig.DataKonfigTyp._Integer)
        viewer.Sender.PostDKToWebsocket(third.sName, 23)
        Assert.True(WaitFor(Function() db.CountOfDBStack = 0 AndAlso db.LoadDataKonfigBySName(third.sName).lastvalueint = 23))
        export.singleFile = 0
        export.TargetDataKonfigs.Add(New clsExportDataKonfigs With {.sName = third.sName, .refExport = export.sName})
        viewer.Sender.SendWebsocketRequest(clsCacheBase.WebsocketMessageType.configsave_exportscomp, CompressString(Serialize(New ObservableCollection(Of clsExport) From {export})))
        tokens = CStr(viewer.Ask(clsCacheBase.WebsocketMessageType.viewerrequestexportbyname, export.sName)).Split("|simonsplit|")
        ' With singleFile = 0 and three data points, the answer must split into four tokens. One
        ' of them, other than "csv", must decode to a file holding the integer value written as
        ' ";23,0".
        Assert.Equal(4, tokens.Length)
        Assert.Contains(tokens, Function(t) t <> "csv" AndAlso Text.Encoding.UTF8.GetString(Convert.FromBase64String(t)).Contains(";23,0"))

        ' three data points in one file
        export.singleFile = 1
        viewer.Sender.SendWebsocketRequest(clsCacheBase.WebsocketMessageType.configsave_exportscomp, CompressString(Serialize(New ObservableCollection(Of clsExport) From {export})))
        ' Setting singleFile back to 1 gives one file again, whose header now lists all three data
        ' points in the order they were added.
        file = Text.Encoding.UTF8.GetString(Convert.FromBase64String(CStr(viewer.Ask(clsCacheBase.WebsocketMessageType.viewerrequestexportbyname, export.sName)).Split("|simonsplit|")(0)))
        Assert.StartsWith($"Datum;{first.sName};{second.sName};{third.sName}", file)
        Assert.Contains(";23", file)
    End Sub

    <Fact>
    Public Sub ExportByName_UnknownName_AnswersNothing()
        ' An unknown export name must be answered with the literal "nothing", not an empty or
        ' missing answer.
        Assert.Equal("nothing", CStr(Connect().Ask(clsCacheBase.WebsocketMessageType.viewerrequestexportbyname, "noexport" & tag)))
    End Sub

    <Fact>
    Public Sub SavedDataPoints_GoLiveOnReloadhost_PostdkReachesASecondClient()
        Dim name = "Server.Saved." & tag
        ' The whole loaded list is sent with the new entry added, not only the new data point.
        Dim dks As New ObservableCollection(Of clsDataKonfig)(db.LoadDataKonfig().Values)
        dks.Add(New clsDataKonfig With {.sName = name, .bez = name, .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .history = 1})
        Dim poster = Connect()
        Dim watcher = Connect()
        Dim watched As New clsDataKonfig With {.sName = name, .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric}
        watcher.Cache.NewDKCacheDictionary.TryAdd(name, watched)

        poster.Sender.SendWebsocketRequest(clsCacheBase.WebsocketMessageType.configsave_datakonfigscomp, CompressString(Serialize(dks)))
        ' The reload comes after the save. The wait on the server's cache makes sure the new data
        ' point is live before a value is posted.
        poster.Sender.SendWebsocketRequest(clsCacheBase.WebsocketMessageType.configreloadhost)
        Assert.True(WaitFor(Function() db._newDataConfigCache.ContainsKey(name)))
        poster.Sender.PostDKToWebsocket(name, 23.5)
        Assert.True(WaitFor(Function() watched.lastvaluenumeric = 23.5))
    End Sub

    <Fact>
    Public Sub DoRestart_ThenTheServerAnswersAPingAgain()
        ' The restart request goes through a fresh viewer. The db field still holds the old
        ' server, so a changed modStart.Server is the sign that a new one has replaced it.
        Connect().Sender.SendWebsocketRequest(clsCacheBase.WebsocketMessageType.configdorestart)
        Assert.True(WaitFor(Function() modStart.Server IsNot db, 30))
        ' Reusing the ping test makes a new socket against the new server on the same port.
        Viewer_Connects_PingAnsweredWithHostpingansw()
    End Sub

End Class
