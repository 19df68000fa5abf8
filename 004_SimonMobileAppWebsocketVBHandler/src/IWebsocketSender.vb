' Declares the higher-level requests sent over a websocket: typed or method-named requests, the
' init handshake, a login check, image binary requests and posting datakonfig values. The init
' request is awaited with a cancellation token, a time limit and optional progress, and its
' completion is also raised through InitRequestDone. Login and image requests run synchronously
' with a token and a waiting interval and return a Boolean.
Imports PelnoVia
Public Interface IWebsocketSender
    ''' <summary>
    ''' The typed overload returns nothing, while the method-name overload below returns a String.
    ''' </summary>
    Sub SendWebsocketRequest(request As clsCacheBase.WebsocketMessageType, Optional value As String = "", Optional callBackID As String = "", Optional nameForValue As String = "value", Optional paramKeyValues As Dictionary(Of String, String) = Nothing)

    Function SendWebsocketRequest(method As String, Optional value As String = "", Optional callbackid As String = "", Optional nameforvalue As String = "value", Optional paramKeyValues As Dictionary(Of String, String) = Nothing) As String

    Event InitRequestDone As EventHandler(Of clsWebsocketRequestArgs)
    ''' <summary>
    ''' Waiting time defaults to 100 seconds; progress may be Nothing.
    ''' </summary>
    Function SendInitRequestAndWaitForAnswerAsync(token As System.Threading.CancellationToken, Optional waitingTimeInSeconds As Integer = 100, Optional progress As IProgress(Of String) = Nothing) As Task(Of Boolean)

    ''' <summary>
    ''' Waiting interval defaults to 10, against 120 for image requests.
    ''' </summary>
    Function CheckLoginDataAndWaitForAnswer(username As String, password As String, token As System.Threading.CancellationToken, Optional waitingInterval As Integer = 10) As Boolean

    Function RequestImageBinariesAndWaitForAnswer(images As List(Of clsBilder), token As System.Threading.CancellationToken, Optional waitingInterval As Integer = 120, Optional progress As IProgress(Of String) = Nothing) As Boolean

    ''' <summary>
    ''' Four overloads select the datakonfig by its name string or by object and send a Double or
    ''' String value; timestamp defaults to empty.
    ''' </summary>
    Sub PostDKToWebsocket(datakonfigSname As String, value As Double, Optional timestamp As String = "")
    Sub PostDKToWebsocket(datakonfigSname As String, value As String, Optional timestamp As String = "")
    Sub PostDKToWebsocket(datakonfig As clsDataKonfig, value As Double, Optional timestamp As String = "")
    Sub PostDKToWebsocket(datakonfig As clsDataKonfig, value As String, Optional timestamp As String = "")

End Interface
