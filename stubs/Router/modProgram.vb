' Stand-in for the remote-access router server, which is not part of this code.
Imports SiMon_Logging
Imports WebSockets.Common

''' <summary>
''' Command line: SimonRouter &lt;port&gt;. Listens on ws://127.0.0.1:&lt;port&gt;/router until the process is ended.
''' </summary>
Module modProgram

    Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length < 1 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: SimonRouter <port>")
            Return 2
        End If
        Dim logger As New WebSocketLogger(New clsMainLogger(True, False, "SimonRouter", clsMainLogger.LoggerPlatform.NET, True))
        Dim router As New clsRouter(port, logger)
        router.Start()
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

End Module
