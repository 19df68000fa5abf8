Imports PelnoVia
Imports Newtonsoft.Json.Linq


''' <summary>
''' object to transfer the data request to the db wrapper DLL
''' </summary>
''' <remarks></remarks>
Public Class HistoryValueRequestArgs

    ''' <summary>
    ''' datakonfig
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly DK As clsDataKonfig
    ''' <summary>
    ''' requested start
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly VonDatum As Date
    ''' <summary>
    ''' reqquested end
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly BisDatum As Date
    ''' <summary>
    ''' relay to the info to the router
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly WasRouter As Boolean
    ''' <summary>
    ''' stores the original request packet
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly AnswerPacket As JObject
    ''' <summary>
    ''' links to the object who is waiting for the reply
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly AnswerReceiverObject As Object 'this is bad programming, maybe later we can use interfaces

    ''' <summary>
    ''' stores the reply CSV words
    ''' </summary>
    ''' <remarks></remarks>
    Public Values As String


    ''' <summary>
    ''' wrapper to create a request from the router
    ''' </summary>
    ''' <param name="_dk"></param>
    ''' <param name="_vonDatum"></param>
    ''' <param name="_bisDatum"></param>
    ''' <param name="_answerPacket"></param>
    ''' <param name="_answerReceiverObject"></param>
    ''' <remarks></remarks>
    Sub New(ByVal _dk As clsDataKonfig, ByVal _vonDatum As Date, ByVal _bisDatum As Date, ByVal _answerPacket As JObject, ByVal _answerReceiverObject As Simon_MobileAppWebsocketVBHandler.clsWSClientHostRouter)
        ' Values is not set by this constructor and stays Nothing until assigned.
        DK = _dk
        VonDatum = _vonDatum
        BisDatum = _bisDatum
        ' WasRouter is set to True only here, so it tells a reader that AnswerReceiverObject holds
        ' a clsWSClientHostRouter.
        WasRouter = True
        AnswerPacket = _answerPacket
        ' The receiver is stored as Object, so any code using it must cast it back to the type
        ' that WasRouter indicates.
        AnswerReceiverObject = _answerReceiverObject
    End Sub

    ''' <summary>
    ''' wrapper to create a request from a standard client 
    ''' </summary>
    ''' <param name="_dk"></param>
    ''' <param name="_vonDatum"></param>
    ''' <param name="_bisDatum"></param>
    ''' <param name="_answerPacket"></param>
    ''' <param name="_answerReceiverObject"></param>
    ''' <remarks></remarks>
    Sub New(ByVal _dk As clsDataKonfig, ByVal _vonDatum As Date, ByVal _bisDatum As Date, ByVal _answerPacket As JObject, ByVal _answerReceiverObject As WebSockets.Server.SimonWebSocketService)
        DK = _dk
        VonDatum = _vonDatum
        BisDatum = _bisDatum
        ' False marks AnswerReceiverObject as a SimonWebSocketService, the only other receiver
        ' type accepted.
        WasRouter = False
        AnswerPacket = _answerPacket
        AnswerReceiverObject = _answerReceiverObject
    End Sub
End Class
