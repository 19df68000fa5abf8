' Abstracts one websocket connection: connecting, sending method-based or raw messages, closing on
' purpose, and reporting connection state. Incoming data arrives both as raw text frames and as
' parsed JObject payloads. Connection changes are reported twice, as a Boolean through
' ConnectionStateChanged and as an enumConnectionInformation value through
' ConnectionInformationAsEnumChanged.
Imports Newtonsoft.Json.Linq
Imports WebSockets.Common
Imports WebSockets.Events
Public Interface IWebsocket

    ''' <summary>
    ''' Tries to connect the websocket. Handles manually closing the websocket, if necessary.
    ''' </summary>
    Sub InitConnection()

    ''' <summary>
    ''' Builds one message from a method name plus optional value, callback id and extra key-value
    ''' parameters; nameforvalue sets the key that value goes under, "value" by default.
    ''' </summary>
    Function SendWebSocket(method As String,
                           Optional value As String = "",
                           Optional callbackid As String = "",
                           Optional nameforvalue As String = "value",
                           Optional parameterKeyValues As Dictionary(Of String, String) = Nothing) As String

    ''' <summary>
    ''' With alreadyEncrypted left False, input is passed as not yet encrypted.
    ''' </summary>
    Sub Send(input As String, Optional alreadyEncrypted As Boolean = False)
    Function GetActiveClient() As WebSocketBase
    Sub ManuallyClose()

    Property ConnectionInformationEnumValue As enumConnectionInformation
    Property ConnectionUsable() As Boolean
    Property WasManuallyKilled As Boolean
    Property LastReceivedPing As Double
    Event TextReceived(ByVal sender As Object, ByVal e As TextFrameEventArgs)
    Event JObjectReceived(sender As Object, e As JObject)
    Event ConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation)

    Event ConnectionStateChanged(sender As Object, isConnected As Boolean)


End Interface

''' <summary>
''' Distinguishes a first initialisation from a local re-init and a local reconnect; unknown is the
''' default value.
''' </summary>
Public Enum enumWSState
    unknown
    firstinit
    reinitlocal
    reconnectlocal
End Enum
