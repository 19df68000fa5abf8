' Answers websocket requests by filling each request's answer object. Each answer gets an "m" key
' that echoes the requested method, plus named payloads that are serialized configuration
' collections. Most handlers pass the serialized text through CompressString, while
' RequestViewerIni sends the same set uncompressed. Data point payloads copy the current values of
' the shared _newDataConfigCache into a new ObservableCollection at send time. The other payloads
' are loaded for each request through the Load and read helpers.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Net.Mail
Imports FirebirdSql.Data.FirebirdClient
Imports Newtonsoft.Json.Linq
Imports PelnoVia
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common
Imports Alarm_Protocoll

Partial Public MustInherit Class SQLDBHandlingBase

    ''' <summary>
    ''' Answers an app start-up request with only the compressed data point configuration.
    ''' </summary>
    Private Sub RequestAppIni(ByVal messageArgs As WebsocketMessageArgs)

        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        messageArgs.MyAnswer.Add("datenpunkte", CompressString(Serialize(Of ObservableCollection(Of clsDataKonfig))(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values))))

    End Sub

    ''' <summary>
    ''' For the S7 service start, it sends the data points and the S7 configuration list from
    ''' LoadS7, both compressed, under separate keys.
    ''' </summary>
    Private Sub S7ServiceInitialRequest(ByVal messageArgs As WebsocketMessageArgs)

        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        messageArgs.MyAnswer.Add("datenpunkte", CompressString(Serialize(Of ObservableCollection(Of clsDataKonfig))(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values))))
        messageArgs.MyAnswer.Add("s7", CompressString(Serialize(Of ObservableCollection(Of clsConfigS7Base))(LoadS7())))

    End Sub

    Private Sub RequestImageBinaries(ByVal messageArgs As WebsocketMessageArgs)
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)

        ' The "value" field holds image IDs joined by "|". Empty pieces are dropped, so "3|7||"
        ' gives the two IDs "3" and "7".
        Dim imageIDs As String() = messageArgs.MyData.GetValue("value").ToString.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        ' IDs are compared as strings against each image's ID.ToString(), so "07" does not match
        ' an ID of 7. Unknown IDs are ignored, so the "bilder" payload can be an empty list.
        Dim Bilder As List(Of clsBilder) = LoadBilder(False, True).Where(Function(c As clsBilder) imageIDs.Contains(c.ID.ToString())).ToList()

        messageArgs.MyAnswer.Add("bilder", CompressString(Serialize(Of List(Of clsBilder))(Bilder)))
    End Sub

    ''' <summary>
    ''' Builds the compressed viewer start-up payload, whose content depends on the optional
    ''' "version" field of the request.
    ''' </summary>
    Private Sub RequestViewerIniComp(ByVal messageArgs As WebsocketMessageArgs)
        Dim v As JToken = Nothing
        If messageArgs.MyData.TryGetValue("version", v) Then
            ' The token is converted with CInt and then widened to Long, so the version is limited
            ' to the Integer range before the comparisons below.
            Dim VersionNumber As Long = CInt(v)

            ' Any version above 1 is capped at 1. A client sending 5 is answered as version 1 and
            ' gets "version": 1 back.
            If VersionNumber > 1 Then
                VersionNumber = 1
            End If

            Select Case VersionNumber
                ' Version 1 differs from the other full branches only in loading images with
                ' LoadBilder(False, False) instead of LoadBilder(False, True).
                Case 1
                    messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
                    messageArgs.MyAnswer.Add("schemaxaml", CompressString(Serialize(Of ObservableCollection(Of clsSchemaXAML))(LoadSchemataXAML(False, False))))
                    messageArgs.MyAnswer.Add("benutzer", CompressString(Serialize(Of ObservableCollection(Of clsUser))(LoadUser(False))))
                    messageArgs.MyAnswer.Add("macros", CompressString(Serialize(Of ObservableCollection(Of clsMacro))(LoadMacros(False))))
                    messageArgs.MyAnswer.Add("macrovorlagen", CompressString(Serialize(Of ObservableCollection(Of clsMacroVorlage))(LoadMacroVorlagen())))
                    messageArgs.MyAnswer.Add("bilder", CompressString(Serialize(Of ObservableCollection(Of clsBilder))(LoadBilder(False, False))))
                    messageArgs.MyAnswer.Add("datenpunkte", CompressString(Serialize(Of ObservableCollection(Of clsDataKonfig))(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values))))
                    messageArgs.MyAnswer.Add("ini", CompressString(Serialize(Of ObservableCollection(Of clsXNSystem))(LoadXNSystem())))

                ' Version -1 adds no payload and no "m" key, so the answer carries only "version":
                ' -1.
                Case -1

                ' Reached for 0 and for negative values other than -1. For example, 0 gets the
                ' full set with LoadBilder(False, True) and "version": 0.
                Case Else
                    messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
                    messageArgs.MyAnswer.Add("schemaxaml", CompressString(Serialize(Of ObservableCollection(Of clsSchemaXAML))(LoadSchemataXAML(False, False))))
                    messageArgs.MyAnswer.Add("benutzer", CompressString(Serialize(Of ObservableCollection(Of clsUser))(LoadUser(False))))
                    messageArgs.MyAnswer.Add("macros", CompressString(Serialize(Of ObservableCollection(Of clsMacro))(LoadMacros(False))))
                    messageArgs.MyAnswer.Add("macrovorlagen", CompressString(Serialize(Of ObservableCollection(Of clsMacroVorlage))(LoadMacroVorlagen())))
                    messageArgs.MyAnswer.Add("bilder", CompressString(Serialize(Of ObservableCollection(Of clsBilder))(LoadBilder(False, True))))
                    messageArgs.MyAnswer.Add("datenpunkte", CompressString(Serialize(Of ObservableCollection(Of clsDataKonfig))(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values))))
                    messageArgs.MyAnswer.Add("ini", CompressString(Serialize(Of ObservableCollection(Of clsXNSystem))(LoadXNSystem())))

            End Select

            ' Echoes the possibly capped version number after every branch, including -1.
            messageArgs.MyAnswer.Add("version", VersionNumber)
        Else
            ' Without a "version" field, the answer has the same keys and loaders as the Case Else
            ' branch but carries no "version" key.
            messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
            messageArgs.MyAnswer.Add("schemaxaml", CompressString(Serialize(Of ObservableCollection(Of clsSchemaXAML))(LoadSchemataXAML(False, False))))
            messageArgs.MyAnswer.Add("benutzer", CompressString(Serialize(Of ObservableCollection(Of clsUser))(LoadUser(False))))
            messageArgs.MyAnswer.Add("macros", CompressString(Serialize(Of ObservableCollection(Of clsMacro))(LoadMacros(False))))
            messageArgs.MyAnswer.Add("macrovorlagen", CompressString(Serialize(Of ObservableCollection(Of clsMacroVorlage))(LoadMacroVorlagen())))
            messageArgs.MyAnswer.Add("bilder", CompressString(Serialize(Of ObservableCollection(Of clsBilder))(LoadBilder(False, True))))
            messageArgs.MyAnswer.Add("datenpunkte", CompressString(Serialize(Of ObservableCollection(Of clsDataKonfig))(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values))))
            messageArgs.MyAnswer.Add("ini", CompressString(Serialize(Of ObservableCollection(Of clsXNSystem))(LoadXNSystem())))
        End If


    End Sub


    ''' <summary>
    ''' Uses the same keys and loaders as the versionless compressed request, but each payload is
    ''' the plain serialized string without CompressString.
    ''' </summary>
    Private Sub RequestViewerIni(ByVal messageArgs As WebsocketMessageArgs)
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        messageArgs.MyAnswer.Add("schemaxaml", Serialize(Of ObservableCollection(Of clsSchemaXAML))(LoadSchemataXAML(False, False)))
        messageArgs.MyAnswer.Add("benutzer", Serialize(Of ObservableCollection(Of clsUser))(LoadUser(False)))
        messageArgs.MyAnswer.Add("macros", Serialize(Of ObservableCollection(Of clsMacro))(LoadMacros(False)))
        messageArgs.MyAnswer.Add("macrovorlagen", Serialize(Of ObservableCollection(Of clsMacroVorlage))(LoadMacroVorlagen()))
        messageArgs.MyAnswer.Add("bilder", Serialize(Of ObservableCollection(Of clsBilder))(LoadBilder(False, True)))
        messageArgs.MyAnswer.Add("datenpunkte", Serialize(Of ObservableCollection(Of clsDataKonfig))(New ObservableCollection(Of clsDataKonfig)(_newDataConfigCache.Values)))
        messageArgs.MyAnswer.Add("ini", Serialize(Of ObservableCollection(Of clsXNSystem))(LoadXNSystem()))
    End Sub

    ''' <summary>
    ''' Sends the API class and API method configuration read from the database, each compressed
    ''' under its own key.
    ''' </summary>
    Private Sub RequestAPIInitComp(ByVal messageArgs As WebsocketMessageArgs)
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        messageArgs.MyAnswer.Add("configapiclasses", CompressString(Serialize(Of ObservableCollection(Of clsConfigApiClass))(readConfigApiClassFromDB())))
        messageArgs.MyAnswer.Add("configapimethods", CompressString(Serialize(Of ObservableCollection(Of clsConfigApiMethod))(readConfigApiMethodFromDB())))
    End Sub

End Class
