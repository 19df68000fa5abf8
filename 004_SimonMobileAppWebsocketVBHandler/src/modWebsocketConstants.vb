''' <summary>
''' Short JSON keys for the callback id, method, data and client id in messages.
''' </summary>
Public Module modWebsocketConstants
    Public Const ID_CALLBACKID As String = "c_id"
    Public Const ID_METHOD As String = "m"
    Public Const ID_DATA As String = "d"
    Public Const ID_CLIENTID As String = "clientID"
End Module
