' Sends pipe-separated, encrypted text datagrams over UDP, by default as a local broadcast.
' BroadcastHelloRequest passes a fixed hello request to BroadcastUDP, which targets the broadcast
' address through SendUDP. SendUDP builds the message and sends one datagram from each
' non-loopback local IPv4 address returned by GetLocalIPv4Addresses. Failures are logged rather
' than thrown, and each address has its own handler, so a failing interface does not stop the
' others.
Imports System.Net.Sockets
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text

Public Module modNetwork

    Public Sub BroadcastHelloRequest(senderName As String, encryption As CryptoLib.ICrypt, Optional port As Integer = 18977)
        Try
            ' The first item is not "@hello", so SendUDP appends both items, giving plain text
            ' such as "name|<viewer type number>|@requesthello|SiMon" before encryption.
            Dim helloRequest = New List(Of String) From {"@requesthello", "SiMon"}
            BroadcastUDP(senderName, clsSiMonInstanz.InstanzTyp._Viewer, port, helloRequest, encryption)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' create broadcast UDP message
    ''' </summary>
    ''' <param name="senderName">SiMonSensor Name</param>
    ''' <param name="senderType">SiMonSensor Type</param>
    ''' <param name="port">clients should listen at the other end</param>
    Public Sub BroadcastUDP(senderName As String,
                            senderType As clsSiMonInstanz.InstanzTyp,
                            port As Integer,
                            data As List(Of String),
                            encryption As CryptoLib.ICrypt)
        Try
            SendUDP(senderName,
                    senderType,
                    IPAddress.Broadcast,
                    port,
                    data,
                    encryption)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Baut aus den übergebenen Parametern einen Datenstring zusammen um diesen via UDP zu verschicken.
    ''' </summary>
    ''' <param name="senderName"></param>
    ''' <param name="senderType"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Public Sub SendUDP(senderName As String,
                       senderType As clsSiMonInstanz.InstanzTyp,
                       ip As IPAddress,
                       port As Integer,
                       data As List(Of String),
                       encryption As CryptoLib.ICrypt)
        Dim ascii As ASCIIEncoding = Nothing
        Dim separator As String = "|"

        Try
            ascii = New System.Text.ASCIIEncoding
            Dim localIpAddress = GetLocalIPv4Addresses()
            ' If no local address is found, nothing is sent.
            For Each localIP In localIpAddress

                Try
                    ' Binding to the local address with port 0 lets the OS pick the source port,
                    ' and each datagram carries that address as its source.
                    Using UDP = New UdpClient(New IPEndPoint(localIP, 0))

                        ' Set socket options
                        UDP.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                        UDP.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, 1)

                        Dim sb As New StringBuilder
                        sb.Append(senderName).Append(separator)
                        sb.Append(CInt(senderType))


                        If data.Count > 0 Then
                            ' A leading "@hello" replaces the whole payload with the fixed
                            ' "@hello|SiMon" suffix, and any other items are ignored.
                            If String.Equals(data.Item(0), "@hello") Then
                                sb.Append(separator).Append("@hello").Append(separator).Append("SiMon")
                            Else
                                For Each strData In data
                                    ' Stops at the first blank item: {"a", "", "b"} sends only
                                    ' "|a" after the header.
                                    If String.IsNullOrWhiteSpace(strData) Then
                                        Exit For
                                    Else
                                        sb.Append(separator).Append(strData)
                                    End If
                                Next
                            End If
                        End If


                        Dim dataSND = sb.ToString
                        ' encryption is called without a null check, so callers must pass one.
                        dataSND = encryption.Encrypt(dataSND)
                        ' A time-to-live of 1 keeps the datagram within the local network segment.
                        UDP.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.IpTimeToLive, 1)

                        UDP.EnableBroadcast = True
                        ' The length is counted in characters; ASCII encodes one byte per
                        ' character, so it matches the byte array.
                        UDP.Send(ascii.GetBytes(dataSND), dataSND.Length, New IPEndPoint(ip, port))
                    End Using
                Catch ex As Exception
                    LogError(ex)
                End Try

            Next localIP

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Public Function GetLocalIPv4Addresses(ipFilter As String) As List(Of IPAddress)

        ' A blank filter means no filtering.
        If String.IsNullOrWhiteSpace(ipFilter) Then
            Return GetLocalIPv4Addresses()
        End If

        Return GetLocalIPv4Addresses(New List(Of String) From {ipFilter})

    End Function

    Public Function GetLocalIPv4Addresses(Optional ipFilter As IEnumerable(Of String) = Nothing) As List(Of IPAddress)
        Dim ipList As New List(Of IPAddress)
        Try
            Dim hostEntry As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
            Dim addressListQuery = hostEntry?.AddressList?.Where(Function(ip) ip.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(ip))
            ' Filter entries must equal an address's text form exactly.
            Dim addressList = If(ipFilter Is Nothing, addressListQuery, addressListQuery?.Where(Function(x) ipFilter.Contains(x.ToString)))
            If addressList IsNot Nothing Then
                ipList.AddRange(addressList)
            End If
        Catch ex As Exception
            ' A lookup failure is logged, and an empty list is returned.
            LogError(ex)
        End Try
        Return ipList
    End Function


End Module
