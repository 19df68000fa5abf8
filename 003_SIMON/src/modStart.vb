Imports System.Globalization
Imports System.Threading
Imports PelnoVia
Imports WebSockets.Server

''' <summary>
''' Start des SiMon-Servers: liest die DB-ini, baut den Datenbank-Handler (legt das Schema an bzw.
''' aktualisiert es, lädt die Caches, startet den DB-Stack) und startet den Websocket-Server, mit
''' Router-Einstellungen auch die Verbindung zum Router. Läuft bis Ctrl+C oder bis zum Ende der
''' Standardeingabe, dann werden Server und Verbindungen geschlossen.
'''
'''   dotnet SIMON.dll DB-INI [ADDRESS] [PORT]
'''
''' Settings (an argument wins over its environment variable):
'''   DB-INI   1st argument: the DB ini (DBTYPE, DBSERVERC/H, DBC/DBH, DBUserC/H, DBPassC/H), sample simon-db.ini
'''   ADDRESS  2nd argument or SIMON_ADDRESS: address the websocket server listens on (default 127.0.0.1)
'''   PORT     3rd argument or SIMON_PORT: its port (default 8080); the channel is /simon
'''   SIMON_ROUTER_ADDRESS    router to link to as host (channel /router); without it no router link is made
'''   SIMON_ROUTER_PORT       the router's port (default 80)
'''   SIMON_NETWORK           the network name this host is known by at the router
'''   SIMON_ALLOWED_NETWORKS  the networks allowed to reach this host through the router (default *)
''' Der Server beantwortet Exporte (requestexportbyname, requestexportcomp), lädt auf reloadhost
''' seine Caches neu und startet auf dorestart mit denselben Einstellungen neu.
''' </summary>
Public Module modStart

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: SIMON DB-INI [ADDRESS] [PORT]")
            Return 2
        End If
        Try
            Dim setting = Function(name As String, fallback As String) If(Environment.GetEnvironmentVariable(name), fallback)
            Dim ini As clsIniOutput = New IniRegexParser().ParseIni(args(0), False)
            StartServer(ini, If(args.Length > 1, args(1), setting("SIMON_ADDRESS", "127.0.0.1")),
                        CInt(If(args.Length > 2, args(2), setting("SIMON_PORT", "8080"))),
                        setting("SIMON_ROUTER_ADDRESS", ""), CInt(setting("SIMON_ROUTER_PORT", "80")),
                        setting("SIMON_NETWORK", ""), setting("SIMON_ALLOWED_NETWORKS", "*"))

            ' Läuft bis Ctrl+C oder bis die Standardeingabe endet.
            Dim stopped As New ManualResetEventSlim
            AddHandler Console.CancelKeyPress, Sub(sender, e)
                                                   e.Cancel = True
                                                   stopped.Set()
                                               End Sub
            Dim inputReader As New Thread(Sub()
                                              Do While Console.ReadLine() IsNot Nothing : Loop
                                              stopped.Set()
                                          End Sub) With {.IsBackground = True}
            inputReader.Start()
            stopped.Wait()

            Server.StopWebsocket()
            LogInfo("SiMon server stopped", False)
            Return 0
        Catch ex As Exception
            LogError(ex, False)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' The running server; StartServer sets it, so after a restart it is the new one.
    ''' </summary>
    Public Property Server As SQLDBHandlingBase

    ''' <summary>
    ''' The start Main runs, without its wait: sets the websocket culture, routes the log through
    ''' modLogWrapperDLL (lines go to the console and the log file, and as "configlog" to the
    ''' connected clients), builds the handler for ini with DBGenService.GetDB and starts its
    ''' websocket side (see SQLDBHandlingBase.StartWebsocket). It answers the handler's export
    ''' requests, reloads its caches on a reload request and, on a restart request, stops it and
    ''' starts a new one with the same arguments. StopWebsocket on Server ends it.
    ''' </summary>
    Public Function StartServer(ini As clsIniOutput, address As String, port As Integer, Optional routerAddress As String = "", Optional routerPort As Integer = 80, Optional networkName As String = "", Optional allowedNetworks As String = "*") As SQLDBHandlingBase
        ' The handlers read and write values and times in the current culture, while the clients
        ' send and read them in the websocket culture (de-DE).
        CultureInfo.DefaultThreadCurrentCulture = _WebsocketCulture
        Dim db As SQLDBHandlingBase = Nothing
        InitialiseLogger(Sub(line) db.SendWebsocketToAll("configlog", line, "d"), Function() db?._MyWebServer IsNot Nothing)
        db = DBGenService.GetDB(ini)
        AddHandler db.ExportByNameRequested, Sub(name As String, ByRef socket As SimonWebSocketService, callbackID As String) SendExport(db, db.LoadExports().FirstOrDefault(Function(x) x.sName = name), socket, callbackID)
        AddHandler db.ExportRequested, Sub(export As clsExport, ByRef socket As SimonWebSocketService, callbackID As String) SendExport(db, export, socket, callbackID)
        AddHandler db.ReloadHostRequested, Sub(sender, e) db.LoadCaches()
        ' A new thread, so the request that asked for the restart is done before its connection closes.
        AddHandler db.RestartHostRequested, Sub(sender, e) Task.Run(Sub()
                                                                         db.StopWebsocket()
                                                                         StartServer(ini, address, port, routerAddress, routerPort, networkName, allowedNetworks)
                                                                     End Sub)
        db.StartWebsocket(address, port, routerAddress, routerPort, networkName, allowedNetworks)
        LogInfo($"SiMon server on ws://{address}:{port}/simon, DB version {db.DBVersion}" & If(String.IsNullOrWhiteSpace(routerAddress), "", $", router ws://{routerAddress}:{routerPort}/router as {networkName}"), False)
        Server = db
        Return db
    End Function

    ''' <summary>
    ''' Answers an export request with "exportanswercomp": the CSV of the export's data points between
    ''' von and bis, one file for all with singleFile, else one per data point, each Base64, joined by
    ''' "|simonsplit|" with the extension last, compressed. No export, no known data point or a von or
    ''' bis that is no date answers "nothing". The events hand over a viewer's own connection to this
    ''' server only: a request through the router or a punch-through link stops at the handler's cast
    ''' to SimonWebSocketService (SQLDBHandlingBase.DataRequests.vb) and gets no answer.
    ''' </summary>
    Private Sub SendExport(db As SQLDBHandlingBase, export As clsExport, answerSocket As SimonWebSocketService, callbackID As String)
        Dim answer As String = "nothing"
        Try
            Dim von, bis As Date
            Dim ids As New List(Of Long)
            For Each target In If(export?.TargetDataKonfigs, New ObjectModel.ObservableCollection(Of clsExportDataKonfigs))
                Dim dk As clsDataKonfig = Nothing
                If target.sName IsNot Nothing AndAlso db._newDataConfigCache.TryGetValue(target.sName, dk) Then ids.Add(dk.ID)
            Next
            If ids.Count > 0 AndAlso Date.TryParse(export.von, von) AndAlso Date.TryParse(export.bis, bis) Then
                Dim files As IEnumerable(Of String) = If(export.singleFile <> 0, {db.LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ids.ToArray(), von, bis)},
                                                         ids.Select(Function(id) db.LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(id, von, bis)))
                answer = String.Join("|simonsplit|", files.Select(Function(csv) Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(csv))).Append("csv"))
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        db.SendWebsocketToSingle("exportanswercomp", db.CompressString(answer), answerSocket, "value", callbackID)
    End Sub

End Module
