Imports System.Globalization
Imports System.Threading
Imports PelnoVia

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
            Dim db As SQLDBHandlingBase = StartServer(ini, If(args.Length > 1, args(1), setting("SIMON_ADDRESS", "127.0.0.1")),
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

            db.StopWebsocket()
            LogInfo("SiMon server stopped", False)
            Return 0
        Catch ex As Exception
            LogError(ex, False)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' The start Main runs, without its wait: sets the websocket culture, routes the log through
    ''' modLogWrapperDLL (lines go to the console and the log file, and as "configlog" to the
    ''' connected clients), builds the handler for ini with DBGenService.GetDB and starts its
    ''' websocket side (see SQLDBHandlingBase.StartWebsocket). StopWebsocket on the result ends it.
    ''' </summary>
    Public Function StartServer(ini As clsIniOutput, address As String, port As Integer, Optional routerAddress As String = "", Optional routerPort As Integer = 80, Optional networkName As String = "", Optional allowedNetworks As String = "*") As SQLDBHandlingBase
        ' The handlers read and write values and times in the current culture, while the clients
        ' send and read them in the websocket culture (de-DE).
        CultureInfo.DefaultThreadCurrentCulture = _WebsocketCulture
        Dim db As SQLDBHandlingBase = Nothing
        InitialiseLogger(Sub(line) db.SendWebsocketToAll("configlog", line, "d"), Function() db?._MyWebServer IsNot Nothing)
        db = DBGenService.GetDB(ini)
        db.StartWebsocket(address, port, routerAddress, routerPort, networkName, allowedNetworks)
        LogInfo($"SiMon server on ws://{address}:{port}/simon, DB version {db.DBVersion}" & If(String.IsNullOrWhiteSpace(routerAddress), "", $", router ws://{routerAddress}:{routerPort}/router as {networkName}"), False)
        Return db
    End Function

End Module
