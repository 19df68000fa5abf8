Namespace Gardena

    ''' <summary>
    ''' A data config value received from elsewhere, as the XML SendDK2WebsocketAsync reads from its
    ''' third argument: the config's name (a name starting with "@" carries a client ID after a
    ''' semicolon), the message to pass on, whether it came through the router, the sender and the
    ''' callback ID.
    ''' </summary>
    Public Class WebsocketArgs
        Public Property Name As String
        Public Property ValueString As String
        Public Property wasRouter As Boolean
        Public Property User As WebsocketUser
        Public Property callbackID As String
    End Class

    ''' <summary>
    ''' The user and client a received value is meant for; blank means everyone.
    ''' </summary>
    Public Class WebsocketUser
        Public Property UserID As String
        Public Property clientID As String
    End Class

End Namespace
