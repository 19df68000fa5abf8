Imports SiMonTypeDefinitions
Imports PelnoVia
Imports Newtonsoft.Json.Linq
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports WebSocketsServer
Partial Public MustInherit Class SQLDBHandlingBase


 ''' <summary>
 ''' Builds the compressed configuration answer. The optional "version" field of the request selects
 ''' the branch. The three branches that fill the answer use the same keys in the same order and
 ''' differ only in the second argument passed to LoadBilder. Each entry is built by calling its
 ''' loader, serializing the result and compressing that string, so a client must decompress and
 ''' then deserialize each value.
 ''' </summary>
 Private Sub RequestInitConfigComp(ByVal messageArgs As WebsocketMessageArgs)

            ' Receives the raw "version" token if the request has one and stays Nothing otherwise.
            Dim tmp As JToken = Nothing
            Dim incomingVersion As Long
            If messageArgs.MyData.TryGetValue("version", tmp) Then
                ' CInt converts the JSON token to an Integer, which is then widened into the Long
                ' variable.
                incomingVersion = CInt(tmp)
                ' Clamps any version above 1 down to 1. A client that sends version 5, for
                ' example, gets the version 1 payload and is told version 1 in the answer.
                If incomingVersion > 1 Then incomingVersion = 1

                ' After the clamp only 1 or values at or below 0 remain. A 1 goes to Case 1, -1
                ' goes to its own empty case, and 0 or any other negative number goes to Case
                ' Else.
                Select Case incomingVersion
                    Case 1
                        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
                        messageArgs.MyAnswer.Add("schemaxaml", Me.CompressString(Me.Serialize(LoadSchemataXAML(False, False))))
                        messageArgs.MyAnswer.Add("schemahtml", Me.CompressString(Me.Serialize(LoadWWWSchemata(False))))
                        ' Version 1 clients get the pictures loaded with False as the second
                        ' LoadBilder argument. This is the only entry in which Case 1 differs from
                        ' the other two filling paths.
                        messageArgs.MyAnswer.Add("bilder", Me.CompressString(Me.Serialize(LoadBilder(False, False))))
                        messageArgs.MyAnswer.Add("regeln", Me.CompressString(Me.Serialize(LoadRegeln(True))))
                        messageArgs.MyAnswer.Add("meldungen", Me.CompressString(Me.Serialize(LoadMeldungen(False))))
                        messageArgs.MyAnswer.Add("formeln", Me.CompressString(Me.Serialize(LoadFormeln(False))))
                        ' Data points come from the current contents of _newDataConfigCache,
                        ' copied into a new ObservableCollection. The serialized list therefore
                        ' shows the cache as it is at this moment instead of a fresh load.
                        messageArgs.MyAnswer.Add("datenpunkte", Me.CompressString(Me.Serialize(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values))))
                        messageArgs.MyAnswer.Add("benutzer", Me.CompressString(Me.Serialize(LoadUser(False))))
                        messageArgs.MyAnswer.Add("exports", Me.CompressString(Me.Serialize(LoadExports())))
                        messageArgs.MyAnswer.Add("macros", Me.CompressString(Me.Serialize(LoadMacros(False))))
                        messageArgs.MyAnswer.Add("macrovorlagen", Me.CompressString(Me.Serialize(LoadMacroVorlagen())))
                        messageArgs.MyAnswer.Add("email", Me.CompressString(Me.Serialize(LoadAllMailing())))
                        messageArgs.MyAnswer.Add("eingangsfilter", Me.CompressString(Me.Serialize(LoadFilterIN())))
                        messageArgs.MyAnswer.Add("ini", Me.CompressString(Me.Serialize(LoadXNSystem(DBConnectionType.ConfigConnection))))
                        messageArgs.MyAnswer.Add("configcgidata", Me.CompressString(Me.Serialize(readConfigCMICGIDATAfromDB())))
                        messageArgs.MyAnswer.Add("configcginet", Me.CompressString(Me.Serialize(readConfigCMICGINETfromDB())))
                        messageArgs.MyAnswer.Add("configudpread", Me.CompressString(Me.Serialize(readConfigUDPCMIREADfromDB())))
                        messageArgs.MyAnswer.Add("configudpwrite", Me.CompressString(Me.Serialize(readConfigUDPCMIWRITEfromDB())))
                        messageArgs.MyAnswer.Add("basicudp", Me.CompressString(Me.Serialize(LoadBasicUDP())))
                        messageArgs.MyAnswer.Add("configknxnet", Me.CompressString(Me.Serialize(readConfigKNXNETfromDB(False))))
                        messageArgs.MyAnswer.Add("configknxw", Me.CompressString(Me.Serialize(readConfigKNXwfromDB())))
                        messageArgs.MyAnswer.Add("configknxr", Me.CompressString(Me.Serialize(readConfigKNXrfromDB())))
                        messageArgs.MyAnswer.Add("configbacnett", Me.CompressString(Me.Serialize(readConfigBACnetTransportfromDB())))
                        messageArgs.MyAnswer.Add("configbacnetp", Me.CompressString(Me.Serialize(readConfigBACnetPropfromDB(False))))
                        messageArgs.MyAnswer.Add("configbacnetserverp", Me.CompressString(Me.Serialize(readConfigBACnetServerPropfromDB())))
                        messageArgs.MyAnswer.Add("configmodbusm", Me.CompressString(Me.Serialize(readConfigModBusMaster(False))))
                        messageArgs.MyAnswer.Add("configapiclasses", Me.CompressString(Me.Serialize(readConfigApiClassFromDB())))
                        messageArgs.MyAnswer.Add("configapimethods", Me.CompressString(Me.Serialize(readConfigApiMethodFromDB())))

                    ' Version -1 loads nothing. The answer then holds only the "version" entry
                    ' added after the Select and does not even contain the "m" key.
                    Case -1

                    ' Version 0 and negative versions other than -1 get the same payload as Case
                    ' 1, except that LoadBilder receives True as its second argument.
                    Case Else
                        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
                        messageArgs.MyAnswer.Add("schemaxaml", Me.CompressString(Me.Serialize(LoadSchemataXAML(False, False))))
                        messageArgs.MyAnswer.Add("schemahtml", Me.CompressString(Me.Serialize(LoadWWWSchemata(False))))
                        ' This True is the only difference from the Case 1 payload; the no-version
                        ' path below uses the same value.
                        messageArgs.MyAnswer.Add("bilder", Me.CompressString(Me.Serialize(LoadBilder(False, True))))
                        messageArgs.MyAnswer.Add("regeln", Me.CompressString(Me.Serialize(LoadRegeln(True))))
                        messageArgs.MyAnswer.Add("meldungen", Me.CompressString(Me.Serialize(LoadMeldungen(False))))
                        messageArgs.MyAnswer.Add("formeln", Me.CompressString(Me.Serialize(LoadFormeln(False))))
                        messageArgs.MyAnswer.Add("datenpunkte", Me.CompressString(Me.Serialize(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values))))
                        messageArgs.MyAnswer.Add("benutzer", Me.CompressString(Me.Serialize(LoadUser(False))))
                        messageArgs.MyAnswer.Add("exports", Me.CompressString(Me.Serialize(LoadExports())))
                        messageArgs.MyAnswer.Add("macros", Me.CompressString(Me.Serialize(LoadMacros(False))))
                        messageArgs.MyAnswer.Add("macrovorlagen", Me.CompressString(Me.Serialize(LoadMacroVorlagen())))
                        messageArgs.MyAnswer.Add("email", Me.CompressString(Me.Serialize(LoadAllMailing())))
                        messageArgs.MyAnswer.Add("eingangsfilter", Me.CompressString(Me.Serialize(LoadFilterIN())))
                        messageArgs.MyAnswer.Add("ini", Me.CompressString(Me.Serialize(LoadXNSystem(DBConnectionType.ConfigConnection))))
                        messageArgs.MyAnswer.Add("configcgidata", Me.CompressString(Me.Serialize(readConfigCMICGIDATAfromDB())))
                        messageArgs.MyAnswer.Add("configcginet", Me.CompressString(Me.Serialize(readConfigCMICGINETfromDB())))
                        messageArgs.MyAnswer.Add("configudpread", Me.CompressString(Me.Serialize(readConfigUDPCMIREADfromDB())))
                        messageArgs.MyAnswer.Add("configudpwrite", Me.CompressString(Me.Serialize(readConfigUDPCMIWRITEfromDB())))
                        messageArgs.MyAnswer.Add("basicudp", Me.CompressString(Me.Serialize(LoadBasicUDP())))
                        messageArgs.MyAnswer.Add("configknxnet", Me.CompressString(Me.Serialize(readConfigKNXNETfromDB(False))))
                        messageArgs.MyAnswer.Add("configknxw", Me.CompressString(Me.Serialize(readConfigKNXwfromDB())))
                        messageArgs.MyAnswer.Add("configknxr", Me.CompressString(Me.Serialize(readConfigKNXrfromDB())))
                        messageArgs.MyAnswer.Add("configbacnett", Me.CompressString(Me.Serialize(readConfigBACnetTransportfromDB())))
                        messageArgs.MyAnswer.Add("configbacnetp", Me.CompressString(Me.Serialize(readConfigBACnetPropfromDB(False))))
                        messageArgs.MyAnswer.Add("configbacnetserverp", Me.CompressString(Me.Serialize(readConfigBACnetServerPropfromDB())))
                        messageArgs.MyAnswer.Add("configmodbusm", Me.CompressString(Me.Serialize(readConfigModBusMaster(False))))
                        messageArgs.MyAnswer.Add("configapiclasses", Me.CompressString(Me.Serialize(readConfigApiClassFromDB())))
                        messageArgs.MyAnswer.Add("configapimethods", Me.CompressString(Me.Serialize(readConfigApiMethodFromDB())))
                End Select

                ' Echoes the effective version after clamping, so a request with version 3 is
                ' answered with version 1 and a request with -1 gets -1. This key is only added
                ' when the request contained a version.
                messageArgs.MyAnswer.Add("version", incomingVersion)
            Else
                ' Requests without a version field get the same payload as Case Else, with
                ' pictures loaded with True, but their answer has no "version" key.
                messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
                messageArgs.MyAnswer.Add("schemaxaml", Me.CompressString(Me.Serialize(LoadSchemataXAML(False, False))))
                messageArgs.MyAnswer.Add("schemahtml", Me.CompressString(Me.Serialize(LoadWWWSchemata(False))))
                messageArgs.MyAnswer.Add("bilder", Me.CompressString(Me.Serialize(LoadBilder(False, True))))
                messageArgs.MyAnswer.Add("regeln", Me.CompressString(Me.Serialize(LoadRegeln(True))))
                messageArgs.MyAnswer.Add("meldungen", Me.CompressString(Me.Serialize(LoadMeldungen(False))))
                messageArgs.MyAnswer.Add("formeln", Me.CompressString(Me.Serialize(LoadFormeln(False))))
                ' Same cache snapshot as in the versioned branches, taken at the time this line
                ' runs.
                messageArgs.MyAnswer.Add("datenpunkte", Me.CompressString(Me.Serialize(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values))))
                messageArgs.MyAnswer.Add("benutzer", Me.CompressString(Me.Serialize(LoadUser(False))))
                messageArgs.MyAnswer.Add("exports", Me.CompressString(Me.Serialize(LoadExports())))
                messageArgs.MyAnswer.Add("macros", Me.CompressString(Me.Serialize(LoadMacros(False))))
                messageArgs.MyAnswer.Add("macrovorlagen", Me.CompressString(Me.Serialize(LoadMacroVorlagen())))
                messageArgs.MyAnswer.Add("email", Me.CompressString(Me.Serialize(LoadAllMailing())))
                messageArgs.MyAnswer.Add("eingangsfilter", Me.CompressString(Me.Serialize(LoadFilterIN())))
                messageArgs.MyAnswer.Add("ini", Me.CompressString(Me.Serialize(LoadXNSystem(DBConnectionType.ConfigConnection))))
                messageArgs.MyAnswer.Add("configcgidata", Me.CompressString(Me.Serialize(readConfigCMICGIDATAfromDB())))
                messageArgs.MyAnswer.Add("configcginet", Me.CompressString(Me.Serialize(readConfigCMICGINETfromDB())))
                messageArgs.MyAnswer.Add("configudpread", Me.CompressString(Me.Serialize(readConfigUDPCMIREADfromDB())))
                messageArgs.MyAnswer.Add("configudpwrite", Me.CompressString(Me.Serialize(readConfigUDPCMIWRITEfromDB())))
                messageArgs.MyAnswer.Add("basicudp", Me.CompressString(Me.Serialize(LoadBasicUDP())))
                messageArgs.MyAnswer.Add("configknxnet", Me.CompressString(Me.Serialize(readConfigKNXNETfromDB(False))))
                messageArgs.MyAnswer.Add("configknxw", Me.CompressString(Me.Serialize(readConfigKNXwfromDB())))
                messageArgs.MyAnswer.Add("configknxr", Me.CompressString(Me.Serialize(readConfigKNXrfromDB())))
                messageArgs.MyAnswer.Add("configbacnett", Me.CompressString(Me.Serialize(readConfigBACnetTransportfromDB())))
                messageArgs.MyAnswer.Add("configbacnetp", Me.CompressString(Me.Serialize(readConfigBACnetPropfromDB(False))))
                messageArgs.MyAnswer.Add("configbacnetserverp", Me.CompressString(Me.Serialize(readConfigBACnetServerPropfromDB())))
                messageArgs.MyAnswer.Add("configmodbusm", Me.CompressString(Me.Serialize(readConfigModBusMaster(False))))
                messageArgs.MyAnswer.Add("configapiclasses", Me.CompressString(Me.Serialize(readConfigApiClassFromDB())))
                messageArgs.MyAnswer.Add("configapimethods", Me.CompressString(Me.Serialize(readConfigApiMethodFromDB())))
            End If

        End Sub

        ''' <summary>
        ''' Builds the uncompressed configuration answer. Each loader result is only serialized, and
        ''' the request is not checked for a version. It fills the same keys in the same order as
        ''' the compressed handler up to "configmodbusm", but leaves out "configapiclasses" and
        ''' "configapimethods".
        ''' </summary>
        Private Sub RequestInitConfig(ByVal messageArgs As WebsocketMessageArgs)

            messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
            messageArgs.MyAnswer.Add("schemaxaml", Me.Serialize(LoadSchemataXAML(False, False)))
            messageArgs.MyAnswer.Add("schemahtml", Me.Serialize(LoadWWWSchemata(False)))
            ' Pictures are loaded with the same arguments as in the compressed handler's Case Else
            ' and no-version paths, so the two handlers can be compared entry by entry apart from
            ' compression.
            messageArgs.MyAnswer.Add("bilder", Me.Serialize(LoadBilder(False, True)))
            messageArgs.MyAnswer.Add("regeln", Me.Serialize(LoadRegeln(True)))
            messageArgs.MyAnswer.Add("meldungen", Me.Serialize(LoadMeldungen(False)))
            messageArgs.MyAnswer.Add("formeln", Me.Serialize(LoadFormeln(False)))
            ' The data point list is again a copy of the _newDataConfigCache values taken when
            ' this line runs, and it is not compressed here.
            messageArgs.MyAnswer.Add("datenpunkte", Me.Serialize(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values)))
            messageArgs.MyAnswer.Add("benutzer", Me.Serialize(LoadUser(False)))
            messageArgs.MyAnswer.Add("exports", Me.Serialize(LoadExports()))
            messageArgs.MyAnswer.Add("macros", Me.Serialize(LoadMacros(False)))
            messageArgs.MyAnswer.Add("macrovorlagen", Me.Serialize(LoadMacroVorlagen()))
            messageArgs.MyAnswer.Add("email", Me.Serialize(LoadAllMailing()))
            messageArgs.MyAnswer.Add("eingangsfilter", Me.Serialize(LoadFilterIN()))
            ' System settings are read through DBConnectionType.ConfigConnection, the same
            ' connection type the compressed handler uses for its "ini" entry.
            messageArgs.MyAnswer.Add("ini", Me.Serialize(LoadXNSystem(DBConnectionType.ConfigConnection)))
            messageArgs.MyAnswer.Add("configcgidata", Me.Serialize(readConfigCMICGIDATAfromDB()))
            messageArgs.MyAnswer.Add("configcginet", Me.Serialize(readConfigCMICGINETfromDB()))
            messageArgs.MyAnswer.Add("configudpread", Me.Serialize(readConfigUDPCMIREADfromDB()))
            messageArgs.MyAnswer.Add("configudpwrite", Me.Serialize(readConfigUDPCMIWRITEfromDB()))
            messageArgs.MyAnswer.Add("basicudp", Me.Serialize(LoadBasicUDP()))
            messageArgs.MyAnswer.Add("configknxnet", Me.Serialize(readConfigKNXNETfromDB(False)))
            messageArgs.MyAnswer.Add("configknxw", Me.Serialize(readConfigKNXwfromDB()))
            messageArgs.MyAnswer.Add("configknxr", Me.Serialize(readConfigKNXrfromDB()))
            messageArgs.MyAnswer.Add("configbacnett", Me.Serialize(readConfigBACnetTransportfromDB()))
            messageArgs.MyAnswer.Add("configbacnetp", Me.Serialize(readConfigBACnetPropfromDB(False)))
            messageArgs.MyAnswer.Add("configbacnetserverp", Me.Serialize(readConfigBACnetServerPropfromDB()))
            ' This is the last entry of this answer. The API class and method configuration is
            ' only sent by RequestInitConfigComp, so a client that needs those keys must use the
            ' compressed request.
            messageArgs.MyAnswer.Add("configmodbusm", Me.Serialize(readConfigModBusMaster(False)))
    End Sub

End Class
