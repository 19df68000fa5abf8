Namespace Common

    ''' <summary>
    ''' Kind of program at the other end of a server connection. Unknown is member zero, so every
    ''' connection starts as Unknown until it is marked; RW_PortClient marks a redundancy host.
    ''' </summary>
    Public Enum enumSimonTyp
        Unknown
        RW_PortClient
    End Enum

    ''' <summary>
    ''' Close codes of RFC 6455, section 7.4.1.
    ''' </summary>
    Public Enum WebSocketCloseCode
        Normal = 1000
        GoingAway = 1001
    End Enum

End Namespace
