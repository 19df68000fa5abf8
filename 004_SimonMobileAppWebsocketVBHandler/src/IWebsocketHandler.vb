Imports PelnoVia

''' <summary>
''' Contract for handlers that expose a socket and can be cleaned up.
''' </summary>
Public Interface IWebsocketHandler
    ''' <summary>
    ''' Websocket object
    ''' </summary>
    ReadOnly Property Socket As IWebsocket
    ''' <summary>
    ''' Cleans up. Unsubscribes from all events, sets stuff to Nothing, etc.
    ''' </summary>
    Sub CleanUp()
End Interface
