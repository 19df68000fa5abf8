Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Data.SqlClient
Imports FirebirdSql.Data.FirebirdClient
Imports PelnoVia
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq
Imports System.Globalization.CultureInfo
Imports SIMON.PelnoVia.ConfigClasses
Imports System.Collections.ObjectModel
Imports System.Security.Cryptography
Imports WebSockets
Imports WebSockets.Common
Imports WebSockets.Client
Imports WebSockets.Server
Imports WebSockets.Events
Imports System.Net.Sockets
Imports WebSockets.Encoders
Imports SIMON.SiMon_Logging.modLogWrapperDLL
Imports Simon_MobileAppWebsocketVBHandler
Imports System.Collections.Specialized.BitVector32

Partial Public MustInherit Class SQLDBHandlingBase


    ''' <summary>
    ''' Builds two JSON messages for one config value and fans them out. The local form has "d" =
    ''' name|value. The other-network form adds the timestamp: "Temp1", "21.5", t gives
    ''' "Temp1|21.5|t". Each open server connection and each usable punch-through client that has
    ''' ReceiveDKs set gets both forms through WebsocketSendFunction, along with wasReceived and the
    ''' name. A value that was not received from elsewhere also goes to the router. It then goes to
    ''' each target network listed on _refDK.
    ''' </summary>
    Public Sub SendDK2Websocket(_feld1 As String, _feld2 As String, _feld3 As String, Optional ByRef _refDK As clsDataKonfig = Nothing, Optional wasReceived As Boolean = False)

        Try
            Try
                ' When DebugLevelVerify rejects the config name, nothing is sent to any
                ' connection, punch-through client or router.
                If Not DebugLevelVerify(_feld1) Then
                    Exit Sub
                End If

                Dim _jsonstring As String = "{""m"": ""RealTimeDK"", ""d"": "
                Dim DK_Name As String = _feld1
                Dim _DK_Wert As String = _feld2
                Dim _DK_DateTime As String = _feld3
                Dim jsonToSendByWebsocket As New JObject
                jsonToSendByWebsocket.Add("m", "RealTimeDK")
                jsonToSendByWebsocket.Add("d", DK_Name & "|" & _DK_Wert)

                Dim jsonToSendToOtherNetworkByWebsocket As New JObject
                jsonToSendToOtherNetworkByWebsocket.Add("m", "RealTimeDK")
                jsonToSendToOtherNetworkByWebsocket.Add("d", DK_Name & "|" & _DK_Wert & "|" & _DK_DateTime)

                ' With no web server, only punch-through clients and the router can receive the
                ' value.
                If Not IsNothing(_MyWebServer) Then
                    For Each conn As SimonWebSocketService In _MyWebServer._openConnections
                        If conn.ReceiveDKs Then
                            WebsocketSendFunction(conn, wasReceived, _feld1, jsonToSendToOtherNetworkByWebsocket, jsonToSendByWebsocket)
                        End If
                    Next
                End If

                For Each pTh As clsActivePunchThrough In ActivePunchThroughs
                    ' AndAlso checks ConnectionUsable first, so activeClient.ReceiveDKs is read
                    ' only on a usable connection.
                    If pTh.PunchClient.ConnectionUsable AndAlso pTh.PunchClient.activeClient.ReceiveDKs Then
                        WebsocketSendFunction(pTh.PunchClient.activeClient, wasReceived, _feld1, jsonToSendToOtherNetworkByWebsocket, jsonToSendByWebsocket)
                    End If
                Next

                ' The router gets the local form, without the timestamp.
                _jsonstring = jsonToSendByWebsocket.ToString

                ' A value flagged as received is never passed back to the router, which stops it
                ' from going round again. Because isCrossNetworkMessage is False,
                ' SendMessageToRouter sends it only if a viewer pinged in the last five minutes.
                If wasReceived = False Then
                    SendMessageToRouter(_jsonstring, False, False)
                End If

                ' Cross-network forwarding needs a router client, a value that was not received,
                ' and a _refDK whose ListOfTargetNetworks is non-empty. Empty or null network
                ' names are skipped.
                If Not IsNothing(routerClient) AndAlso wasReceived = False Then
                    If Not IsNothing(_refDK) Then
                        If Not IsNothing(_refDK.ListOfTargetNetworks) Then
                            If _refDK.ListOfTargetNetworks.Count > 0 Then
                                For Each network As String In _refDK.ListOfTargetNetworks
                                    If String.IsNullOrEmpty(network) = False Then
                                        Try
                                            ' Each network gets a freshly parsed copy. Calling
                                            ' JObject.Add("tn") twice on the same object would
                                            ' throw for the duplicate key.
                                            Dim alteredjObject As JObject = JObject.Parse(_jsonstring)
                                            alteredjObject.Add("tn", network)
                                            ' The name is prefixed with this network's TNetwork
                                            ' and a dot, and the timestamp is left out. With
                                            ' TNetwork "N1", the value becomes "N1.Temp1|21.5".
                                            alteredjObject.Item("d") = TNetwork & "." & DK_Name & "|" & _DK_Wert
                                            ' Passing isCrossNetworkMessage = True skips the
                                            ' viewer-ping time check, so these are sent whenever a
                                            ' router client exists.
                                            SendMessageToRouter(alteredjObject.ToString, False, True)
                                        Catch ex As Exception
                                            ' The try is per network, so a failure is logged and
                                            ' the remaining networks are still served.
                                            LogError(ex, True, False)
                                        End Try

                                    End If
                                Next
                            End If
                        End If
                    End If

                End If

            Catch ex As Exception
                LogError(ex, True, False)

            End Try
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Forwards text to the router client, if there is one. The text is forwarded when it is
    ''' cross-network, or when the last viewer ping lies under five minutes back. Both times are in
    ''' minutes counted from DateTime ticks, so lastReceivedViewerPing has to be stored in that
    ''' unit. A ping at 1,000,000.0 and a current time of 1,000,004.5 gives 4.5, so the text is
    ''' sent. At 1,000,005.0 it is not.
    ''' </summary>
    Public Sub SendMessageToRouter(input As String, Optional alreadyEncrypted As Boolean = False, Optional isCrossNetworkMessage As Boolean = False)

        Try
            If (isCrossNetworkMessage Or TimeSpan.FromTicks(Date.Now.Ticks).TotalMinutes - lastReceivedViewerPing < 5) AndAlso Not IsNothing(routerClient) Then
                Try
                    routerClient.Send(input, False)
                Catch ex As Exception
                    LogError(ex, True, False)
                End Try

            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the single config in a collection so that clients get the same serialized, compressed
    ''' "requestdkscomp" payload under "datenpunkte" as in a bulk push. The payload is broadcast to
    ''' all clients.
    ''' </summary>
    Public Sub PushSingleDKToClients(input As clsDataKonfig)
        Try
            Dim dkCollection As New ObservableCollection(Of clsDataKonfig) From {input}
            Dim serialized As String = Me.Serialize(Of ObservableCollection(Of clsDataKonfig))(dkCollection)
            Dim compressed As String = CompressString(serialized)
            SendWebsocketToAll("requestdkscomp", compressed, "datenpunkte", "")
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same payload as the single push, built from the given list. The collection is filled from
    ''' the list's items at call time.
    ''' </summary>
    Public Sub PushSomeDKToClients(input As List(Of clsDataKonfig))
        Try
            Dim dkCollection As New ObservableCollection(Of clsDataKonfig)(input)
            Dim serialized As String = Me.Serialize(Of ObservableCollection(Of clsDataKonfig))(dkCollection)
            Dim compressed As String = CompressString(serialized)
            SendWebsocketToAll("requestdkscomp", compressed, "datenpunkte", "")
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes every config currently in _newDataConfigCache. The collection is filled from the
    ''' cache values at the moment of the call.
    ''' </summary>
    Public Sub PushAllDKToClients()
        Try
            Dim dkCollection As New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values)
            Dim serialized As String = Me.Serialize(Of ObservableCollection(Of clsDataKonfig))(dkCollection)
            Dim compressed As String = CompressString(serialized)
            SendWebsocketToAll("requestdkscomp", compressed, "datenpunkte", "")
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only a disconnect triggers removal. A reconnect notification is ignored here.
    ''' </summary>
    Private Sub PunchClient_ConnectionStateChanged(sender As Object, isConnected As Boolean)
        If Not isConnected Then
            RemovePunchClientFromCollection(sender)
        End If
    End Sub

    ''' <summary>
    ''' Parses an incoming text frame as JSON and lets CalcWebsocketMessage produce the reply. The
    ''' reply is sent back on the same socket only when it is non-null and has at least one
    ''' property. Invalid JSON or a handler error is logged, and nothing is sent.
    ''' </summary>
    Private Sub PunchClient_TextReceived(sender As Object, e As TextFrameEventArgs)
        Try


            Dim _object As JObject = CalcWebsocketMessage(JObject.Parse(e.Text), CType(sender, WebSocketBase), False)

            If IsNothing(_object) = False AndAlso _object.Count > 0 Then
                CType(sender, WebSocketBase).Send(_object.ToString, False)
            End If


        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' A connect timeout is handled the same way as a disconnect: the client is closed and removed.
    ''' </summary>
    Private Sub PunchClient_ConnectTimeoutReached(sender As Object)
        Try
            LogInfo("ConnectTimeoutReached removing Connection", True, False)
            RemovePunchClientFromCollection(sender)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Under ActivePunchThroughLock, finds the entry whose PunchClient is this exact instance,
    ''' compared by reference. It closes that client and drops the entry. The lock keeps concurrent
    ''' disconnect and timeout events from changing the collection at the same moment. Any
    ''' exception, including a sender that is not a clsWSBase, is logged.
    ''' </summary>
    Private Sub RemovePunchClientFromCollection(client As Object)
        Try

            SyncLock ActivePunchThroughLock
                Dim wsClient As clsWSBase = CType(client, clsWSBase)
                Dim existingThroughInCollection As clsActivePunchThrough = ActivePunchThroughs.FirstOrDefault(Function(x) x.PunchClient Is wsClient)
                existingThroughInCollection.PunchClient.ManuallyClose()
                ActivePunchThroughs.Remove(existingThroughInCollection)
            End SyncLock
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the TBILDER rows whose orgname equals "value". Single quotes are doubled so the SQL
    ''' literal stays intact: a'b.png becomes 'a''b.png'. The answer is set to Nothing instead of
    ''' getting "value" and "m" like the request handlers.
    ''' </summary>
    Private Sub DeleteImage(messageArgs As WebsocketMessageArgs)
        Dim imageName As String = messageArgs.MyData.GetValue("value").ToString()
        DoExecuteNonQuery("DELETE FROM TBILDER Where orgname='" & imageName.Replace("'", "''") & "'", Nothing, Nothing)
        messageArgs.MyAnswer = Nothing
    End Sub

    Private Sub RedundanzRequest(messageArgs As WebsocketMessageArgs)
        ' Convert.ToInt32 turns the Boolean into 1 or 0, so the reply looks like "1|" followed by
        ' the startup time. "m" echoes the request's method name.
        messageArgs.MyAnswer.Add("value", CStr(Convert.ToInt32(xNetDKRedundanzIsMaster.lastvaluebool(True, 1))) & "|" & StartUpTime.ToString())
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    Private Sub DoRestart(messageArgs As WebsocketMessageArgs)
        ' The message content is not read. Any message routed here requests a restart.
        RequestRestartHost(Nothing)
    End Sub

    Private Sub ChangeDKName(messageArgs As WebsocketMessageArgs)
        ' "value" is "old|new", for example "Temp1|Temp2". This renames matching TDATAKONFIG rows,
        ' with quotes doubled as in DeleteImage.
        Dim parts As String() = messageArgs.MyData.GetValue("value").ToString().Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim oldName As String = parts(0)
        Dim newName As String = parts(1)
        DoExecuteNonQuery("UPDATE TDATAKONFIG SET SNAME='" & newName.Replace("'", "''") & "' where SNAME='" & oldName.Replace("'", "''") & "'", Nothing, Nothing)
    End Sub

    Private Sub RequestXAMLsComp(messageArgs As WebsocketMessageArgs)
        ' Loads all XAML schemata, serializes and compresses them. The result is broadcast to
        ' every client as "pushxamlscomp" under "value", not returned as an answer to the
        ' requester.
        Dim compressed As String = CompressString(Me.Serialize(Of ObservableCollection(Of clsSchemaXAML))(LoadSchemataXAML(False, False)))
        SendWebsocketToAll("pushxamlscomp", compressed, "value", "")
    End Sub

    Private Sub RequestExportByName(messageArgs As WebsocketMessageArgs)
        Dim exportName As String = messageArgs.MyData.GetValue("value").ToString()
        ' The overload that does the work also gets the requesting socket as SimonWebSocketService
        ' and the callback ID, so that it can answer that caller.
        RequestExportByName(exportName, CType(messageArgs.MySocket, SimonWebSocketService), messageArgs.CallBackID.ToString())
    End Sub

    Private Sub RequestExportComp(messageArgs As WebsocketMessageArgs)
        ' The Comp variant expects "value" to be compressed JSON and decompresses it first.
        ' RequestExport below reads plain JSON. Both then call the same overload.
        Dim json As String = DecompressString(messageArgs.MyData.GetValue("value").ToString())
        Dim export As clsExport = Me.Deserialize(Of clsExport)(json)
        RequestExport(export, CType(messageArgs.MySocket, SimonWebSocketService), messageArgs.CallBackID.ToString())
    End Sub

    Private Sub RequestExport(messageArgs As WebsocketMessageArgs)
        Dim json As String = messageArgs.MyData.GetValue("value").ToString()
        Dim export As clsExport = Me.Deserialize(Of clsExport)(json)
        RequestExport(export, CType(messageArgs.MySocket, SimonWebSocketService), messageArgs.CallBackID.ToString())
    End Sub

    Private Sub RequestLastgangDiagramm(messageArgs As WebsocketMessageArgs)
        ' "value" is "name|count". Fewer than two parts, or an unknown Lastgang name, yields an
        ' empty-string "value". CInt throws on a non-numeric count.
        Dim value As String = messageArgs.MyData.GetValue("value").ToString()
        Dim parts As String() = value.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim result As String = ""
        If parts.Count > 1 Then
            Dim lastgang As clsLastgang = LastgangCollection.FirstOrDefault(Function(x) x.SName = parts(0))
            Dim count As Integer = CInt(parts(1))
            If Not IsNothing(lastgang) Then
                Dim values As ObservableCollection(Of clsValueDate) = lastgang.LastgangToValueTimeCollection(count)
                result = Me.Serialize(Of ObservableCollection(Of clsValueDate))(values)
            End If
        End If
        messageArgs.MyAnswer.Add("value", result)
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    Private Sub RequestValueListComp(messageArgs As WebsocketMessageArgs)
        ' "value" is "name|top": "Temp1|100" loads values of Temp1's config ID with top 100. An
        ' unknown name still answers, with a compressed empty string.
        Dim parts As String() = messageArgs.MyData.GetValue("value").ToString().Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim dk As clsDataKonfig = Nothing
        Dim result As String = ""
        If _newDataConfigCache.TryGetValue(parts(0), dk) Then
            result = Me.Serialize(Of ObservableCollection(Of clsWertMig))(LoadWerteByDataKonfigAndTop(dk.ID, Convert.ToInt64(parts(1))))
        End If
        messageArgs.MyAnswer.Add("value", CompressString(result))
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    Private Sub RequestValueList(messageArgs As WebsocketMessageArgs)
        Dim parts As String() = messageArgs.MyData.GetValue("value").ToString().Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim dk As clsDataKonfig = Nothing
        Dim result As String = ""
        If _newDataConfigCache.TryGetValue(parts(0), dk) Then
            ' Same lookup as the Comp variant, but the serialized list is sent uncompressed. An
            ' unknown name gives "".
            result = Me.Serialize(Of ObservableCollection(Of clsWertMig))(LoadWerteByDataKonfigAndTop(dk.ID, Convert.ToInt64(parts(1))))
        End If
        messageArgs.MyAnswer.Add("value", result)
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    Private Sub RequestDiagrammComp(messageArgs As WebsocketMessageArgs)
        ' "value" is "name|from|to", parsed with DateTime.Parse under the current culture. Unlike
        ' RequestDiagramm, an unknown name still serializes an empty collection instead of
        ' returning "".
        Dim parts As String() = messageArgs.MyData.GetValue("value").ToString().Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim values As ObservableCollection(Of clsValueDate)
        Dim dk As clsDataKonfig = Nothing
        If Not _newDataConfigCache.TryGetValue(parts(0), dk) Then
            values = New ObservableCollection(Of clsValueDate)()
        Else
            values = New ObservableCollection(Of clsValueDate)(LoadAllWerteByDataKonfigAndREALTime(dk.ID, DateTime.Parse(parts(1)), DateTime.Parse(parts(2))))
        End If
        Dim result As String = Me.Serialize(Of ObservableCollection(Of clsValueDate))(values)
        messageArgs.MyAnswer.Add("value", CompressString(result))
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    Private Sub RequestDiagramm(messageArgs As WebsocketMessageArgs)
        Dim parts As String() = messageArgs.MyData.GetValue("value").ToString().Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim dk As clsDataKonfig = Nothing
        Dim result As String = ""
        If _newDataConfigCache.TryGetValue(parts(0), dk) Then
            result = Me.Serialize(Of ObservableCollection(Of clsValueDate))(New ObservableCollection(Of clsValueDate)(LoadAllWerteByDataKonfigAndREALTime(dk.ID, DateTime.Parse(parts(1)), DateTime.Parse(parts(2)))))
        End If
        messageArgs.MyAnswer.Add("value", result)
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    Private Sub SchreibeMacroComp(messageArgs As WebsocketMessageArgs)
        ' Decompresses "value" before deserializing the macro. SchreibeMacro below takes plain
        ' JSON, and both end in the clsMacro overload.
        Dim json As String = DecompressString(messageArgs.MyData.GetValue("value").ToString())
        Dim macro As clsMacro = Me.Deserialize(Of clsMacro)(json)
        SchreibeMacro(macro)
    End Sub

    Private Sub SchreibeMacro(messageArgs As WebsocketMessageArgs)
        Dim json As String = messageArgs.MyData.GetValue("value").ToString()
        Dim macro As clsMacro = Me.Deserialize(Of clsMacro)(json)
        SchreibeMacro(macro)
    End Sub

    Private Sub ExportRequestComp(messageArgs As WebsocketMessageArgs)
        ' "value" is "names|from|to", with names separated by "%", as in "A%B|from|to". One name
        ' uses the single-ID overload and keeps "-" if that name is unknown. Several names skip
        ' unknown ones and pass the remaining IDs as an array, even when none are left. The result
        ' is compressed.
        Dim parts As String() = messageArgs.MyData.GetValue("value").ToString().Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim dkNames As String() = parts(0).Split(New String() {"%"}, StringSplitOptions.RemoveEmptyEntries)
        Dim result As String = "-"
        If dkNames.Count = 1 Then
            Dim dk As clsDataKonfig = Nothing
            If _newDataConfigCache.TryGetValue(dkNames(0), dk) Then
                result = LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(dk.ID, DateTime.Parse(parts(1)), DateTime.Parse(parts(2)))
            End If
        Else
            Dim idList As New List(Of Long)
            For Each dkName As String In dkNames
                Dim dk As clsDataKonfig = Nothing
                If _newDataConfigCache.TryGetValue(dkName, dk) Then
                    idList.Add(dk.ID)
                End If
            Next
            result = LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(idList.ToArray(), DateTime.Parse(parts(1)), DateTime.Parse(parts(2)))
        End If
        messageArgs.MyAnswer.Add("value", CompressString(result))
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    Private Sub ExportRequest(messageArgs As WebsocketMessageArgs)
        ' Same parsing and lookup as ExportRequestComp, but the table text is returned
        ' uncompressed.
        Dim parts As String() = messageArgs.MyData.GetValue("value").ToString().Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim dkNames As String() = parts(0).Split(New String() {"%"}, StringSplitOptions.RemoveEmptyEntries)
        Dim result As String = "-"
        If dkNames.Count = 1 Then
            Dim dk As clsDataKonfig = Nothing
            If _newDataConfigCache.TryGetValue(dkNames(0), dk) Then
                result = LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(dk.ID, DateTime.Parse(parts(1)), DateTime.Parse(parts(2)))
            End If
        Else
            Dim idList As New List(Of Long)
            For Each dkName As String In dkNames
                Dim dk As clsDataKonfig = Nothing
                If _newDataConfigCache.TryGetValue(dkName, dk) Then
                    idList.Add(dk.ID)
                End If
            Next
            result = LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(idList.ToArray(), DateTime.Parse(parts(1)), DateTime.Parse(parts(2)))
        End If
        messageArgs.MyAnswer.Add("value", result)
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    ''' <summary>
    ''' Clears each listed configuration table one call after another, with no enclosing transaction
    ''' here. An exception stops the sequence, and later tables keep their rows.
    ''' </summary>
    Private Sub DeleteAllData(messageArgs As WebsocketMessageArgs)
        DeleteAllFromTable("TBILDER", Nothing)
        DeleteAllFromTable("TCONFIGAPICLASS", Nothing)
        DeleteAllFromTable("TCONFIGAPIMETHOD", Nothing)
        DeleteAllFromTable("TCONFIGBACNETPROP", Nothing)
        DeleteAllFromTable("TCONFIGBACNETSERVERPROP", Nothing)
        DeleteAllFromTable("TCONFIGBACNETTRANSPORT", Nothing)
        DeleteAllFromTable("TCONFIGBECKHOFFINSTANCES", Nothing)
        DeleteAllFromTable("TCONFIGBECKHOFFRBLOCKS", Nothing)
        DeleteAllFromTable("TCONFIGBECKHOFFWBLOCKS", Nothing)
        DeleteAllFromTable("TCONFIGCMICGIDATA", Nothing)
        DeleteAllFromTable("TCONFIGCMICGINET", Nothing)
        DeleteAllFromTable("TCONFIGKNXNET", Nothing)
        DeleteAllFromTable("TCONFIGKNXR", Nothing)
        DeleteAllFromTable("TCONFIGKNXW", Nothing)
        DeleteAllFromTable("TCONFIGNMODBUSMASTER", Nothing)
        DeleteAllFromTable("TCONFIGNMODBUSMASTERREADADDR", Nothing)
        DeleteAllFromTable("TCONFIGNMODBUSMASTERWRITEADDR", Nothing)
        DeleteAllFromTable("TCONFIGNMODBUSSLAVE", Nothing)
        DeleteAllFromTable("TCONFIGNMODBUSSLAVEDKADDR", Nothing)
        DeleteAllFromTable("TCONFIGOPCCLIENT", Nothing)
        DeleteAllFromTable("TCONFIGOPCCLIENTREADADD", Nothing)
        DeleteAllFromTable("TCONFIGOPCCLIENTWRITEADD", Nothing)
        DeleteAllFromTable("TCONFIGSNMP", Nothing)
        DeleteAllFromTable("TCONFIGSNMPREADADDR", Nothing)
        DeleteAllFromTable("TCONFIGSNMPWRITEADDR", Nothing)
        DeleteAllFromTable("TCONFIGUDPCMIREAD", Nothing)
        DeleteAllFromTable("TCONFIGUDPCMIWRITE", Nothing)
        DeleteAllFromTable("TDATAKONFIG", Nothing)
        DeleteAllFromTable("TDATAKONFIGBLOB", Nothing)
        DeleteAllFromTable("TEXPORT", Nothing)
        DeleteAllFromTable("TEXPORTDATAKONFIGS", Nothing)
        DeleteAllFromTable("TFILTERIN", Nothing)
        DeleteAllFromTable("TFORMEL", Nothing)
        DeleteAllFromTable("TLASTGANG", Nothing)
        DeleteAllFromTable("TMACROS", Nothing)
        DeleteAllFromTable("TMACROVORLAGEN", Nothing)
        DeleteAllFromTable("TMAILING", Nothing)
        DeleteAllFromTable("TMELDUNG", Nothing)
        DeleteAllFromTable("TNEURALNETWORKBASE", Nothing)
        DeleteAllFromTable("TREGEL", Nothing)
        DeleteAllFromTable("TREGELDETAIL", Nothing)
        DeleteAllFromTable("TREGELERG", Nothing)
        DeleteAllFromTable("TS7BASE", Nothing)
        DeleteAllFromTable("TS7READBASE", Nothing)
        DeleteAllFromTable("TS7READCONFIGS", Nothing)
        DeleteAllFromTable("TS7WRITECONFIGS", Nothing)
        DeleteAllFromTable("TSCHEMA", Nothing)
        DeleteAllFromTable("TUDPRECEIVE", Nothing)
        DeleteAllFromTable("TUSER", Nothing)
        DeleteAllFromTable("TWWWSCHEMA", Nothing)
        ' Resets the "macrocode" system entry to number 0 and empty text alongside the deleted
        ' tables.
        Dim macroCode As New clsXNSystem With {.BEZ = "macrocode", .WERTNR = 0L, .WERTTEXT = ""}
        schreibeXNSystem(macroCode, Nothing)
        ' Only the requesting socket is told, with "increaseimportcount" and value "0".
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

    Private Sub ReloadHost(messageArgs As WebsocketMessageArgs)
        ' As with DoRestart, the message content is ignored and the host reload is always
        ' requested.
        RequestReloadHost(Nothing)
    End Sub
End Class
