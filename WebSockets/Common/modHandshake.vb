Imports System.Security.Cryptography

Namespace Common

    ''' <summary>
    ''' The HTTP upgrade of RFC 6455 (section 4), written out by hand so a link can run over any TCP
    ''' stream, also one opened from a chosen local port or by a host towards a viewer.
    ''' The client tells the other side its network name, its host flag and its allowed cross networks
    ''' in the query of the request target:
    ''' GET /simon?network=&lt;name&gt;&amp;ishost=true|false&amp;crossnetworks=&lt;list&gt; HTTP/1.1
    ''' (values percent-encoded). The server answers 101 with the header X-SiMon-ServiceID holding
    ''' the ID it gave the connection.
    ''' </summary>
    Friend Module modHandshake

        Private Const AcceptGuid As String = "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"
        Private Const MaxHeaderBytes As Integer = 16384
        Friend Const QueryNetwork As String = "network"
        Friend Const QueryIsHost As String = "ishost"
        Friend Const QueryCrossNetworks As String = "crossnetworks"
        Friend Const HeaderServiceID As String = "X-SiMon-ServiceID"

        Friend Function ComputeAccept(key As String) As String
            Return Convert.ToBase64String(SHA1.HashData(Encoding.ASCII.GetBytes(key.Trim() & AcceptGuid)))
        End Function

        ''' <summary>
        ''' Reads byte by byte up to the empty line, so no frame byte after the headers is taken.
        ''' Returns the start line followed by the header lines.
        ''' </summary>
        Friend Function ReadHeaderBlock(stream As Stream) As List(Of String)
            Dim bytes As New List(Of Byte)
            Do
                Dim b As Integer = stream.ReadByte()
                If b < 0 Then Throw New IOException("connection closed during the websocket handshake")
                bytes.Add(CByte(b))
                If bytes.Count > MaxHeaderBytes Then Throw New IOException("websocket handshake too long")
                Dim n As Integer = bytes.Count
                If n >= 4 AndAlso bytes(n - 4) = 13 AndAlso bytes(n - 3) = 10 AndAlso bytes(n - 2) = 13 AndAlso bytes(n - 1) = 10 Then Exit Do
            Loop
            Return Encoding.UTF8.GetString(bytes.ToArray()).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).ToList()
        End Function

        Friend Function ParseHeaders(lines As List(Of String)) As Dictionary(Of String, String)
            Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line In lines.Skip(1)
                Dim colon As Integer = line.IndexOf(":"c)
                If colon > 0 Then headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
            Next
            Return headers
        End Function

        Friend Function ParseQuery(query As String) As Dictionary(Of String, String)
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each pair In query.TrimStart("?"c).Split("&"c, StringSplitOptions.RemoveEmptyEntries)
                Dim eq As Integer = pair.IndexOf("="c)
                If eq < 0 Then
                    values(Uri.UnescapeDataString(pair)) = ""
                Else
                    values(Uri.UnescapeDataString(pair.Substring(0, eq))) = Uri.UnescapeDataString(pair.Substring(eq + 1).Replace("+", " "))
                End If
            Next
            Return values
        End Function

        Friend Sub WriteHeaderBlock(stream As Stream, lines As IEnumerable(Of String))
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(String.Join(vbCrLf, lines) & vbCrLf & vbCrLf)
            stream.Write(bytes, 0, bytes.Length)
            stream.Flush()
        End Sub

        ''' <summary>
        ''' Client side: sends the upgrade request for uri with the three values in its query and checks
        ''' the answer. Returns the service ID the server sent, or "" when it sent none.
        ''' </summary>
        Friend Function RequestUpgrade(stream As Stream, uri As Uri, networkName As String, isHost As Boolean, allowedCrossNetworks As String) As String
            Dim key As String = Convert.ToBase64String(RandomNumberGenerator.GetBytes(16))
            Dim target As String = uri.PathAndQuery & If(String.IsNullOrEmpty(uri.Query), "?", "&") &
                $"{QueryNetwork}={Uri.EscapeDataString(If(networkName, ""))}&{QueryIsHost}={isHost.ToString().ToLowerInvariant()}&{QueryCrossNetworks}={Uri.EscapeDataString(If(allowedCrossNetworks, ""))}"
            WriteHeaderBlock(stream, {$"GET {target} HTTP/1.1",
                                      $"Host: {uri.Authority}",
                                      "Upgrade: websocket",
                                      "Connection: Upgrade",
                                      $"Sec-WebSocket-Key: {key}",
                                      "Sec-WebSocket-Version: 13"})

            Dim answer = ReadHeaderBlock(stream)
            Dim statusParts = answer(0).Split(" "c)
            If statusParts.Length < 2 OrElse statusParts(1) <> "101" Then Throw New IOException($"websocket upgrade refused: {answer(0)}")
            Dim headers = ParseHeaders(answer)
            Dim accept As String = Nothing
            If Not headers.TryGetValue("Sec-WebSocket-Accept", accept) OrElse accept <> ComputeAccept(key) Then Throw New IOException("websocket upgrade answered with a wrong Sec-WebSocket-Accept")
            Dim serviceID As String = Nothing
            If headers.TryGetValue(HeaderServiceID, serviceID) Then Return serviceID
            Return ""
        End Function

        ''' <summary>
        ''' Server side: reads the upgrade request and answers it. A request for another path or one
        ''' that is no websocket upgrade gets 404 or 400 and Nothing is returned; otherwise the values of
        ''' the request's query are returned.
        ''' </summary>
        Friend Function AcceptUpgrade(stream As Stream, expectedPath As String, serviceID As String) As Dictionary(Of String, String)
            Dim request = ReadHeaderBlock(stream)
            Dim startParts = request(0).Split(" "c)
            Dim headers = ParseHeaders(request)
            Dim key As String = Nothing
            Dim upgrade As String = Nothing
            If startParts.Length < 3 OrElse Not startParts(0).Equals("GET", StringComparison.OrdinalIgnoreCase) OrElse
               Not headers.TryGetValue("Upgrade", upgrade) OrElse Not upgrade.Equals("websocket", StringComparison.OrdinalIgnoreCase) OrElse
               Not headers.TryGetValue("Sec-WebSocket-Key", key) Then
                WriteHeaderBlock(stream, {"HTTP/1.1 400 Bad Request", "Connection: close", "Content-Length: 0"})
                Return Nothing
            End If

            Dim target As String = startParts(1)
            Dim queryStart As Integer = target.IndexOf("?"c)
            Dim path As String = If(queryStart < 0, target, target.Substring(0, queryStart))
            If Not path.TrimEnd("/"c).Equals(expectedPath.TrimEnd("/"c), StringComparison.OrdinalIgnoreCase) Then
                WriteHeaderBlock(stream, {"HTTP/1.1 404 Not Found", "Connection: close", "Content-Length: 0"})
                Return Nothing
            End If

            WriteHeaderBlock(stream, {"HTTP/1.1 101 Switching Protocols",
                                      "Upgrade: websocket",
                                      "Connection: Upgrade",
                                      $"Sec-WebSocket-Accept: {ComputeAccept(key)}",
                                      $"{HeaderServiceID}: {serviceID}"})
            Return ParseQuery(If(queryStart < 0, "", target.Substring(queryStart)))
        End Function

    End Module

End Namespace
