''' <summary>
''' Which pair of endpoints a websocket links; unknown is the default.
''' </summary>
Public Enum WSConnectionType
    unknown
    clientRouter
    clientHost
    hostRouter
    hostclientRouter
    hostclientClient
End Enum
