' Handles a websocket message carrying new data configurations. The compressed "v" payload is
' unpacked into a list and written to the database on a background task. Each configuration whose
' sName is not yet in _newDataConfigCache is then given its returned ID and cached. The sender
' gets an increaseimportcount message, and only the newly cached entries are pushed to clients.
Imports Newtonsoft.Json.Linq
Imports PelnoVia
Imports PelnoVia.modWebsocket
Imports WebSockets.Common.Punchthrough
Imports WebSockets.Server


Partial Public MustInherit Class SQLDBHandlingBase

    Public Delegate Sub DBUpdateDelegate(ByRef output As Integer)
    Public Delegate Sub ExportRequestedByNameEventHandler(myExport As String, ByRef AnswerSocket As SimonWebSocketService, CallbackID As String)
    Public Delegate Sub ExportRequestedEventHandler(myExport As clsExport, ByRef AnswerSocket As SimonWebSocketService, CallbackID As String)
    Friend Delegate Sub WebsocketMessageHandler(args As WebsocketMessageArgs)

    ''' <summary>
    ''' Creates new Datakonfig from Websocket json
    ''' </summary>
    Private Async Sub CreateDKFromWS(messageArgs As WebsocketMessageArgs)
        Dim jToken As JToken = Nothing

        ' A missing "v" key, or an empty or null list, ends the handler without any reply.
        If messageArgs.MyData.TryGetValue("v", jToken) Then
            Dim dkListe As List(Of clsDataKonfig) = DecompressAndDeserialize(Of List(Of clsDataKonfig))(CStr(jToken))

            If dkListe IsNot Nothing AndAlso dkListe.Count > 0 Then

                Dim addedDK As New List(Of clsDataKonfig)
                Dim dkAlreadyExisting As New List(Of clsDataKonfig)

                LogInfo($"[{ NameOf(CreateDKFromWS)}] Received {dkListe.Count} datakonfigs, started to write them to database", True, False)
                ' The result maps each configuration object to an ID, so the lookup below uses the
                ' same instances as dkListe.
                Dim finishedStuff = Await Task.Run(Function() schreibeDataKonfigsBySNameWithoutReloadWithLastValue(dkListe))

                For Each aDK In dkListe
                    ' Two entries in one batch with the same sName: the first is cached, the
                    ' second goes to dkAlreadyExisting and is not pushed.
                    If Not _newDataConfigCache.ContainsKey(aDK.sName) Then
                        Dim lastValueID As Long = -1

                        ' Without a result entry, the configuration keeps its existing ID.
                        If finishedStuff.TryGetValue(aDK, lastValueID) Then
                            aDK.ID = lastValueID
                        End If

                        _newDataConfigCache.TryAdd(aDK.sName, aDK)
                        addedDK.Add(aDK)
                    Else
                        dkAlreadyExisting.Add(aDK)
                    End If
                Next

                LogInfo($"[{ NameOf(CreateDKFromWS)}] Finished writing datakonfigs to database", True, False)
                ' Sent once per batch, even when every configuration already existed.
                SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

                If addedDK IsNot Nothing AndAlso addedDK.Count > 0 Then
                    PushSomeDKToClients(addedDK)
                End If

                messageArgs.MyAnswer = Nothing

            End If

        End If
    End Sub

End Class

'Namespace SIMON
