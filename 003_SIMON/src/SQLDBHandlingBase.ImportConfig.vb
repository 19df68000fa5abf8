' Handles configuration imports and viewer reconnect requests that arrive over websockets. Each
' Save handler reads the JSON list under "value", decompressing it first in the Comp variants, and
' writes every item through its schreibe method. It then prunes the table so it keeps only the
' imported set, and finally sends "increaseimportcount" back to the sending socket. Pruning builds
' a comma-separated list of quoted names with QuoteSqlLiteral and deletes rows whose name is not
' in it, or clears the whole table when the list was empty. The Request handlers fill MyAnswer
' with the method name plus serialized images and data configs taken from _newDataConfigCache.
Imports FirebirdSql.Data.FirebirdClient
Imports Newtonsoft.Json
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports PelnoVia
Imports WebSockets

Partial Public MustInherit Class SQLDBHandlingBase

    ''' <summary>
    ''' Wraps a value in single quotes and doubles any embedded quote for use in the concatenated
    ''' SQL below, so O'Brien becomes 'O''Brien'. A Nothing value becomes the empty literal ''. The
    ''' result is never an empty string, which the callers rely on when they test their name lists.
    ''' </summary>
    Private Shared Function QuoteSqlLiteral(value As String) As String
        Return "'" & If(value, "").Replace("'", "''") & "'"
    End Function

#Region "Import FilterIN"

    ''' <summary>
    ''' Replaces the whole filter table with the imported list. The table is emptied before any item
    ''' is written, so an empty list leaves the table empty.
    ''' </summary>
    Private Sub SaveFilterIN(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsFilterIN)

        ' Unlike most handlers here, this one has no Comp variant, and the "value" text is parsed
        ' as plain JSON.
        tmpList = Deserialize(Of ObservableCollection(Of clsFilterIN))((messageArgs.MyData.GetValue("value").ToString))

        DeleteAllFromTable("TFILTERIN")
        For Each Filter As clsFilterIN In tmpList
            Filter.ID = 0 'reset ID to default = 0
            schreibeFilterINByID(Filter)
        Next
        ' The reply goes only to the socket that sent the import. It is reached only if every
        ' write succeeded, because an exception earlier ends the method before this line.
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

#End Region

#Region "Import Formeln"

    ''' <summary>
    ''' Same flow as SaveFormeln, except that the "value" payload is first passed through
    ''' DecompressString before deserialization.
    ''' </summary>
    Private Sub SaveFormelnComp(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsFormel)

        tmpList = Deserialize(Of ObservableCollection(Of clsFormel))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        Dim sNames As String = ""
        For Each Formel As clsFormel In tmpList
            Formel.ID = 0 'reset ID to default = 0
            ' Each formula is written before the prune step below. Its name then appears in
            ' sNames, so the NOT IN delete leaves that row in place.
            schreibeFormelBySName(Formel)
            ' sNames stays empty only until the first item, because QuoteSqlLiteral always returns
            ' at least two characters. For names A and B it ends as 'A','B'.
            If String.IsNullOrEmpty(sNames) Then
                sNames = QuoteSqlLiteral(Formel.sName)
            Else
                sNames = sNames & "," & QuoteSqlLiteral(Formel.sName)
            End If
        Next

        ' An empty sNames means the list had no items, and "NOT IN ()" would not be valid SQL, so
        ' the else branch clears the table instead.
        If Not String.IsNullOrEmpty(sNames) Then
            DoExecuteNonQuery("DELETE FROM TFORMEL WHERE SNAME NOT IN (" & sNames & ")")
        Else
            DeleteAllFromTable("TFORMEL")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

    ''' <summary>
    ''' Upserts formulas by name and then deletes every TFORMEL row whose SNAME was not in the
    ''' imported list, so the table mirrors the import.
    ''' </summary>
    Private Sub SaveFormeln(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsFormel)

        tmpList = Deserialize(Of ObservableCollection(Of clsFormel))((messageArgs.MyData.GetValue("value").ToString))

        Dim sNames As String = ""
        For Each Formel As clsFormel In tmpList
            Formel.ID = 0 'reset ID to default = 0
            schreibeFormelBySName(Formel)
            If String.IsNullOrEmpty(sNames) Then
                sNames = QuoteSqlLiteral(Formel.sName)
            Else
                sNames = sNames & "," & QuoteSqlLiteral(Formel.sName)
            End If
        Next

        If Not String.IsNullOrEmpty(sNames) Then
            DoExecuteNonQuery("DELETE FROM TFORMEL WHERE SNAME NOT IN (" & sNames & ")")
        Else
            DeleteAllFromTable("TFORMEL")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

#End Region

#Region "Import Meldungen"

    ''' <summary>
    ''' Compressed-payload twin of SaveMeldung. Messages are written one by one and TMELDUNG is then
    ''' pruned to the imported names.
    ''' </summary>
    Private Sub SaveMeldungComp(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsMeldung)

        tmpList = Deserialize(Of ObservableCollection(Of clsMeldung))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        Dim sNames As String = ""
        For Each Meldung As clsMeldung In tmpList
            Meldung.ID = 0 'reset ID to default = 0
            schreibeMeldung(Meldung)
            If String.IsNullOrEmpty(sNames) Then
                sNames = QuoteSqlLiteral(Meldung.sName)
            Else
                sNames = sNames & "," & QuoteSqlLiteral(Meldung.sName)
            End If
        Next

        If Not String.IsNullOrEmpty(sNames) Then
            ' Given imported names X and Y, this runs DELETE FROM TMELDUNG WHERE SNAME NOT IN
            ' ('X','Y'). Any other message rows are removed, while rows written above stay.
            DoExecuteNonQuery("DELETE FROM TMELDUNG WHERE SNAME NOT IN (" & sNames & ")")
        Else
            DeleteAllFromTable("TMELDUNG")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

    ''' <summary>
    ''' Writes each imported message through schreibeMeldung and then removes messages that are
    ''' absent from the list, or all of them when the list is empty.
    ''' </summary>
    Private Sub SaveMeldung(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsMeldung)

        tmpList = Deserialize(Of ObservableCollection(Of clsMeldung))((messageArgs.MyData.GetValue("value").ToString))

        Dim sNames As String = ""
        For Each Meldung As clsMeldung In tmpList
            Meldung.ID = 0 'reset ID to default = 0
            schreibeMeldung(Meldung)
            If String.IsNullOrEmpty(sNames) Then
                sNames = QuoteSqlLiteral(Meldung.sName)
            Else
                sNames = sNames & "," & QuoteSqlLiteral(Meldung.sName)
            End If
        Next

        If Not String.IsNullOrEmpty(sNames) Then
            DoExecuteNonQuery("DELETE FROM TMELDUNG WHERE SNAME NOT IN (" & sNames & ")")
        Else
            DeleteAllFromTable("TMELDUNG")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

#End Region

#Region "Import Regeln"

    ''' <summary>
    ''' Compressed-payload twin of SaveRegeln. A rule owns rows in three tables, TREGEL,
    ''' TREGELDETAIL and TREGELERG, and the child rows are linked by REFSNAME to the rule's SNAME.
    ''' </summary>
    Private Sub SaveRegelnComp(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsRegel)

        tmpList = Deserialize(Of ObservableCollection(Of clsRegel))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        Dim sNames As String = ""
        For Each Regel As clsRegel In tmpList
            Regel.ID = 0 'reset ID to default = 0
            ' The IDs of the detail and result children are cleared as well as the rule's own, so
            ' no ID from the payload reaches schreibeRegel at any level.
            For Each Detail As clsRegelDetail In Regel.RegelDetails
                Detail.ID = 0
            Next
            For Each Erg As clsRegelErg In Regel.RegelErg
                Erg.ID = 0
            Next
            ' All existing rows for this rule name are deleted from the three tables before it is
            ' written. The new detail and result rows therefore replace the old ones instead of
            ' adding to them.
            DoExecuteNonQuery("DELETE FROM TREGEL WHERE SNAME = " & QuoteSqlLiteral(Regel.sName))
            DoExecuteNonQuery("DELETE FROM TREGELDETAIL WHERE REFSNAME = " & QuoteSqlLiteral(Regel.sName))
            DoExecuteNonQuery("DELETE FROM TREGELERG WHERE REFSNAME = " & QuoteSqlLiteral(Regel.sName))
            schreibeRegel(Regel)
            If String.IsNullOrEmpty(sNames) Then
                sNames = QuoteSqlLiteral(Regel.sName)
            Else
                sNames = sNames & "," & QuoteSqlLiteral(Regel.sName)
            End If
        Next

        If Not String.IsNullOrEmpty(sNames) Then
            ' The same name list prunes all three tables. Child rows are matched through REFSNAME,
            ' so details and results of rules missing from the import are removed together with
            ' the rule.
            DoExecuteNonQuery("DELETE FROM TREGEL WHERE SNAME NOT IN (" & sNames & ")")
            DoExecuteNonQuery("DELETE FROM TREGELDETAIL WHERE REFSNAME NOT IN (" & sNames & ")")
            DoExecuteNonQuery("DELETE FROM TREGELERG WHERE REFSNAME NOT IN (" & sNames & ")")
        Else
            ' With an empty import, all three tables are cleared, leaving no orphaned detail or
            ' result rows.
            DeleteAllFromTable("TREGEL")
            DeleteAllFromTable("TREGELDETAIL")
            DeleteAllFromTable("TREGELERG")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

    ''' <summary>
    ''' Imports rules from an uncompressed payload. Per rule it deletes the old parent and child
    ''' rows and writes the new ones, then prunes rules missing from the list.
    ''' </summary>
    Private Sub SaveRegeln(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsRegel)

        tmpList = Deserialize(Of ObservableCollection(Of clsRegel))((messageArgs.MyData.GetValue("value").ToString))

        Dim sNames As String = ""
        For Each Regel As clsRegel In tmpList
            Regel.ID = 0 'reset ID to default = 0
            For Each Detail As clsRegelDetail In Regel.RegelDetails
                Detail.ID = 0
            Next
            For Each Erg As clsRegelErg In Regel.RegelErg
                Erg.ID = 0
            Next
            DoExecuteNonQuery("DELETE FROM TREGEL WHERE SNAME = " & QuoteSqlLiteral(Regel.sName))
            DoExecuteNonQuery("DELETE FROM TREGELDETAIL WHERE REFSNAME = " & QuoteSqlLiteral(Regel.sName))
            DoExecuteNonQuery("DELETE FROM TREGELERG WHERE REFSNAME = " & QuoteSqlLiteral(Regel.sName))
            schreibeRegel(Regel)
            If String.IsNullOrEmpty(sNames) Then
                sNames = QuoteSqlLiteral(Regel.sName)
            Else
                sNames = sNames & "," & QuoteSqlLiteral(Regel.sName)
            End If
        Next

        If Not String.IsNullOrEmpty(sNames) Then
            DoExecuteNonQuery("DELETE FROM TREGEL WHERE SNAME NOT IN (" & sNames & ")")
            DoExecuteNonQuery("DELETE FROM TREGELDETAIL WHERE REFSNAME NOT IN (" & sNames & ")")
            DoExecuteNonQuery("DELETE FROM TREGELERG WHERE REFSNAME NOT IN (" & sNames & ")")
        Else
            DeleteAllFromTable("TREGEL")
            DeleteAllFromTable("TREGELDETAIL")
            DeleteAllFromTable("TREGELERG")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

#End Region

#Region "Import Anwender"

    ''' <summary>
    ''' Save complete user list: write all users of the list and then delete users not included in the list
    ''' </summary>
    Private Sub SaveUserComp(messageArgs As WebsocketMessageArgs)
        Dim tmpUserList As ObservableCollection(Of clsUser)

        ' The user list arrives compressed and is unpacked by DecompressString before JSON
        ' deserialization.
        tmpUserList = Deserialize(Of ObservableCollection(Of clsUser))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        Dim usernamestring As String = ""
        For Each User As clsUser In tmpUserList
            User.ID = 0 'reset ID to default = 0
            ' SetPassword is called with the Passwort value only when it is non-empty. Users with
            ' an empty or missing Passwort reach schreibeUserByUsername without that call.
            If Not String.IsNullOrEmpty(User.Passwort) Then
                User.SetPassword(User.Passwort)
            End If
            schreibeUserByUsername(User)
            'Create list of all usernames in list
            If String.IsNullOrEmpty(usernamestring) Then
                usernamestring = QuoteSqlLiteral(User.Benutzername)
            Else
                usernamestring = usernamestring & "," & QuoteSqlLiteral(User.Benutzername)
            End If
        Next

        'delete users that are not included in list
        If Not String.IsNullOrEmpty(usernamestring) Then
            ' Users are matched by benutzername. Every user row whose name was not in the import
            ' is deleted, and the users just written are kept.
            DoExecuteNonQuery("DELETE FROM TUSER WHERE benutzername NOT IN (" & usernamestring & ")")
        Else
            DeleteAllFromTable("TUSER")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

    ''' <summary>
    ''' Uncompressed twin of SaveUserComp, with the same password handling, write-by-username and
    ''' pruning of users missing from the list.
    ''' </summary>
    Private Sub SaveUser(messageArgs As WebsocketMessageArgs)
        Dim tmpUserList As ObservableCollection(Of clsUser)

        tmpUserList = Deserialize(Of ObservableCollection(Of clsUser))((messageArgs.MyData.GetValue("value").ToString))

        Dim usernamestring As String = ""
        For Each User As clsUser In tmpUserList
            User.ID = 0 'reset ID to default = 0
            If Not String.IsNullOrEmpty(User.Passwort) Then
                User.SetPassword(User.Passwort)
            End If
            schreibeUserByUsername(User)
            'Create list of all usernames in list
            If String.IsNullOrEmpty(usernamestring) Then
                usernamestring = QuoteSqlLiteral(User.Benutzername)
            Else
                usernamestring = usernamestring & "," & QuoteSqlLiteral(User.Benutzername)
            End If
        Next

        'delete users that are not included in list
        If Not String.IsNullOrEmpty(usernamestring) Then
            DoExecuteNonQuery("DELETE FROM TUSER WHERE benutzername NOT IN (" & usernamestring & ")")
        Else
            DeleteAllFromTable("TUSER")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

#End Region

#Region "Import Bilder"

    ''' <summary>
    ''' Images are replaced wholesale. TBILDER is emptied first and each imported image is then
    ''' written, so there is no name list or NOT IN step here.
    ''' </summary>
    Private Sub SaveBilderComp(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsBilder)

        tmpList = Deserialize(Of ObservableCollection(Of clsBilder))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        ' Because the delete happens before the writes, an exception part-way through the loop
        ' leaves the table holding only the images written so far.
        DeleteAllFromTable("TBILDER")
        For Each Bild As clsBilder In tmpList
            Bild.ID = 0 'reset ID to default = 0
            schreibeBild(Bild)
        Next
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

    ''' <summary>
    ''' Uncompressed twin of SaveBilderComp: clear TBILDER, then write every image.
    ''' </summary>
    Private Sub SaveBilder(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsBilder)

        tmpList = Deserialize(Of ObservableCollection(Of clsBilder))((messageArgs.MyData.GetValue("value").ToString))

        DeleteAllFromTable("TBILDER")
        For Each Bild As clsBilder In tmpList
            Bild.ID = 0 'reset ID to default = 0
            schreibeBild(Bild)
        Next
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

#End Region

#Region "Import BasicUDP"

    ''' <summary>
    ''' Imports UDP receive definitions from a compressed payload. They are written through
    ''' schreibeBasicUDP, and TUDPReceive is then pruned by SNAME.
    ''' </summary>
    Private Sub SaveBasicUDPComp(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsBasicUDP)

        tmpList = Deserialize(Of ObservableCollection(Of clsBasicUDP))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        Dim sNames As String = ""
        For Each Data As clsBasicUDP In tmpList
            Data.ID = 0 'reset ID to default = 0
            schreibeBasicUDP(Data)
            If String.IsNullOrEmpty(sNames) Then
                sNames = QuoteSqlLiteral(Data.sName)
            Else
                sNames = sNames & "," & QuoteSqlLiteral(Data.sName)
            End If
        Next

        If Not String.IsNullOrEmpty(sNames) Then
            ' The prune targets TUDPReceive, the table that this handler treats as holding the
            ' clsBasicUDP rows.
            DoExecuteNonQuery("DELETE FROM TUDPReceive WHERE SNAME NOT IN (" & sNames & ")")
        Else
            DeleteAllFromTable("TUDPReceive")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

    ''' <summary>
    ''' Uncompressed twin of SaveBasicUDPComp, with the same write-then-prune order on TUDPReceive.
    ''' </summary>
    Private Sub SaveBasicUDP(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsBasicUDP)

        tmpList = Deserialize(Of ObservableCollection(Of clsBasicUDP))((messageArgs.MyData.GetValue("value").ToString))

        Dim sNames As String = ""
        For Each Data As clsBasicUDP In tmpList
            Data.ID = 0 'reset ID to default = 0
            schreibeBasicUDP(Data)
            If String.IsNullOrEmpty(sNames) Then
                sNames = QuoteSqlLiteral(Data.sName)
            Else
                sNames = sNames & "," & QuoteSqlLiteral(Data.sName)
            End If
        Next

        If Not String.IsNullOrEmpty(sNames) Then
            DoExecuteNonQuery("DELETE FROM TUDPReceive WHERE SNAME NOT IN (" & sNames & ")")
        Else
            DeleteAllFromTable("TUDPReceive")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

#End Region

#Region "Import WWWSchema"

    ''' <summary>
    ''' Import schema list (compressed JSON string)
    ''' </summary>
    Private Sub SaveHTMLComp(args As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsWWWSchema)

        ' Deserializes the unpacked schema list. Every schema is written, and TWWWSCHEMA is then
        ' pruned to the imported names.
        tmpList = Deserialize(Of ObservableCollection(Of clsWWWSchema))(DecompressString(args.MyData.GetValue("value").ToString()))
        Dim sNames As String = ""
        For Each Schema As clsWWWSchema In tmpList
            Schema.ID = 0 'reset ID to default = 0
            schreibeWWWSchema(Schema)
            If String.IsNullOrEmpty(sNames) Then
                sNames = QuoteSqlLiteral(Schema.sName)
            Else
                sNames = sNames & "," & QuoteSqlLiteral(Schema.sName)
            End If
        Next

        If Not String.IsNullOrEmpty(sNames) Then
            DoExecuteNonQuery("DELETE FROM TWWWSCHEMA WHERE SNAME NOT IN (" & sNames & ")")
        Else
            DeleteAllFromTable("TWWWSCHEMA")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", args.MySocket, "d", "0")
    End Sub

    ''' <summary>
    ''' Import schema list
    ''' </summary>
    Private Sub SaveHTML(args As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsWWWSchema)

        ' Here the "value" text is taken as plain JSON with no decompression step, which is the
        ' only difference from SaveHTMLComp.
        tmpList = Deserialize(Of ObservableCollection(Of clsWWWSchema))(args.MyData.GetValue("value").ToString())
        Dim sNames As String = ""
        For Each Schema As clsWWWSchema In tmpList
            Schema.ID = 0 'reset ID to default = 0
            schreibeWWWSchema(Schema)
            If String.IsNullOrEmpty(sNames) Then
                sNames = QuoteSqlLiteral(Schema.sName)
            Else
                sNames = sNames & "," & QuoteSqlLiteral(Schema.sName)
            End If
        Next

        If Not String.IsNullOrEmpty(sNames) Then
            DoExecuteNonQuery("DELETE FROM TWWWSCHEMA WHERE SNAME NOT IN (" & sNames & ")")
        Else
            DeleteAllFromTable("TWWWSCHEMA")
        End If
        SendWebsocketToSingle("increaseimportcount", "0", args.MySocket, "d", "0")
    End Sub

#End Region

#Region "Import XAML"

    ''' <summary>
    ''' Imports XAML schemas and also forwards the import to every connected client. Unlike the
    ''' other handlers, it does not reset the items' IDs before calling schreibeSchemaXAML.
    ''' </summary>
    Private Sub SaveXAMLsComp(messageArgs As WebsocketMessageArgs)
        Dim tmpList As ObservableCollection(Of clsSchemaXAML)

        tmpList = Deserialize(Of ObservableCollection(Of clsSchemaXAML))(DecompressString(messageArgs.MyData.GetValue("value").ToString))
        Dim sNames As String = ""
        For Each Schema As clsSchemaXAML In tmpList
            schreibeSchemaXAML(Schema)
            If String.IsNullOrEmpty(sNames) Then
                sNames = QuoteSqlLiteral(Schema.sName)
            Else
                sNames = sNames & "," & QuoteSqlLiteral(Schema.sName)
            End If
        Next

        If Not String.IsNullOrEmpty(sNames) Then
            ' Schemas whose SNAME is not in the imported list are removed from TSCHEMA. An empty
            ' import clears the table.
            DoExecuteNonQuery("DELETE FROM TSCHEMA WHERE SNAME NOT IN (" & sNames & ")")
        Else
            DeleteAllFromTable("TSCHEMA")
        End If

        'Changed schema files must be reloaded on connected viewers
        SendWebsocketToAll("pushxamlscomp", messageArgs.MyData.GetValue("value").ToString, "value", "")

        ' The import counter reply is sent to the sender only after the broadcast above has gone
        ' out.
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")
    End Sub

#End Region

#Region "Subs to reconnect"

    ''' <summary>
    ''' Answers with data point configs, optionally filtered by the "v" argument. If "v" is missing
    ''' or equals "*", every cached config is returned.
    ''' </summary>
    Private Sub RequestDKsComp(MyArgs As WebsocketMessageArgs)
        MyArgs.MyAnswer.Add("m", MyArgs.MyMethod)
        ' Copies the cache values into a new list, so the filtering and Clear below work on this
        ' copy and leave the cache unchanged.
        Dim tmpconfigs As New List(Of clsDataKonfig)(_newDataConfigCache.Values)
        Dim valuestring As Newtonsoft.Json.Linq.JToken = Nothing
        If MyArgs.MyData.TryGetValue("v", valuestring) Then
            Dim StrValue As String = valuestring.ToString
            If Not StrValue = "*" Then
                ' Splitting "_Numeric||_Bool" on "|" with RemoveEmptyEntries yields two filters.
                ' An empty string, or one made only of separators, yields none.
                Dim MyFilterList() As String = StrValue.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                If MyFilterList.Count > 0 Then
                    ' Keeps a config when the text of its value type (e.g. "_Numeric") contains any
                    ' filter, using a case-sensitive match.
                    tmpconfigs = tmpconfigs.Where(Function(c As clsDataKonfig) (MyFilterList.Any(Function(filter As String) c.valuetyp.ToString.Contains(filter)))).ToList
                Else
                    ' A "v" value that holds no real filter text, such as "" or "|", produces an
                    ' empty config list instead of the full one.
                    tmpconfigs.Clear()
                End If
            End If
        End If

        'Return to Anwender complete list of configs
        MyArgs.MyAnswer.Add("datenpunkte", CompressString(Serialize(New ObservableCollection(Of clsDataKonfig)(tmpconfigs))))
    End Sub

    ''' <summary>
    ''' Builds the reconnect answer for a viewer. Images from LoadBilder and all cached data configs
    ''' are each serialized to JSON and compressed, and stored under "bilder" and "datenpunkte".
    ''' </summary>
    Private Sub RequestReconnectViewerIniComp(MyArgs As WebsocketMessageArgs)
        MyArgs.MyAnswer.Add("m", MyArgs.MyMethod)

        ' The "m" entry added above echoes the requested method name, and the image payload
        ' follows it in the same answer object.
        MyArgs.MyAnswer.Add("bilder", CompressString(Serialize(LoadBilder(False, True))))

        'Return to Anwender complete list of configs
        MyArgs.MyAnswer.Add("datenpunkte", CompressString(Serialize(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values))))
    End Sub

    ''' <summary>
    ''' Same answer as RequestReconnectViewerIniComp, but the images and configs are sent as
    ''' uncompressed JSON strings.
    ''' </summary>
    Private Sub RequestReconnectViewerIni(MyArgs As WebsocketMessageArgs)
        MyArgs.MyAnswer.Add("m", MyArgs.MyMethod)

        MyArgs.MyAnswer.Add("bilder", Serialize(LoadBilder(False, True)))

        'Return to Anwender complete list of configs
        MyArgs.MyAnswer.Add("datenpunkte", Serialize(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values)))
    End Sub

#End Region

End Class
