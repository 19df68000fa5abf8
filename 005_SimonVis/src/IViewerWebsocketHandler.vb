' Extends the websocket handler contract with a connection-information query and events for
' connection changes (Boolean payload) and received host versions.
Imports Simon_MobileAppWebsocketVBHandler

Public Interface IViewerWebsocketHandler
    Inherits IWebsocketHandler
    Function GetConnectionInformation() As String
    Delegate Sub HostVersionReceivedEventHandler(hostVersion As String)
    Event WebsocketConnectionChanged As EventHandler(Of Boolean)
    Event HostVersionReceived As HostVersionReceivedEventHandler
End Interface
