' Stand-in for the remote-access router server, which is not part of this code.
Imports System.Collections.Concurrent
Imports WebSockets.Common
Imports WebSockets.Common.Events
Imports WebSockets.Common.Punchthrough
Imports WebSockets.Server

''' <summary>
''' The router at ws://127.0.0.1:port/router. Every connection says in its upgrade request its network
''' name, whether it is a host and (a host) the networks it takes cross-network messages from. A viewer's
''' frames go to the host of its network with "clientID" set to the viewer's service ID; a host's frames
''' go to the viewer named by their "clientID", to all viewers of its network when they carry none, or,
''' with "tn", to the host of that network when that host allows the sender's network. The router itself
''' answers "hostrouterpingreq" and "hostpunchthroughinformation" and carries "tcppunch" (steps 1-&gt;2
''' and 3-&gt;4), filling in the endpoints it sees.
''' </summary>
Public Class clsRouter
    Implements IDisposable

    Private ReadOnly _server As WebServer
    Private ReadOnly _logger As WebSocketLogger

    ''' <summary>
    ''' ChannelSessionID of a running punch-through → service ID of the viewer that started it.
    ''' </summary>
    Private ReadOnly _punchViewers As New ConcurrentDictionary(Of String, String)

    Public Sub New(port As Integer, Optional logger As WebSocketLogger = Nothing)
        _logger = logger
        _server = New WebServer("127.0.0.1", port, "router", logger)
        AddHandler _server.rText, AddressOf Server_rText
    End Sub

    Public Sub Start()
        _server.Start()
    End Sub

    Private Sub Server_rText(sender As Object, e As TextEventArgs)
        Dim from As SimonWebSocketService = CType(e.Data(2), SimonWebSocketService)
        Try
            Dim message As JObject = CType(e.Data(1), JObject)
            Select Case CStr(message("m")).ToLower()
                Case "hostrouterpingreq"
                    Answer(from, message, "routerhostpingansw", Nothing)
                Case "routerhostpingansw"
                    ' a host's answer to a router ping; the router sends none
                Case "hostpunchthroughinformation"
                    Answer(from, message, "hostpunchthroughinformation", FindHost(from.NetworkName) IsNot Nothing)
                Case "tcppunch"
                    Punch(from, message)
                Case Else
                    Relay(from, message, CStr(e.Data(0)))
            End Select
        Catch ex As Exception
            _logger?.GetLogWrapper()?.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The router's own answer: m, the request's c_id and clientID, and v when given.
    ''' </summary>
    Private Shared Sub Answer(toService As SimonWebSocketService, request As JObject, method As String, value As Object)
        Dim answerMessage As New JObject From {{"m", method}, {"c_id", request("c_id")}, {"clientID", toService.WebSocketServiceID}}
        If value IsNot Nothing Then answerMessage.Add("v", JToken.FromObject(value))
        toService.Send(answerMessage.ToString())
    End Sub

    Private Sub Relay(from As SimonWebSocketService, message As JObject, text As String)
        If Not from.IsHost Then
            Dim host As SimonWebSocketService = FindHost(from.NetworkName)
            If host Is Nothing Then Return
            message("clientID") = from.WebSocketServiceID
            host.Send(message.ToString())
            Return
        End If

        Dim targetNetwork As String = CStr(message("tn"))
        If Not String.IsNullOrEmpty(targetNetwork) Then
            Dim targetHost As SimonWebSocketService = FindHost(targetNetwork)
            If targetHost IsNot Nothing AndAlso Allows(targetHost.AllowedCrossNetworks, from.NetworkName) Then targetHost.Send(text)
            Return
        End If

        Dim clientID As String = CStr(message("clientID"))
        For Each viewer In _server._openConnections.Where(Function(c) Not c.IsHost AndAlso c.NetworkName = from.NetworkName)
            If String.IsNullOrEmpty(clientID) OrElse viewer.WebSocketServiceID = clientID Then
                Try
                    viewer.Send(text)
                Catch ex As Exception
                    _logger?.GetLogWrapper()?.LogError(ex)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Step 1 from a viewer: adds the viewer's endpoint as the router sees it (ClientExternal) and hands
    ''' step 2 to the host of the viewer's network. Step 3 from the host's punch link: adds that link's
    ''' endpoint as the router sees it (HostExternal) and sends step 4 to the viewer and back to the host.
    ''' </summary>
    Private Sub Punch(from As SimonWebSocketService, message As JObject)
        Dim helper As clsPunchThroughHelper = clsPunchThroughHelper.Deserialize(Of clsPunchThroughHelper)(CStr(message("v")))
        Dim seen As IPEndPoint = DirectCast(from._tcpClient.Client.RemoteEndPoint, IPEndPoint)
        Select Case helper.CurrentStep
            Case 1
                helper.ClientExternalIP = seen.Address.ToString()
                helper.ClientExternalPort = seen.Port
                helper.CurrentStep = 2
                _punchViewers(helper.ChannelSessionID) = from.WebSocketServiceID
                FindHost(from.NetworkName)?.Send(PunchMessage(helper, message, from.WebSocketServiceID))
            Case 3
                helper.HostExternalIP = seen.Address.ToString()
                helper.HostExternalPort = seen.Port
                helper.CurrentStep = 4
                Dim viewerID As String = Nothing
                If _punchViewers.TryRemove(helper.ChannelSessionID, viewerID) Then
                    _server._openConnections.FirstOrDefault(Function(c) c.WebSocketServiceID = viewerID)?.Send(PunchMessage(helper, message, viewerID))
                End If
                from.Send(PunchMessage(helper, message, from.WebSocketServiceID))
        End Select
    End Sub

    Private Shared Function PunchMessage(helper As clsPunchThroughHelper, request As JObject, clientID As String) As String
        Return New JObject From {{"m", "tcppunch"}, {"c_id", request("c_id")}, {"clientID", clientID}, {"v", clsPunchThroughHelper.Serialize(helper)}}.ToString()
    End Function

    ''' <summary>
    ''' The host of networkName connected last, or Nothing.
    ''' </summary>
    Private Function FindHost(networkName As String) As SimonWebSocketService
        Return _server._openConnections.LastOrDefault(Function(c) c.IsHost AndAlso c.NetworkName = networkName)
    End Function

    ''' <summary>
    ''' allowedNetworks is "*" or a list of network names separated by "|", ";" or ",".
    ''' </summary>
    Private Shared Function Allows(allowedNetworks As String, networkName As String) As Boolean
        If allowedNetworks = "*" Then Return True
        Return If(allowedNetworks, "").Split({"|"c, ";"c, ","c}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries).Contains(networkName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Dispose()
    End Sub

End Class
