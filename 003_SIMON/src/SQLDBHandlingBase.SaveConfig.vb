' Each handler takes the "value" field of a websocket message, deserializes it into a collection
' of config objects and writes them to a table on the config connection. The variants ending in
' Comp pass the value through DecompressString first; their partners read it as plain text, and
' otherwise each pair runs the same steps. Three write patterns are used. API methods, API
' classes, CMICGI net and data, and UDP read and write lists first empty their table and then
' write each item. Exports, macros, macro templates, mails and data configs write each item and
' then delete rows whose SNAME is not in the received list, while XNSystem entries are only
' written. Every handler ends by sending "increaseimportcount" back to the socket that sent the
' message.
Option Explicit On
Option Infer On

Imports System.Data.SqlClient
Imports System
Imports System.Collections.ObjectModel

Imports PelnoVia
Imports WebSockets
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports FirebirdSql.Data.FirebirdClient
Imports System.Runtime.CompilerServices

Partial Public MustInherit Class SQLDBHandlingBase

#Region "Private methods"

    ''' <summary>
    ''' Replaces TCONFIGAPIMETHOD as a whole. If deserialization throws, the delete has not run yet
    ''' and the table is unchanged. If a write fails inside the loop, rows written before it stay
    ''' and the rest are missing, because nothing here groups the delete and the writes together.
    ''' </summary>
    Private Sub SaveAPIMethodsComp(messageArgs As WebsocketMessageArgs)

        Dim myConfigApiMethods = Deserialize(Of ObservableCollection(Of clsConfigApiMethod))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        ' The table must be emptied before the loop, or rows left from an earlier import would sit
        ' next to the new ones. An empty collection therefore leaves the table empty.
        DeleteAllFromTable("TCONFIGAPIMETHOD", DBConnectionType.ConfigConnection)

        For Each myMeth In myConfigApiMethods
            schreibeConfigApiMethod(myMeth)
        Next

        ' This is reached only after every item was written, so an exception anywhere above means
        ' the sender gets no acknowledgement. It goes to messageArgs.MySocket alone, not to all
        ' clients.
        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Same full replace for TCONFIGAPICLASS. As with API methods, each object is written with the
    ''' ID it arrived with.
    ''' </summary>
    Private Sub SaveAPIClassesComp(messageArgs As WebsocketMessageArgs)

        Dim myConfigAPIClass = Deserialize(Of ObservableCollection(Of clsConfigApiClass))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        DeleteAllFromTable("TCONFIGAPICLASS", DBConnectionType.ConfigConnection)

        For Each myApiClass In myConfigAPIClass
            schreibeConfigApiClass(myApiClass)
        Next

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    Private Sub SaveCMICGINetComp(messageArgs As WebsocketMessageArgs)

        Dim myConfigCMICGINet = Deserialize(Of ObservableCollection(Of clsConfigCMICGINET))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        DeleteAllFromTable("TCONFIGCMICGINET", DBConnectionType.ConfigConnection)

        For Each myObj In myConfigCMICGINet
            ' The ID is cleared to 0 before each write, which the API method and class handlers do
            ' not do. Received IDs are therefore not passed to schreibeConfigCMICGINET.
            myObj.ID = 0
            schreibeConfigCMICGINET(myObj)
        Next

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Same steps as SaveCMICGINetComp, but the value is deserialized directly, so it must be the
    ''' uncompressed serialized text.
    ''' </summary>
    Private Sub SaveCMICGINet(messageArgs As WebsocketMessageArgs)

        Dim myConfigCMICGINet = Deserialize(Of ObservableCollection(Of clsConfigCMICGINET))(messageArgs.MyData.GetValue("value").ToString)

        DeleteAllFromTable("TCONFIGCMICGINET", DBConnectionType.ConfigConnection)

        For Each myObj In myConfigCMICGINet
            myObj.ID = 0
            schreibeConfigCMICGINET(myObj)
        Next

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Full replace of TCONFIGCMICGIDATA. As with the net entries, IDs are cleared before each
    ''' write.
    ''' </summary>
    Private Sub SaveCMICGIDataComp(messageArgs As WebsocketMessageArgs)

        Dim myConfigCMICGIData = Deserialize(Of ObservableCollection(Of clsConfigCMICGIDATA))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        DeleteAllFromTable("TCONFIGCMICGIDATA", DBConnectionType.ConfigConnection)

        For Each myObj In myConfigCMICGIData
            myObj.ID = 0
            schreibeConfigCMICGIDATA(myObj)
        Next

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Uncompressed counterpart of SaveCMICGIDataComp.
    ''' </summary>
    Private Sub SaveCMICGIData(messageArgs As WebsocketMessageArgs)

        Dim myConfigCMICGIData = Deserialize(Of ObservableCollection(Of clsConfigCMICGIDATA))(messageArgs.MyData.GetValue("value").ToString)

        DeleteAllFromTable("TCONFIGCMICGIDATA", DBConnectionType.ConfigConnection)

        For Each myObj In myConfigCMICGIData
            myObj.ID = 0
            schreibeConfigCMICGIDATA(myObj)
        Next

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' schreibeUDPCMI is shared by the read and write handlers, and its second argument selects the
    ''' direction. The flag must match the table cleared above, here TCONFIGUDPCMIWRITE with write.
    ''' A mismatch would empty one table and fill the other.
    ''' </summary>
    Private Sub SaveCMIUDPWriteComp(messageArgs As WebsocketMessageArgs)

        Dim myCMIUDPWrite = Deserialize(Of ObservableCollection(Of clsConfigUDPCMI))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        DeleteAllFromTable("TCONFIGUDPCMIWRITE", DBConnectionType.ConfigConnection)

        For Each myObj In myCMIUDPWrite
            ' Unlike the CMICGI handlers, UDP objects keep their received ID.
            schreibeUDPCMI(myObj, clsConfigUDPCMI.CMIReadWrite.write)
        Next

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Uncompressed counterpart of SaveCMIUDPWriteComp.
    ''' </summary>
    Private Sub SaveCMIUDPWrite(messageArgs As WebsocketMessageArgs)

        Dim myCMIUDPWrite = Deserialize(Of ObservableCollection(Of clsConfigUDPCMI))(messageArgs.MyData.GetValue("value").ToString)

        DeleteAllFromTable("TCONFIGUDPCMIWRITE", DBConnectionType.ConfigConnection)

        For Each myObj In myCMIUDPWrite
            schreibeUDPCMI(myObj, clsConfigUDPCMI.CMIReadWrite.write)
        Next

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Read direction: clears TCONFIGUDPCMIREAD and passes CMIReadWrite.read for every item.
    ''' </summary>
    Private Sub SaveCMIUDPReadComp(messageArgs As WebsocketMessageArgs)

        Dim myCMIUDPRead = Deserialize(Of ObservableCollection(Of clsConfigUDPCMI))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        DeleteAllFromTable("TCONFIGUDPCMIREAD", DBConnectionType.ConfigConnection)

        For Each myObj In myCMIUDPRead
            schreibeUDPCMI(myObj, clsConfigUDPCMI.CMIReadWrite.read)
        Next

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Uncompressed counterpart of SaveCMIUDPReadComp.
    ''' </summary>
    Private Sub SaveCMIUDPRead(messageArgs As WebsocketMessageArgs)

        Dim myCMIUDPRead = Deserialize(Of ObservableCollection(Of clsConfigUDPCMI))(messageArgs.MyData.GetValue("value").ToString)

        DeleteAllFromTable("TCONFIGUDPCMIREAD", DBConnectionType.ConfigConnection)

        For Each myObj In myCMIUDPRead
            schreibeUDPCMI(myObj, clsConfigUDPCMI.CMIReadWrite.read)
        Next

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Exports are merged rather than fully replaced. Each received export is written and its name
    ''' is collected. Afterwards, exports and filter rows whose names were not received are deleted.
    ''' </summary>
    Private Sub SaveExportsComp(messageArgs As WebsocketMessageArgs)

        Dim myExports = Deserialize(Of ObservableCollection(Of clsExport))(DecompressString(messageArgs.MyData.GetValue("value").ToString))
        Dim myWhereCondition As String = ""

        For Each myObj In myExports
            myObj.ID = 0
            ' The filter rows that reference this export are deleted before it is written, so its
            ' filter set is replaced instead of added to. Quotes in the name are doubled so it
            ' fits inside the SQL literal.
            DoExecuteNonQuery("DELETE FROM TEXPORTDATAKONFIGS WHERE REFEXPORT = '" & Replace(myObj.sName, "'", "''") & "'", DBConnectionType.ConfigConnection, Nothing)
            schreibeExport(myObj)

            ' Builds a comma-separated list of quoted names for the IN clause. For example, names
            ' A and B'C give 'A','B''C'. A name that appears twice simply appears twice in the
            ' list, which does not change the result.
            If String.IsNullOrEmpty(myWhereCondition) Then
                myWhereCondition = "'" & Replace(myObj.sName, "'", "''") & "'"
            Else
                myWhereCondition &= ",'" & Replace(myObj.sName, "'", "''") & "'"
            End If
        Next

        ' An empty list means no exports were received. "NOT IN ()" is not valid SQL, so that case
        ' takes the Else branch and empties both tables outright.
        If Not String.IsNullOrEmpty(myWhereCondition) Then
            ' Runs after the loop, so exports written just before are never removed. Only rows
            ' whose SNAME is absent from the received list are deleted.
            DoExecuteNonQuery("DELETE FROM TEXPORT WHERE SNAME NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)

            ' Lösche Filter, die in der Konfiguration nicht mehr vorhanden sind
            DoExecuteNonQuery("DELETE FROM TEXPORTDATAKONFIGS WHERE REFEXPORT NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)
        Else
            DeleteAllFromTable("TEXPORT", DBConnectionType.ConfigConnection)
            DeleteAllFromTable("TEXPORTDATAKONFIGS", DBConnectionType.ConfigConnection)
        End If

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Uncompressed counterpart of SaveExportsComp, with the same per-export filter reset and final
    ''' pruning.
    ''' </summary>
    Private Sub SaveExports(messageArgs As WebsocketMessageArgs)

        Dim myExports = Deserialize(Of ObservableCollection(Of clsExport))(messageArgs.MyData.GetValue("value").ToString)
        Dim myWhereCondition As String = ""

        For Each myObj In myExports
            myObj.ID = 0
            DoExecuteNonQuery("DELETE FROM TEXPORTDATAKONFIGS WHERE REFEXPORT = '" & Replace(myObj.sName, "'", "''") & "'", DBConnectionType.ConfigConnection, Nothing)
            schreibeExport(myObj)

            If String.IsNullOrEmpty(myWhereCondition) Then
                myWhereCondition = "'" & Replace(myObj.sName, "'", "''") & "'"
            Else
                myWhereCondition &= ",'" & Replace(myObj.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(myWhereCondition) Then
            DoExecuteNonQuery("DELETE FROM TEXPORT WHERE SNAME NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)

            ' Lösche Filter, die in der Konfiguration nicht mehr vorhanden sind
            DoExecuteNonQuery("DELETE FROM TEXPORTDATAKONFIGS WHERE REFEXPORT NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)
        Else
            DeleteAllFromTable("TEXPORT", DBConnectionType.ConfigConnection)
            DeleteAllFromTable("TEXPORTDATAKONFIGS", DBConnectionType.ConfigConnection)
        End If

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Macros are merged by name in the same way as exports: write each one, then delete the
    ''' TMACROS rows whose SNAME was not received. No child table is cleared per item here.
    ''' </summary>
    Private Sub SaveMacrosComp(messageArgs As WebsocketMessageArgs)

        Dim myMacros = Deserialize(Of ObservableCollection(Of clsMacro))(DecompressString(messageArgs.MyData.GetValue("value").ToString))
        Dim myWhereCondition As String = ""

        For Each myObj In myMacros
            myObj.ID = 0
            ' The ID has been cleared to 0 above, so the write depends on schreibeMacroForImport
            ' and the name rather than on a received ID.
            schreibeMacroForImport(myObj)

            If String.IsNullOrEmpty(myWhereCondition) Then
                myWhereCondition = "'" & Replace(myObj.sName, "'", "''") & "'"
            Else
                myWhereCondition &= ",'" & Replace(myObj.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(myWhereCondition) Then
            DoExecuteNonQuery("DELETE FROM TMACROS WHERE SNAME NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)
        Else
            DeleteAllFromTable("TMACROS", DBConnectionType.ConfigConnection)
        End If

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Uncompressed counterpart of SaveMacrosComp.
    ''' </summary>
    Private Sub SaveMacros(messageArgs As WebsocketMessageArgs)

        Dim myMacros = Deserialize(Of ObservableCollection(Of clsMacro))(messageArgs.MyData.GetValue("value").ToString)
        Dim myWhereCondition As String = ""

        For Each myObj In myMacros
            myObj.ID = 0
            schreibeMacroForImport(myObj)

            If String.IsNullOrEmpty(myWhereCondition) Then
                myWhereCondition = "'" & Replace(myObj.sName, "'", "''") & "'"
            Else
                myWhereCondition &= ",'" & Replace(myObj.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(myWhereCondition) Then
            DoExecuteNonQuery("DELETE FROM TMACROS WHERE SNAME NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)
        Else
            DeleteAllFromTable("TMACROS", DBConnectionType.ConfigConnection)
        End If

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Same merge-by-name pattern for TMACROVORLAGEN, with schreibeMacroVorlageForImport doing each
    ''' write.
    ''' </summary>
    Private Sub SaveMacroVorlagenComp(messageArgs As WebsocketMessageArgs)

        Dim myMacroVorlagen = Deserialize(Of ObservableCollection(Of clsMacroVorlage))(DecompressString(messageArgs.MyData.GetValue("value").ToString))
        Dim myWhereCondition As String = ""

        For Each myObj In myMacroVorlagen
            myObj.ID = 0
            schreibeMacroVorlageForImport(myObj)

            If String.IsNullOrEmpty(myWhereCondition) Then
                myWhereCondition = "'" & Replace(myObj.sName, "'", "''") & "'"
            Else
                myWhereCondition &= ",'" & Replace(myObj.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(myWhereCondition) Then
            DoExecuteNonQuery("DELETE FROM TMACROVORLAGEN WHERE SNAME NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)
        Else
            DeleteAllFromTable("TMACROVORLAGEN", DBConnectionType.ConfigConnection)
        End If

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Uncompressed counterpart of SaveMacroVorlagenComp.
    ''' </summary>
    Private Sub SaveMacroVorlagen(messageArgs As WebsocketMessageArgs)

        Dim myMacroVorlagen = Deserialize(Of ObservableCollection(Of clsMacroVorlage))(messageArgs.MyData.GetValue("value").ToString)
        Dim myWhereCondition As String = ""

        For Each myObj In myMacroVorlagen
            myObj.ID = 0
            schreibeMacroVorlageForImport(myObj)

            If String.IsNullOrEmpty(myWhereCondition) Then
                myWhereCondition = "'" & Replace(myObj.sName, "'", "''") & "'"
            Else
                myWhereCondition &= ",'" & Replace(myObj.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(myWhereCondition) Then
            DoExecuteNonQuery("DELETE FROM TMACROVORLAGEN WHERE SNAME NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)
        Else
            DeleteAllFromTable("TMACROVORLAGEN", DBConnectionType.ConfigConnection)
        End If

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Mail entries are merged by name into TMAILING, like macros. In addition, passwords are
    ''' encrypted before storage.
    ''' </summary>
    Private Sub SaveMailComp(messageArgs As WebsocketMessageArgs)

        Dim myMails = Deserialize(Of ObservableCollection(Of clsMail))(DecompressString(messageArgs.MyData.GetValue("value").ToString))
        Dim myWhereCondition As String = ""

        For Each myObj In myMails
            myObj.ID = 0
            ' Only the PwIsCrypted flag decides whether encryption runs. A password marked False
            ' is encrypted with FullInitInfo.CryptPW, including one that is already encrypted. A
            ' password marked True is stored as received.
            If myObj.PwIsCrypted = False Then
                myObj.Passwort = BasicSiMonCrypt.EncryptWithParameters(myObj.Passwort, FullInitInfo.CryptPW, Nothing)
            End If
            ' The object is written only after its password has been encrypted, so the value
            ' passed to schreibeMailForImport is the one that gets stored.
            schreibeMailForImport(myObj)

            If String.IsNullOrEmpty(myWhereCondition) Then
                myWhereCondition = "'" & Replace(myObj.sName, "'", "''") & "'"
            Else
                myWhereCondition &= ",'" & Replace(myObj.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(myWhereCondition) Then
            DoExecuteNonQuery("DELETE FROM TMAILING WHERE SNAME NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)
        Else
            DeleteAllFromTable("TMAILING", DBConnectionType.ConfigConnection)
        End If

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Uncompressed counterpart of SaveMailComp, with the same password handling.
    ''' </summary>
    Private Sub SaveMail(messageArgs As WebsocketMessageArgs)

        Dim myMails = Deserialize(Of ObservableCollection(Of clsMail))(messageArgs.MyData.GetValue("value").ToString)
        Dim myWhereCondition As String = ""

        For Each myObj In myMails
            myObj.ID = 0
            If myObj.PwIsCrypted = False Then
                myObj.Passwort = BasicSiMonCrypt.EncryptWithParameters(myObj.Passwort, FullInitInfo.CryptPW, Nothing)
            End If
            schreibeMailForImport(myObj)

            If String.IsNullOrEmpty(myWhereCondition) Then
                myWhereCondition = "'" & Replace(myObj.sName, "'", "''") & "'"
            Else
                myWhereCondition &= ",'" & Replace(myObj.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(myWhereCondition) Then
            DoExecuteNonQuery("DELETE FROM TMAILING WHERE SNAME NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)
        Else
            DeleteAllFromTable("TMAILING", DBConnectionType.ConfigConnection)
        End If

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Data configs are merged by name into TDATAKONFIG. Unlike the other merge handlers, IDs are
    ''' not cleared, and some items are filtered out before they are written.
    ''' </summary>
    Private Sub SaveDatakonfigsComp(messageArgs As WebsocketMessageArgs)

        Dim myDataKonfigs = Deserialize(Of ObservableCollection(Of clsDataKonfig))(DecompressString(messageArgs.MyData.GetValue("value").ToString))
        Dim myWhereCondition As String = ""

        For Each myObj In myDataKonfigs
            ' Only items with a non-negative ID and a name not starting with "@" are written and
            ' added to the name list. Skipped names are missing from the list, so matching rows
            ' already stored are deleted by the prune below. Because And evaluates both sides,
            ' sName(0) is read even when ID is negative, and an empty or Nothing name throws.
            If myObj.ID >= 0 And myObj.sName(0) <> "@" Then
                schreibeDataKonfigBySNameWithoutReloadWithLastValue(myObj)

                If String.IsNullOrEmpty(myWhereCondition) Then
                    myWhereCondition = "'" & Replace(myObj.sName, "'", "''") & "'"
                Else
                    myWhereCondition &= ",'" & Replace(myObj.sName, "'", "''") & "'"
                End If
            End If
        Next

        If Not String.IsNullOrEmpty(myWhereCondition) Then
            DoExecuteNonQuery("DELETE FROM TDATAKONFIG WHERE SNAME NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)
        Else
            ' Reached when nothing was received or every item was skipped by the filter above. In
            ' both cases the whole table is emptied.
            DeleteAllFromTable("TDATAKONFIG", DBConnectionType.ConfigConnection)
        End If

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Uncompressed counterpart of SaveDatakonfigsComp, with the same ID and "@" filter.
    ''' </summary>
    Private Sub SaveDatakonfigs(messageArgs As WebsocketMessageArgs)

        Dim myDataKonfigs = Deserialize(Of ObservableCollection(Of clsDataKonfig))(messageArgs.MyData.GetValue("value").ToString)
        Dim myWhereCondition As String = ""

        For Each myObj In myDataKonfigs
            If myObj.ID >= 0 And myObj.sName(0) <> "@" Then
                schreibeDataKonfigBySNameWithoutReloadWithLastValue(myObj)

                If String.IsNullOrEmpty(myWhereCondition) Then
                    myWhereCondition = "'" & Replace(myObj.sName, "'", "''") & "'"
                Else
                    myWhereCondition &= ",'" & Replace(myObj.sName, "'", "''") & "'"
                End If
            End If
        Next

        If Not String.IsNullOrEmpty(myWhereCondition) Then
            DoExecuteNonQuery("DELETE FROM TDATAKONFIG WHERE SNAME NOT IN (" & myWhereCondition & ")", DBConnectionType.ConfigConnection, Nothing)
        Else
            DeleteAllFromTable("TDATAKONFIG", DBConnectionType.ConfigConnection)
        End If

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' XNSystem entries are written without any delete, so rows not in the message stay as they
    ''' are. The connection type is passed explicitly to schreibeXNSystem.
    ''' </summary>
    Private Sub SaveXNSystemComp(messageArgs As WebsocketMessageArgs)

        Dim myXNSystem = Deserialize(Of ObservableCollection(Of clsXNSystem))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        ' Runs over the whole collection before the loop, so each entry is written with the values
        ' CryptSpecifiedXNSystemValues has already processed.
        CryptSpecifiedXNSystemValues(myXNSystem)

        For Each xnSystem In myXNSystem
            schreibeXNSystem(xnSystem, DBConnectionType.ConfigConnection)
        Next

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub

    ''' <summary>
    ''' Uncompressed counterpart of SaveXNSystemComp. It also processes values before writing and
    ''' does not delete anything.
    ''' </summary>
    Private Sub SaveXNSystem(messageArgs As WebsocketMessageArgs)

        Dim myXNSystem = Deserialize(Of ObservableCollection(Of clsXNSystem))(messageArgs.MyData.GetValue("value").ToString)

        CryptSpecifiedXNSystemValues(myXNSystem)

        For Each xnSystem In myXNSystem
            schreibeXNSystem(xnSystem, DBConnectionType.ConfigConnection)
        Next

        SendWebsocketToSingle("increaseimportcount", "0", messageArgs.MySocket, "d", "0")

    End Sub


#End Region

End Class
