' Sends encrypted, pipe-delimited UDP messages to other instances and provides small lookups used
' by the data-value code of this partial class. SendUDP builds one text line from the instance
' name, the instance type and up to six fields. It encrypts that line with xNetAES and sends it
' from a separate socket bound to each local IPv4 address. The targets depend on the own instance
' type, on whether OnlyIP is given, on CachedIPs and on the online viewers in SiMonUDPList.
' DebugLevelVerify decides whether a message name is sent at all, and the lookup functions read
' _newDataConfigCache or map a DataKonfigTyp to column and table names.
Imports System.Collections.ObjectModel
Imports System.IO
Imports FirebirdSql.Data.FirebirdClient
Imports Newtonsoft.Json
Imports PelnoVia
Imports xNet.Net

Partial Public MustInherit Class SQLDBHandlingBase

    ''' <summary>
    ''' Walks all image records from LoadBilder. For each record with a non-empty pfad whose file is
    ''' absent under BilderDestPath, it reloads the record with its binary data by ID and reads its
    ''' Binary property. A failure for one image is logged and the loop moves on to the next; a
    ''' failure in LoadBilder itself reaches the outer handler.
    ''' </summary>
    Public Sub CheckImages(Optional BilderColl As ObservableCollection(Of clsBilder) = Nothing)
        Try
            Dim myQ As New ObservableCollection(Of clsBilder)
            myQ = LoadBilder(False, False)

            For Each itm In myQ
                ' The destination folder is created inside the loop, so it is never created when
                ' there are no image records.
                If Not IO.Directory.Exists(BilderDestPath) Then IO.Directory.CreateDirectory(BilderDestPath)
                If Not String.IsNullOrEmpty(itm.pfad) Then
                    ' pfad is treated as a path relative to BilderDestPath.
                    If Not System.IO.File.Exists(Path.Combine(BilderDestPath, itm.pfad)) Then
                        Try
                            itm = LoadBildWithBinaryByID(itm.ID)
                            Dim b = itm.Binary
                        Catch ex As Exception
                            LogError(ex, True, False)
                        End Try
                    End If
                End If
            Next
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Public Sub SendUDP(_feld1 As String, _feld2 As String, _feld3 As String, _feld4 As String, _feld5 As String, _feld6 As String,
                       Optional OnlyIP As String = "", Optional OptionalIName As String = "",
                       Optional OptionalITyp As clsSiMonInstanz.InstanzTyp = Nothing,
                       Optional ByRef _refDK As clsDataKonfig = Nothing, Optional wasReceived As Boolean = False)
        Try
            ' When DebugLevelVerify rejects the name for the current debug level, the method
            ' returns before any socket is created.
            If Not DebugLevelVerify(_feld1) Then Exit Sub
            Dim U As System.Net.Sockets.UdpClient = Nothing
            ' One UdpClient is made per local address and bound to port 0, so the OS picks a free
            ' source port. Sending from each address lets the datagram leave through every local
            ' network.
            Dim IPs As System.Net.IPAddress() = GetLocalIPv4Addresses()
            For Each ipa As System.Net.IPAddress In IPs
                U = New System.Net.Sockets.UdpClient(New System.Net.IPEndPoint(ipa, 0))
                ' Broadcast must be enabled for the @hello sends to IPAddress.Broadcast. DontRoute
                ' limits datagrams to directly attached networks instead of going through the
                ' routing table.
                U.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.Broadcast, 1)
                U.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.DontRoute, 1)

                ' Only non-IPv6 addresses build and send the message; an IPv6 socket is created
                ' but nothing is sent from it.
                If Not ipa.AddressFamily = System.Net.Sockets.AddressFamily.InterNetworkV6 Then
                    If Not DebugLevelVerify(_feld1) Then Exit Sub

                    Dim Enc As New System.Text.ASCIIEncoding

                    Dim sendestring As String

                    Try
                        ' Name precedence is OptionalIName first, then _InstName, then the fixed
                        ' text "Instanzname01".
                        If String.IsNullOrEmpty(OptionalIName) Then
                            If Not String.IsNullOrEmpty(_InstName) Then
                                sendestring = _InstName & "|"
                            Else
                                sendestring = "Instanzname01|"
                            End If
                        Else
                            If Not String.IsNullOrEmpty(OptionalIName) Then
                                sendestring = OptionalIName & "|"
                            Else
                                sendestring = "Instanzname01|"
                            End If
                        End If

                        ' An omitted OptionalITyp is Nothing, which for an enum is 0, so the
                        ' instance's own _InstTyp is sent. An explicit zero-valued type is
                        ' therefore never sent as such.
                        If OptionalITyp = 0 Then
                            sendestring = sendestring & _InstTyp.ToString
                        Else
                            sendestring = sendestring & OptionalITyp.ToString
                        End If

                        If _feld1 = "@hello" Then
                            sendestring &= "|@hello|" & "SiMon"
                        Else
                            ' Each field is appended only while every earlier field is non-empty.
                            ' An empty field2 drops fields 3 to 6 even when they hold values.
                            If Not String.IsNullOrEmpty(_feld1) Then
                                sendestring = sendestring & "|" & _feld1
                                If Not String.IsNullOrEmpty(_feld2) Then
                                    sendestring = sendestring & "|" & _feld2
                                    If Not String.IsNullOrEmpty(_feld3) Then
                                        sendestring = sendestring & "|" & _feld3
                                        If Not String.IsNullOrEmpty(_feld4) Then
                                            sendestring = sendestring & "|" & _feld4
                                            If Not String.IsNullOrEmpty(_feld5) Then
                                                sendestring = sendestring & "|" & _feld5
                                                If Not String.IsNullOrEmpty(_feld6) Then
                                                    sendestring = sendestring & "|" & _feld6
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' _feld1 is dereferenced here. If it is Nothing this raises, the general
                        ' handler below logs it, and nothing is sent from this address.
                        If _feld1.StartsWith("@") Then
                            ' Among "@" messages only @hello is recorded. A plain data message is
                            ' recorded only when its config in _newDataConfigCache has FilterOUT =
                            ' 1; a name missing from the cache is not recorded.
                            If _feld1 = "@hello" Then AddMessageToCollection(sendestring & "", _SysUDPSend, True)
                        Else
                            Dim DK As clsDataKonfig = Nothing

                            If _newDataConfigCache.TryGetValue(_feld1, DK) AndAlso DK.FilterOUT = 1 Then
                                AddMessageToCollection(sendestring & "", _SysUDPSend, True)
                            End If
                        End If


                        ' Encryption happens after recording, so AddMessageToCollection receives
                        ' the plain text. Send gets the string length as its byte count, which
                        ' matches the ASCII bytes because ASCIIEncoding emits one byte per
                        ' character (non-ASCII characters become '?').
                        sendestring = xNetAES.Encrypt(sendestring)

                        U.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.IP, Net.Sockets.SocketOptionName.IpTimeToLive, True)

                        U.EnableBroadcast = True
                        ' Without OnlyIP, targets come from CachedIPs (a "|"-separated address
                        ' list, with empty entries skipped) and from SiMonUDPList. With OnlyIP,
                        ' the addresses listed there replace them.
                        If String.IsNullOrEmpty(OnlyIP) Then
                            Select Case _InstTyp
                                Case clsSiMonInstanz.InstanzTyp._Host
                                    If _feld1.StartsWith("@") Then
                                        ' @hello is broadcast once to each listening port,
                                        ' independent of CachedIPs, so both kinds of instance can
                                        ' receive it.
                                        If _feld1 = "@hello" Then
                                            'ask for new Host-Nothing SiMon listen
                                            Dim HelloNothing As New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, SiMon_UDP_Port_Send_ForHost)
                                            U.Send(Enc.GetBytes(sendestring), sendestring.Length, HelloNothing)
                                            'ask for new RemoteViewer-SiMon
                                            Dim HelloSSimon As New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, SiMon_UDP_Port_Send_ForViewer)
                                            U.Send(Enc.GetBytes(sendestring), sendestring.Length, HelloSSimon)

                                        Else
                                            ' Other "@" messages go to every cached address on the
                                            ' host port and to every online viewer on the viewer
                                            ' port. IPAddress.Parse throws on a malformed entry,
                                            ' which ends sending from this local address through
                                            ' the general handler.
                                            If Not IsNothing(CachedIPs) Then
                                                For Each ipadr In CachedIPs.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                                                    U.Send(Enc.GetBytes(sendestring), sendestring.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipadr), SiMon_UDP_Port_Send_ForHost))
                                                Next
                                            End If

                                            ' Leaving here skips the viewers for this address
                                            ' only; remaining local addresses are still served.
                                            If IsNothing(SiMonUDPList) Then Exit Try


                                            For Each ipadr In From x In SiMonUDPList Where x.InstType = clsSiMonInstanz.InstanzTyp._Viewer And x.online
                                                U.Send(Enc.GetBytes(sendestring), sendestring.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipadr.IPAdresse), SiMon_UDP_Port_Send_ForViewer))
                                            Next

                                        End If
                                    Else
                                        ' A plain data message reaches cached addresses only when
                                        ' its config has FilterOUT = 1. It reaches online viewers
                                        ' only when _feld1 is in _ViewerDKList, so a name matching
                                        ' neither condition is sent nowhere.
                                        If Not IsNothing(CachedIPs) Then
                                            Dim DK As clsDataKonfig = Nothing

                                            If _newDataConfigCache.TryGetValue(_feld1, DK) AndAlso DK.FilterOUT = 1 Then
                                                For Each ipadr In CachedIPs.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                                                    U.Send(Enc.GetBytes(sendestring), sendestring.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipadr), SiMon_UDP_Port_Send_ForHost))

                                                Next
                                            End If

                                        End If

                                        ' Exit Try continues after End Try, so the socket for this
                                        ' address is still closed below.
                                        If IsNothing(SiMonUDPList) Then Exit Try


                                        For Each ipadr In From x In SiMonUDPList Where x.InstType = clsSiMonInstanz.InstanzTyp._Viewer And x.online
                                            If _ViewerDKList.Contains(_feld1) Then
                                                U.Send(Enc.GetBytes(sendestring), sendestring.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipadr.IPAdresse), SiMon_UDP_Port_Send_ForViewer))
                                            End If
                                        Next

                                    End If
                                Case clsSiMonInstanz.InstanzTyp._Viewer
                                    If IsNothing(CachedIPs) Then Exit Try

                                    ' Each target has its own Try, so a bad entry is logged
                                    ' together with the message text and the loop continues with
                                    ' the next address. Both branches send to the host port.
                                    For Each ipadr In CachedIPs.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                                        Try
                                            If _feld1.StartsWith("@") Then
                                                U.Send(Enc.GetBytes(sendestring), sendestring.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipadr), SiMon_UDP_Port_Send_ForHost))

                                            Else
                                                U.Send(Enc.GetBytes(sendestring), sendestring.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipadr), SiMon_UDP_Port_Send_ForHost))

                                            End If
                                        Catch ex As Exception
                                            LogInfo("Fehler, evtl IP falsch? -> _feld1=" & _feld1 & ", ip=" & ipadr & ", sendeString=" & sendestring, True, False)
                                            LogError(ex, True, False)
                                        End Try
                                    Next
                                ' Instance types other than _Host and _Viewer send nothing.
                                Case Else

                            End Select
                        Else
                            Select Case _InstTyp
                                Case clsSiMonInstanz.InstanzTyp._Host

                                    If _feld1.StartsWith("@") Then
                                        If _feld1 = "@hello" Then
                                            'ask for new Host-Nothing SiMon listen
                                            Dim HelloNothing As New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, SiMon_UDP_Port_Send_ForHost)
                                            U.Send(Enc.GetBytes(sendestring), sendestring.Length, HelloNothing)
                                            'ask for new RemoteViewer-SiMon
                                            Dim HelloSSimon As New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, SiMon_UDP_Port_Send_ForViewer)
                                            U.Send(Enc.GetBytes(sendestring), sendestring.Length, HelloSSimon)
                                        Else
                                            ' With OnlyIP on a host, "@" messages other than
                                            ' @hello go to each listed address on both ports. A
                                            ' plain data message (no "@") has no branch in this
                                            ' case and is not sent.
                                            If Not IsNothing(OnlyIP) Then
                                                For Each ipadr In OnlyIP.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                                                    U.Send(Enc.GetBytes(sendestring), sendestring.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipadr), SiMon_UDP_Port_Send_ForHost))
                                                    U.Send(Enc.GetBytes(sendestring), sendestring.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipadr), SiMon_UDP_Port_Send_ForViewer))
                                                Next
                                            End If
                                        End If
                                    End If
                                Case clsSiMonInstanz.InstanzTyp._Viewer
                                    ' A viewer with OnlyIP sends to each listed address on the
                                    ' host port and logs errors per address.
                                    For Each ipadr In OnlyIP.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                                        Try
                                            If _feld1.StartsWith("@") Then
                                                U.Send(Enc.GetBytes(sendestring), sendestring.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipadr), SiMon_UDP_Port_Send_ForHost))

                                            Else
                                                U.Send(Enc.GetBytes(sendestring), sendestring.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipadr), SiMon_UDP_Port_Send_ForHost))

                                            End If
                                        Catch ex As Exception
                                            LogError(ex, True, False)
                                        End Try
                                    Next
                            End Select

                        End If


                    Catch ex As System.Net.Sockets.SocketException
                        ' Socket errors are written only to the console, while any other exception
                        ' is also recorded and logged. In both cases the socket for this address
                        ' is closed and the loop continues.
                        Console.WriteLine("ERROR ON SEND:" & _feld1 & "|" & _feld2 & "|" & _feld3)
                        Console.WriteLine("SocketException Code: " & ex.ErrorCode)
                        Console.WriteLine(ex.ToString)
                    Catch ex As Exception
                        AddMessageToCollection("ERROR ON SEND:" & _feld1 & "|" & _feld2 & "|" & _feld3, _SysUDPSend, True)
                        LogError(ex, True, False)
                    End Try

                    Enc = Nothing
                    ' The socket bound to this address is released before the next local address
                    ' is tried.
                    If Not IsNothing(U) Then U.Close()
                    U = Nothing
                End If
            Next


            ' This closes the socket left over when the last address was IPv6, because the close
            ' inside the loop runs only for other addresses.
            If Not IsNothing(U) Then U.Close()
            U = Nothing

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Maps a value type to the column that holds its last value. String and XAML share
    ''' lastvaluetext, while _nix and any unlisted value return "", which callers must treat as "no
    ''' column".
    ''' </summary>
    Public Function GetDKDBFieldNameByType(mytype As clsDataKonfig.DataKonfigTyp) As String
        Try
            Select Case mytype
                Case clsDataKonfig.DataKonfigTyp._nix
                    Return ""
                Case clsDataKonfig.DataKonfigTyp._Integer
                    Return "lastvalueint"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    Return "lastvaluebool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    Return "lastvaluenumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    Return "lastvaluetext"
                Case clsDataKonfig.DataKonfigTyp._XAML
                    Return "lastvaluetext"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Maps a value type to its history table, with XAML mapped to TDataWerteBlob; _nix and
    ''' unlisted values return "".
    ''' </summary>
    Public Function GetHistroyDBNameByType(myType As clsDataKonfig.DataKonfigTyp) As String
        Try
            Select Case myType
                Case clsDataKonfig.DataKonfigTyp._nix
                    Return ""
                Case clsDataKonfig.DataKonfigTyp._Integer
                    Return "TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    Return "TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    Return "TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    Return "TDataWerteText"
                Case clsDataKonfig.DataKonfigTyp._XAML
                    Return "TDataWerteBlob"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Searches the cached configs linearly by ID and returns the first match's bez, or "" when no
    ''' config has that ID. The cost grows with the cache size.
    ''' </summary>
    Public Function getBezDataKonfigFromID(ID As Long) As String
        Dim res As String = ""
        Try
            Dim newdk = _newDataConfigCache.Values.FirstOrDefault(Function(x) x.ID = ID)
            If Not IsNothing(newdk) Then
                res = newdk.bez
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        Return res
    End Function
    ''' <summary>
    ''' Uses the same lookup; an unknown ID yields the enum's zero value.
    ''' </summary>
    Public Function getValueTypDataKonfigFromID(ID As Long) As clsDataKonfig.DataKonfigTyp
        Dim res As clsDataKonfig.DataKonfigTyp = 0
        Try
            Dim newdk = _newDataConfigCache.Values.FirstOrDefault(Function(x) x.ID = ID)
            If Not IsNothing(newdk) Then res = newdk.valuetyp
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        Return res
    End Function
    ''' <summary>
    ''' Uses the same lookup and returns Dezimalen, or 0 for an unknown ID, so callers cannot tell
    ''' "no decimals" from "not found".
    ''' </summary>
    Public Function getDez(refid As Long) As Long
        Dim res As Long = 0
        Try
            Dim newdk = _newDataConfigCache.Values.FirstOrDefault(Function(x) x.ID = refid)
            If Not IsNothing(newdk) Then res = newdk.Dezimalen
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Writes myV as a value of the xNetDKRedundanzIsMaster data config, stamped with the current
    ''' local time. Errors are logged, not raised.
    ''' </summary>
    Public Sub setImMasterWithValue(myV As Integer)
        Try
            schreibeDataWert2DB_byDataKonfig(xNetDKRedundanzIsMaster, 2, Date.Now, 0, myV, 0, "", False, False)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Stores value in the valDate field that matches dk.valuetyp. Booleans are kept as 1 or 0:
    ''' "True" converts to True and then to 1, and XAML goes into WertText like strings. A value
    ''' that cannot be converted raises inside the Try, so it is logged and the target field keeps
    ''' its old content. _nix and other types leave valDate untouched.
    ''' </summary>
    Private Sub SetValueDependingOnValueType(dk As clsDataKonfig, ByRef valDate As clsValueDate, value As Object)
        Try
            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    valDate.WertBool = Convert.ToInt32(Convert.ToBoolean(value))
                Case clsDataKonfig.DataKonfigTyp._Integer
                    valDate.WertInt = Convert.ToInt32(value)
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    valDate.WertNumeric = Convert.ToDouble(value)
                Case clsDataKonfig.DataKonfigTyp._String
                    valDate.WertText = Convert.ToString(value)
                Case clsDataKonfig.DataKonfigTyp._XAML
                    valDate.WertText = Convert.ToString(value)
            End Select
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the history table for dk. Only Bool, Integer, Numeric and String are mapped, so XAML
    ''' and _nix give "", unlike GetHistroyDBNameByType, which maps XAML to TDataWerteBlob.
    ''' </summary>
    Friend Function GetHistoryValueTableName(dk As clsDataKonfig) As String
        Dim valueTable = ""
        Try
            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    valueTable = "TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Integer
                    valueTable = "TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    valueTable = "TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    valueTable = "TDataWerteText"
            End Select
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return valueTable
    End Function
    <Obsolete("Does something but not much. Should be changed")>
    Private Function DebugLevelVerify(_sName As String) As Boolean
        Try
            If IsNothing(DebugLevel) Then Return True
            ' VB Select Case does not fall through, so @systemmessage still passes at level 0.
            Select Case DebugLevel.lastvalueint(True, 1)

                Case 0
                    If _sName = "@DBStackCount" Then Return False
                    If _sName = "@UDPListCountHost" Then Return False
                    If _sName = "@BWCountMacros" Then Return False
                    If _sName = "@BWCountFormeln" Then Return False
                    If _sName = "@BWCountRegeln" Then Return False

                Case 1
                    If _sName = "@DBStackCount" Then Return False
                    If _sName = "@UDPListCountHost" Then Return False
                    If _sName = "@BWCountMacros" Then Return False
                    If _sName = "@BWCountFormeln" Then Return False
                    If _sName = "@BWCountRegeln" Then Return False
                    If _sName = "@systemmessage" Then Return False
            End Select
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' When showDateTime is set, the current date and time, formatted by the current culture, are
    ''' put in front of the message, separated by a space.
    ''' </summary>
    <Obsolete("This method is deprecated")>
    Public Sub AddMessageToCollection(message As String, System As String, showDateTime As Boolean)
        Try
            If showDateTime Then message = Date.Now.ToString & " " & message
            Select Case System

                Case "UDPSend"

                Case Else

            End Select
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
End Class
