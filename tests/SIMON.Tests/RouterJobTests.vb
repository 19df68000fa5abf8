Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports Simon_MobileAppWebsocketVBHandler
Imports Xunit.Abstractions

''' <summary>
''' The router stand-in (stubs/Router) on 127.0.0.1 and SIMON_TEST_ROUTER_PORT (default 18767), and the
''' real server, started as Main starts it with router settings, on 127.0.0.1 and SIMON_TEST_HOST_PORT
''' (default 18768), host of the network "testnet" at that router; both stopped at the end.
''' </summary>
Public Class RouterFixture
    Implements IDisposable

    ''' <summary>
    ''' Both router-test ports come from the environment with fixed fallbacks. CInt throws on a set
    ''' but non-numeric value, so the fixture fails to build instead of falling back.
    ''' </summary>
    Public Shared ReadOnly RouterPort As Integer = CInt(If(Environment.GetEnvironmentVariable("SIMON_TEST_ROUTER_PORT"), "18767"))
    Public Shared ReadOnly HostPort As Integer = CInt(If(Environment.GetEnvironmentVariable("SIMON_TEST_HOST_PORT"), "18768"))
    Public Const Network As String = "testnet"

    ''' <summary>
    ''' The field initializer builds the router on RouterPort before the constructor body runs, so
    ''' Router.Start in New always has an instance.
    ''' </summary>
    Public ReadOnly Router As New SimonRouter.clsRouter(RouterPort)
    Public ReadOnly DB As SQLDBHandlingBase

    Public Sub New()
        ' The router starts first because StartServer is handed RouterPort and Network for the
        ' server's router link. Network makes the server the host of "testnet" at that router.
        Router.Start()
        DB = StartServer(FirebirdFixture.IniFor(enumDBType.firebird), "127.0.0.1", HostPort, "127.0.0.1", RouterPort, Network, "*")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server stops before the router, which is the reverse of the start order.
        DB.StopWebsocket()
        Router.Dispose()
    End Sub
End Class

''' <summary>One short test per remote job: the host's router link, a login through the router, punch-through.</summary>
Public Class RouterJobTests
    Implements IClassFixture(Of RouterFixture), IDisposable

    Private ReadOnly db As SQLDBHandlingBase
    Private ReadOnly output As ITestOutputHelper
    ''' <summary>
    ''' The time-of-day suffix down to milliseconds gives each test instance its own user. The
    ''' database outlives the test run, and xUnit builds a new instance for every test.
    ''' </summary>
    Private ReadOnly user As String = "remote" & DateTime.Now.ToString("HHmmssfff")
    Private ReadOnly sockets As New List(Of IWebsocket)

    Public Sub New(fixture As RouterFixture, output As ITestOutputHelper)
        db = fixture.DB
        Me.output = output
        Dim saved As New clsUser With {.Benutzername = user, .startupSchema = "start"}
        saved.SetPassword("geheim")
        ' The user must be written with exactly one row reported. Otherwise the test stops here,
        ' before any login is tried.
        Assert.Equal(1, db.schreibeUser(saved))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The null-conditional is needed because RemoteLogin adds result?.ResultingSocket before
        ' asserting success, so the list can hold Nothing.
        sockets.ForEach(Sub(s) s?.ManuallyClose())
    End Sub

    ''' <summary>Logs user in through the router, as a remote viewer of the host's network.</summary>
    Private Function RemoteLogin(forceRouter As Boolean) As clsHostLoginResultArgs
        ' A login through the router needs the host's router link usable first. WaitFor gives up
        ' after its default 10 s.
        Assert.True(ServerJobTests.WaitFor(Function() db.routerClient.ConnectionUsable))
        ' The router is the target and the local port is 0, so the login reaches the host through
        ' the router by network name. forceRouter decides whether punch-through may be tried.
        Dim result = New clsHostLogin("127.0.0.1", RouterFixture.RouterPort, 0).TryLogin(RouterFixture.Network, True, user, "geheim", New clsHostLoginOptions With {.ForceRouter = forceRouter})
        ' The socket is added before the success assert, so Dispose also closes a socket from a
        ' failed login.
        sockets.Add(result?.ResultingSocket)
        Assert.True(result.WasSuccessful)
        Return result
    End Function

    <Fact>
    Public Sub RemoteLogin_ForcedRouter_SameAnswerAsLocal_HistoryValuesComeBackOverTheRouter()
        ' This is a direct login to HostPort with no router. Its answer is the reference the
        ' remote login is compared with.
        Dim local = New clsHostLogin("", 0, RouterFixture.HostPort).TryLogin("127.0.0.1", False, user, "geheim")
        sockets.Add(local.ResultingSocket)
        Dim remote = RemoteLogin(forceRouter:=True)
        Dim socket = remote.ResultingSocket
        Assert.Equal(enumConnectionInformation.wsConnInfo_connectedRouter, socket.ConnectionInformationEnumValue)
        Assert.Equal((True, "start"), (local.WasSuccessful, local.StartupSchema))
        Assert.Equal((local.StartupSchema, local.UserXamlTag), (remote.StartupSchema, remote.UserXamlTag))
        Dim answers As New BlockingCollection(Of String)
        ' The handler is attached before the login request so the "userlogin" answer cannot be
        ' missed. Its "d" holds "|"-separated fields with the user ID first.
        AddHandler socket.JObjectReceived, Sub(s, j) If j("m")?.ToString() = "userlogin" Then answers.Add(j("d").ToString())
        Assert.True(New clsLogin(socket).SendAndWaitForLoginRequest(user, "geheim").WasSuccessful)
        Dim d As String = Nothing
        Assert.True(answers.TryTake(d, 5000))
        Assert.Equal(db.UserLoginWithUserReturning(user, "geheim").ID.ToString(), d.Split("|"c)(0))

        Dim name = "Router.Test." & user
        Assert.Equal(1, db.schreibeDataKonfig(New clsDataKonfig With {.sName = name, .bez = name, .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .history = 1}, True))
        Dim dk = db._newDataConfigCache(name)
        Dim t As New Date(2024, 5, 1, 12, 0, 0)
        ' The value is queued on the server's DB stack. The wait for CountOfDBStack = 0 makes sure
        ' it is stored before the viewer asks for it.
        db.schreibeDataWert2DB_byDataKonfig(dk, dk.valuetyp, t, _WertNumeric:=21.5)
        Assert.True(ServerJobTests.WaitFor(Function() db.CountOfDBStack = 0))
        ' The range runs from t minus 1 s to t plus 1 s, so the single value written at t is the
        ' only expected answer. The cast needs the router socket to be a clsWSClient.
        Dim values As ObservableCollection(Of clsValueDate) = New TestViewer(CType(socket, clsWSClient)).Ask(clsCacheBase.WebsocketMessageType.viewerrequestdiagrammcomp,
                                                                                                           $"{name}|{t.AddSeconds(-1).ToWebsocketString()}|{t.AddSeconds(1).ToWebsocketString()}")
        Assert.Equal({(t, 21.5)}, values.Select(Function(v) (v.Datum, v.WertNumeric)))
    End Sub

    <Fact>
    Public Sub RemoteLogin_PunchThroughAllowed_EndsDirectOrOnTheRouter()
        Dim watch = Stopwatch.StartNew()
        ' The stopwatch spans the whole remote login, including any punch-through attempt, so the
        ' elapsed time tells a direct link from a later fall-back to the router.
        Dim seen = RemoteLogin(forceRouter:=False).ResultingSocket.ConnectionInformationEnumValue
        Dim line = $"remote login with punch-through allowed ended on {seen} after {watch.Elapsed.TotalSeconds:0.0} s"
        output.WriteLine(line)
        Console.WriteLine("[RouterJobTests] " & line)
        ' Direct, or on the router only after the 10 s the viewer gives the punched link.
        Assert.True(seen = enumConnectionInformation.wsConnInfo_connectedPunchThrough OrElse
                    (seen = enumConnectionInformation.wsConnInfo_connectedRouter AndAlso watch.Elapsed.TotalSeconds >= 10), line)
    End Sub

End Class
