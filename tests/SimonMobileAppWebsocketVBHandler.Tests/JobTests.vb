Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json.Linq
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common.Punchthrough
Imports WebSockets.Server

''' <summary>One short test per job of 004 and the websocket library, on 127.0.0.1.</summary>
Public Class JobTests

    ''' <summary>Port of the test server: SIMON_TEST_WS_PORT, else 18765.</summary>
    Private Shared Function TestPort() As Integer
        Dim port As Integer
        ' An unset or non-numeric SIMON_TEST_WS_PORT makes TryParse fail, so the port is 18765.
        Return If(Integer.TryParse(Environment.GetEnvironmentVariable("SIMON_TEST_WS_PORT"), port), port, 18765)
    End Function

    <Fact>
    Public Sub Viewer_TalksWithWebServer_AndManuallyCloseEndsWithoutReconnect()
        Using server As New WebServer("127.0.0.1", TestPort(), "simon")
            Dim requests As New BlockingCollection(Of List(Of Object))
            ' The server raises rText with e.Data holding the message as a JObject at index 1 and
            ' its SimonWebSocketService at index 2. Only "testrequest" messages are kept.
            AddHandler server.rText, Sub(s, e) If CType(e.Data(1), JObject)("m").ToString() = "testrequest" Then requests.Add(e.Data)
            server.Start()

            Dim client As New clsWSClient(New clsWSInitInfo With {.targetIP = "127.0.0.1", .targetPort = TestPort(), .targetChannel = "simon", .networkname = "testnet"})
            client.ChangeSyncContext(Nothing)
            Dim states As New BlockingCollection(Of Boolean)
            Dim answers As New BlockingCollection(Of JObject)
            AddHandler client.ConnectionStateChanged, Sub(s, isConnected) states.Add(isConnected)
            AddHandler client.JObjectReceived, Sub(s, j) If j("m")?.ToString() = "testanswer" Then answers.Add(j)
            client.InitConnection()
            Try
                Dim connected As Boolean
                ' The first state change after InitConnection must arrive within 5 s and must be
                ' "connected".
                Assert.True(states.TryTake(connected, 5000) AndAlso connected)

                ' viewer -> server, in clsWSBase.SendWebSocket's envelope
                Dim callbackID As String = client.SendWebSocket("testrequest", "hello")
                Dim data As List(Of Object) = Nothing
                Assert.True(requests.TryTake(data, 5000))
                Dim request As JObject = data(1)
                Dim service As SimonWebSocketService = data(2)
                Assert.Equal(callbackID, request("c_id").ToString())
                Assert.Equal(service.WebSocketServiceID, request("clientID").ToString())
                Assert.Equal("hello", request("value").ToString())
                Assert.Equal(("testnet", False, "*"), (service.NetworkName, service.IsHost, service.AllowedCrossNetworks))

                ' server -> viewer
                service.SendText(New JObject From {{"m", "testanswer"}, {"c_id", callbackID}, {"d", "world"}}.ToString())
                Dim answer As JObject = Nothing
                Assert.True(answers.TryTake(answer, 5000))
                Assert.Equal("world", answer("d").ToString())

                client.ManuallyClose()
                ' ManuallyClose must raise exactly one state change to False.
                Assert.True(states.TryTake(connected, 5000))
                Assert.False(connected)
                Thread.Sleep(1500)
                ' After 1.5 s the server must hold no open connection, which shows the client did
                ' not reconnect.
                Assert.Empty(server._openConnections)
            Finally
                ' This runs even when an assert fails, so the client never outlives the test.
                client.ManuallyClose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PunchThroughHelper_SurvivesXmlSerializerRoundTrip()
        Dim helper As New clsPunchThroughHelper("testnet", New IPEndPoint(IPAddress.Parse("192.168.1.10"), 50123), New IPEndPoint(IPAddress.Parse("203.0.113.5"), 80))
        helper.ClientExternalIP = "198.51.100.7"
        helper.ClientExternalPort = 61000
        ' SetStep3 adds the host's service ID and internal endpoint, and the round trip must then
        ' report CurrentStep 3.
        helper.SetStep3("service-1", New IPEndPoint(IPAddress.Parse("10.0.0.2"), 40000), New IPEndPoint(IPAddress.Parse("203.0.113.5"), 80))
        Dim xml As String = clsPunchThroughHelper.Serialize(helper)

        ' read as 003 reads it: XmlSerializer over a UTF-16 stream
        Dim stream As New MemoryStream()
        Dim writer As New StreamWriter(stream, Encoding.Unicode)
        writer.Write(xml)
        writer.Flush()
        stream.Position = 0
        Dim back As clsPunchThroughHelper = New XmlSerializer(GetType(clsPunchThroughHelper)).Deserialize(XmlReader.Create(stream))

        Assert.Equal((helper.ChannelSessionID, 3, "testnet", "service-1"), (back.ChannelSessionID, back.CurrentStep, back.NetworkName, back.HostServiceID))
        Assert.Equal(("192.168.1.10", 50123, "198.51.100.7", 61000), (back.ClientInternalIP, back.ClientInternalPort, back.ClientExternalIP, back.ClientExternalPort))
        Assert.Equal(("10.0.0.2", 40000), (back.HostInternalIP, back.HostInternalPort))
        ' Serializing the object read back by clsPunchThroughHelper.Deserialize must give the very
        ' same XML string.
        Assert.Equal(xml, clsPunchThroughHelper.Serialize(clsPunchThroughHelper.Deserialize(Of clsPunchThroughHelper)(xml)))
    End Sub

End Class
