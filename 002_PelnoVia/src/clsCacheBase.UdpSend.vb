' Keeps the cached configuration collections sorted, sends pipe-delimited, encrypted UDP packets
' from every local IPv4 address, maintains XNSystem entries and a lock-guarded key/value store,
' and runs a configuration import in a fixed order. Each UDP sender builds the text as
' "sender|type[|field…]", encrypts the whole string, turns it into ASCII bytes and sends it from a
' client bound to one local address. AddOrChangeXNSystem uses TrySync so that a new entry is added
' to the observable cache on the caller's synchronization context before the database write starts
' on a background task. Every access to xNetValueStorage goes through xNetValueStorageLock.
Imports System.Collections.ObjectModel
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Security
Imports System.Threading
Imports CryptLib
Imports Newtonsoft.Json
Imports SiMon_Logging.Log_Modul
Imports OneOf
Imports System.ComponentModel
Imports PelnoVia.Cache.DBCache

Partial Public MustInherit Class clsCacheBase
    Implements INotifyPropertyChanged

#Region "Class members"

#End Region


#Region "Cached config data"

#End Region


#Region "Sort Collections"
    ''' <summary>
    ''' Sort all collections that will be shown in DataGrids
    ''' </summary>
    Public Sub OrderCache()

        ' The outer Try only catches what escapes the inner blocks. Each collection has its own
        ' Try, so a failure while sorting one collection is logged and leaves that collection
        ' unsorted, while the rest are still sorted.
        Try
            Try
                ' Sorting assigns a new ObservableCollection instead of reordering in place, so
                ' anything still holding the old instance keeps the unsorted list. ToLower makes
                ' the order case-insensitive: "beta", "Alpha" becomes "Alpha", "beta". OrderBy is
                ' stable, so equal names keep their previous relative order. An item whose sName
                ' is Nothing throws here and the collection stays as it was.
                If Not IsNothing(CachedMeldungen) Then CachedMeldungen = New ObservableCollection(Of clsMeldung)(CachedMeldungen.OrderBy(Function(x) x.sName.ToLower.ToString))
            Catch ex As Exception
                ' Logs the collection name first so the following exception entry can be tied to
                ' the collection that failed.
                LogInfo("CachedMeldungen", True)
                LogError(ex, True)
            End Try

            Try
                If Not IsNothing(CachedRegeln) Then CachedRegeln = New ObservableCollection(Of clsRegel)(CachedRegeln.OrderBy(Function(x) x.sName.ToLower.ToString))
            Catch ex As Exception
                LogInfo("CachedRegeln", True)
                LogError(ex, True)
            End Try

            Try
                If Not IsNothing(CachedFormeln) Then CachedFormeln = New ObservableCollection(Of clsFormel)(CachedFormeln.OrderBy(Function(x) x.sName.ToLower.ToString))
            Catch ex As Exception
                LogInfo("CachedFormeln", True)
                LogError(ex, True)
            End Try

            Try
                If Not IsNothing(CachedMailClients) Then CachedMailClients = New ObservableCollection(Of clsMail)(CachedMailClients.OrderBy(Function(x) x.sName.ToLower.ToString))
            Catch ex As Exception
                LogInfo("CachedMailClients", True)
                LogError(ex, True)
            End Try

            Try
                If Not IsNothing(CachedMacros) Then CachedMacros = New ObservableCollection(Of clsMacro)(CachedMacros.OrderBy(Function(x) x.sName.ToLower.ToString))
            Catch ex As Exception
                LogInfo("CachedMacros", True)
                LogError(ex, True)
            End Try

            Try
                If Not IsNothing(CachedMacroVorlagen) Then CachedMacroVorlagen = New ObservableCollection(Of clsMacroVorlage)(CachedMacroVorlagen.OrderBy(Function(x) x.sName.ToLower.ToString))
            Catch ex As Exception
                LogInfo("CachedMacroVorlagen", True)
                LogError(ex, True)
            End Try

            Try
                ' Filter entries are ordered by sourceSimon rather than sName, so a Nothing
                ' sourceSimon is what makes this sort fail.
                If Not IsNothing(CachedFilterIN) Then CachedFilterIN = New ObservableCollection(Of clsFilterIN)(CachedFilterIN.OrderBy(Function(x) x.sourceSimon.ToLower.ToString))
            Catch ex As Exception
                LogInfo("CachedFilterIN", True)
                LogError(ex, True)
            End Try

            Try
                ' Missing schema names are filled in before sorting; only Nothing is replaced, not
                ' an empty string.
                If Not IsNothing(CachedSchemaXAML) Then
                    For Each schema As clsSchemaXAML In CachedSchemaXAML
                        If IsNothing(schema.bez) Then
                            schema.bez = "Neues Schema"
                        End If
                    Next
                    ' The sort key is sName, not bez, so the default name set above does not by
                    ' itself decide the position.
                    CachedSchemaXAML = New ObservableCollection(Of clsSchemaXAML)(CachedSchemaXAML.OrderBy(Function(x) x.sName.ToLower.ToString))
                End If
            Catch ex As Exception
                LogInfo("CachedSchemaXAML", True)
                LogError(ex, True)
            End Try

            Try
                ' Users are ordered by Benutzername, case-insensitively.
                If Not IsNothing(CachedUser) Then CachedUser = New ObservableCollection(Of clsUser)(CachedUser.OrderBy(Function(x) x.Benutzername.ToLower.ToString))
            Catch ex As Exception
                LogInfo("CachedUser", True)
                LogError(ex, True)
            End Try

            Try
                If Not IsNothing(CachedExports) Then CachedExports = New ObservableCollection(Of clsExport)(CachedExports.OrderBy(Function(x) x.sName.ToLower.ToString))
            Catch ex As Exception
                LogInfo("CachedExports", True)
                LogError(ex, True)
            End Try
        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub
#End Region


#Region "Send SiMon|Viewer UDP"
    ''' <summary>
    ''' send a SiMon UDP data (Viewer)
    ''' </summary>
    Public Sub SendUDP(
                       ByVal _feld1 As String,
                       ByVal _feld2 As String,
                       ByVal _feld3 As String,
                       ByVal _feld4 As String,
                       ByVal _feld5 As String,
                       ByVal _feld6 As String,
                       Optional OnlyIP As String = "",
                       Optional OptionalIName As String = "",
                       Optional OptionalITyp As clsSiMonInstanz.InstanzTyp = clsSiMonInstanz.InstanzTyp._Unknown)

        ' Sends one packet from each local IPv4 address to each address listed in OnlyIP. When
        ' OnlyIP is empty, the split yields nothing, so the clients are created and closed without
        ' sending.
        Try

            Dim _sndUDPClient As UdpClient = Nothing
            Dim uniLocalIPs As List(Of IPAddress) = Nothing

            ' BindingIPs limits which local addresses are used as senders.
            uniLocalIPs = GetLocalIPv4Addresses(BindingIPs)
            For Each loc As IPAddress In uniLocalIPs
                ' Port 0 lets the OS pick a free ephemeral port, and binding to loc makes the
                ' packet leave through that address.
                _sndUDPClient = New UdpClient(New Net.IPEndPoint(loc, 0))
                _sndUDPClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                _sndUDPClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, 1)
                Dim _UDPEncoding As New System.Text.ASCIIEncoding
                Dim _UDPPacket As String
                Try
                    'create packed to send
                    _UDPPacket = _MyInstName & "|" & clsSiMonInstanz.InstanzTyp._Viewer.ToString
                    ' "@hello" ignores the other fields, giving e.g. "Inst1|_Viewer|@hello|SiMon".
                    If _feld1 = "@hello" Then
                        _UDPPacket &= "|@hello|SiMon"
                    ElseIf Not String.IsNullOrEmpty(_feld1) Then
                        _UDPPacket &= "|" & _feld1
                        If Not String.IsNullOrEmpty(_feld2) Then
                            _UDPPacket &= "|" & _feld2
                            If Not String.IsNullOrEmpty(_feld3) Then
                                _UDPPacket &= "|" & _feld3
                                If Not String.IsNullOrEmpty(_feld4) Then
                                    _UDPPacket &= "|" & _feld4
                                    If Not String.IsNullOrEmpty(_feld5) Then
                                        _UDPPacket &= "|" & _feld5
                                        If Not String.IsNullOrEmpty(_feld6) Then
                                            _UDPPacket &= "|" & _feld6
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The encrypted text replaces the plain packet. It is then sent as ASCII
                    ' bytes, one byte per character, which is why the string length is used as the
                    ' byte count.
                    _UDPPacket = xNetAES.Encrypt(_UDPPacket)
                    _sndUDPClient.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.IpTimeToLive, True)
                    _sndUDPClient.EnableBroadcast = True
                    For Each IP In OnlyIP.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                        Try
                            _sndUDPClient.Send(_UDPEncoding.GetBytes(_UDPPacket), _UDPPacket.Length, New System.Net.IPEndPoint(IPAddress.Parse(IP), CInt(SiMon_UDP_Sender_Port)))
                        Catch ex As Exception
                            LogError(ex, True)
                        End Try
                    Next
                Catch ex As Exception
                    LogError(ex, True)
                End Try
                ' Dispose of the UDP client
                _UDPEncoding = Nothing
                ' Each client is closed inside the loop after its sends, so only one socket per
                ' local address is open at a time.
                If Not IsNothing(_sndUDPClient) Then _sndUDPClient.Close()
                _sndUDPClient = Nothing
            Next
            If Not IsNothing(_sndUDPClient) Then _sndUDPClient.Close()
            _sndUDPClient = Nothing
        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub
#End Region


#Region "Send UDP declaration"
    ''' <summary>
    ''' send a SiMon declaration
    ''' </summary>
    ''' <param name="senderName">sender name that appears in the packets</param>
    ''' <param name="ip">destination IP</param>
    ''' <param name="port">destination port</param>
    ''' <param name="data">data that should be appended to the packets</param>
    ''' <param name="encryption">encryption object that should be used</param>
    Public Shared Sub SendUDP(senderName As String, ip As String, port As Integer, data As List(Of String), encryption As CryptWithSalt)

        ' Shared variant with an explicit target, port, field list and encryption object. It does
        ' not depend on instance state and uses every local IPv4 address.
        Try
            Dim udpEncoding As New System.Text.ASCIIEncoding
            Const PACKAGE_DELIMITER As String = "|"

            For Each loc As IPAddress In GetLocalIPv4Addresses()
                ' A failure for one local address, including an invalid ip or port, is logged, and
                ' the loop continues with the next address.
                Try
                    ' Using disposes the client even when building, encrypting or sending throws.
                    Using udpClient As New UdpClient(New Net.IPEndPoint(loc, 0))
                        udpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                        udpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, 1)

                        Dim udpData As New Text.StringBuilder
                        udpData.Append(senderName).Append(PACKAGE_DELIMITER)
                        udpData.Append(CInt(clsSiMonInstanz.InstanzTyp._Viewer))

                        ' An empty list sends only "sender|type".
                        If data.Count > 0 Then
                            ' As in the instance overload, "@hello" in the first entry replaces
                            ' all other entries with "@hello|SiMon".
                            If String.Equals(data(0), "@hello") Then
                                udpData.Append(PACKAGE_DELIMITER).Append("@hello").Append(PACKAGE_DELIMITER).Append("SiMon")
                            Else
                                For Each entry In data
                                    ' Stops at the first Nothing, empty or whitespace-only entry,
                                    ' so {"A", " ", "C"} sends only "A". The instance overload
                                    ' only checks for empty, so it would send " ".
                                    If String.IsNullOrWhiteSpace(entry) Then Exit For
                                    udpData.Append(PACKAGE_DELIMITER).Append(entry)
                                Next
                            End If
                        End If

                        Dim udpPacket As String = udpData.ToString
                        ' The caller's CryptWithSalt is used, so both ends must share its key and
                        ' salt.
                        udpPacket = encryption.Encrypt(udpPacket)
                        udpClient.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.IpTimeToLive, True)
                        udpClient.EnableBroadcast = True
                        udpClient.Send(udpEncoding.GetBytes(udpPacket), udpPacket.Length, New System.Net.IPEndPoint(IPAddress.Parse(ip), port))
                    End Using
                Catch ex As Exception
                    LogError(ex, True)
                End Try
            Next
        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub
#End Region


#Region "Add new or change XNSystem"
    ''' <summary>
    ''' An existing BEZ is updated only in the cached object. A new BEZ gets a new ID and is added
    ''' to the cache and written to the database.
    ''' </summary>
    Public Sub AddOrChangeXNSystem(_bez As String, Optional _wert As String = "", Optional _nr As Long = 0, Optional threadContext As System.Threading.SynchronizationContext = Nothing)
        Try
            ' Throws, and is logged, when CachedXNSystem is Nothing.
            If CachedXNSystem.Select(Function(x) x.BEZ).Contains(_bez) Then
                Dim _XNSystem As clsXNSystem = CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = _bez)
                If Not IsNothing(_XNSystem) Then
                    _XNSystem.WERTNR = _nr
                    _XNSystem.WERTTEXT = _wert
                End If
            Else
                Dim _newID As Integer = 1
                If Not IsNothing(CachedXNSystem) AndAlso CachedXNSystem.Count > 0 Then
                    ' New IDs continue after the highest cached ID: IDs 3 and 7 give 8, and an
                    ' empty cache starts at 1.
                    _newID = CInt((CachedXNSystem.Max(Function(x) x.ID)) + 1)
                End If
                ' The database write is only captured here; it starts inside the TrySync action
                ' after the cache entry exists.
                Dim _task = Sub() DBXNSystem.AddOrChangeXNSystem(_newID, _bez, _wert, _nr)
                ' Running through the context lets the ObservableCollection be changed on the
                ' thread that owns it.
                TrySync(
                    Sub()
                        Dim _XNSystemNEW As New clsXNSystem With {.ID = _newID, .BEZ = _bez, .WERTNR = _nr, .WERTTEXT = _wert, .IsCrypted = False}
                        CachedXNSystem.Add(_XNSystemNEW)
                        ' The write runs as a long-running task that is not awaited, so this
                        ' method returns before the database is updated.
                        Dim x = Task.Factory.StartNew(Sub() _task(), TaskCreationOptions.LongRunning)
                        x = Nothing
                    End Sub, threadContext)
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing or empty cache and for an unknown name. Matching is exact and
    ''' case-sensitive, and the first match wins.
    ''' </summary>
    Public Function GetXNSystemEntry(_bez As String) As clsXNSystem
        If CachedXNSystem Is Nothing OrElse CachedXNSystem.Count = 0 Then
            Return Nothing
        End If

        Return CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = _bez)
    End Function

    ''' <summary>
    ''' Change the IsCrypted property of a existing XNSystem entry
    ''' </summary>
    ''' <param name="_bez">XNSystem entry name</param>
    ''' <param name="isEncrypted">new value for the IsCryped property</param>
    Public Sub XNSystemSwitchSetEncryptedFlag(_bez As String, isEncrypted As Boolean)
        Try
            ' Changes only the cached flag; an unknown name is ignored.
            Dim _XNSystem As clsXNSystem = CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = _bez)
            If Not IsNothing(_XNSystem) Then
                _XNSystem.IsCrypted = isEncrypted
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub
#End Region


#Region "reload config"
    ''' <summary>
    ''' Does nothing here; derived classes override it. The default "*" is passed when no IO name is
    ''' given.
    ''' </summary>
    Public Overridable Sub ReloadIO(Optional IO As String = "*")

    End Sub
#End Region


#Region "xNetValueStorage functions to change the values"
    Public Sub AddValueOrChangeToXNetValueStorage(key As String, value As Object)
        Try
            SyncLock xNetValueStorageLock
                ' Upsert: adds a new key, or overwrites the value of an existing one.
                If Not xNetValueStorage.ContainsKey(key) Then
                    xNetValueStorage.Add(key, value)
                Else
                    xNetValueStorage(key) = value
                End If
            End SyncLock
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    Public Sub RemoveValueFromXNetValueStorage(key As String)
        Try
            SyncLock xNetValueStorageLock
                ' Removing a key that does not exist is a no-op.
                If xNetValueStorage.ContainsKey(key) Then
                    xNetValueStorage.Remove(key)
                End If
            End SyncLock
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    Public Sub AddValueToXNetValueStorage(key As String, value As Object)
        Try
            SyncLock xNetValueStorageLock
                ' First value wins: an existing key keeps its current value.
                If Not xNetValueStorage.ContainsKey(key) Then
                    xNetValueStorage.Add(key, value)
                End If
            End SyncLock
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Get a copy of the xNetValueStorage.
    ''' </summary>
    ''' <returns>The copy.</returns>
    Public Function GetCopyOfXNetValueStorage() As Dictionary(Of String, Object)
        ' The dictionary is filled under the lock so callers can iterate the copy without holding
        ' it. Reference-type values are the same objects as in the storage. If copying fails, the
        ' entries copied so far are returned.
        Dim result As New Dictionary(Of String, Object)
        Try
            SyncLock xNetValueStorageLock
                For Each keyValue In xNetValueStorage
                    result.Add(keyValue.Key, keyValue.Value)
                Next
            End SyncLock
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return result
    End Function
#End Region


    ''' <summary>
    ''' executes the given action on the specified thread if the context is not nothing, else call it
    ''' </summary>
    ''' <param name="callAction">the action to call on the new thread</param>
    ''' <param name="context">the synchronization context to push the action to</param>
    Protected Sub TrySync(callAction As Action, Optional context As SynchronizationContext = Nothing)
        ' Without a context, the action runs on the calling thread.
        If context Is Nothing Then
            callAction.Invoke()
        Else
            ' Send is synchronous, so the caller blocks until the action has finished on the
            ' context's thread.
            context.Send(Sub() callAction.Invoke(), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Start an import
    ''' </summary>
    ''' <returns>true, if successful</returns>
    Public Function StartImport(DirPath As String, Optional DontEncrypt As Boolean = False, Optional CryptPass As String = "", Optional threadContext As System.Threading.SynchronizationContext = Nothing) As Boolean
        Try
            Dim xNetAES As CryptWithSalt = Nothing
            ' Key choice: DontEncrypt passes Nothing to every importer, a blank CryptPass reuses
            ' the instance xNetAES, and any other password builds a new CryptWithSalt with
            ' AES_Salt.
            If DontEncrypt = False Then
                Dim P1 As String
                P1 = CryptPass
                If String.IsNullOrWhiteSpace(P1) Then
                    xNetAES = Me.xNetAES
                Else
                    xNetAES = New CryptWithSalt(CryptWithSalt.ConvertToSecureString(P1), AES_Salt)
                End If
            End If


            'Schemas zuerst
            ImportSchemas(DirPath, xNetAES, threadContext)

            ' Imports run strictly in this order. An exception thrown out of any step skips all
            ' later steps and makes the method return False.
            ImportXNSystem(DirPath, xNetAES, threadContext)
            ImportUsers(DirPath, xNetAES, threadContext)

            ImportDataKonfigs(DirPath, xNetAES, threadContext)
            ImportMailClients(DirPath, xNetAES, threadContext)
            ImportConfigCMICGINET(DirPath, xNetAES, threadContext)

            ImportRegeln(DirPath, xNetAES, threadContext)
            ImportFormeln(DirPath, xNetAES, threadContext)
            ImportMeldungen(DirPath, xNetAES, threadContext)
            ImportFilterIN(DirPath, xNetAES, threadContext)

            ImportBilder(DirPath, xNetAES, threadContext)

            ImportConfigUDPCMIWrite(DirPath, xNetAES, threadContext)
            ImportConfigUDPCMIRead(DirPath, xNetAES, threadContext)
            ImportConfigCMICGIDATA(DirPath, xNetAES, threadContext)

            ImportMacros(DirPath, xNetAES, threadContext)
            ImportMacrovorlagen(DirPath, xNetAES, threadContext)

            ImportBasicUDP(DirPath, xNetAES, threadContext)

            ImportConfigKNXNet(DirPath, xNetAES, threadContext)
            ImportConfigKNXr(DirPath, xNetAES, threadContext)
            ImportConfigKNXw(DirPath, xNetAES, threadContext)

            ImportConfigAPIClasses(DirPath, xNetAES, threadContext)
            ImportConfigAPIMethods(DirPath, xNetAES, threadContext)

            ImportExport(DirPath, xNetAES, threadContext)

            ' True only means that every import call returned without throwing.
            Return True
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return False
    End Function

End Class
