' Plain data record for one message passed through the communication server. It carries error ids,
' the message kind, sub-kind and state from clsComServer's enums, the caller and object names,
' five free text fields and a toggle value.
Option Strict On
Option Explicit On
Option Infer On

Public Class clsCom_Interface
    Public Property Error_ID As Long
    Public Property Error_NR As Long
    Public Property Msg_TYPE As clsComServer.MSGTYPE
    Public Property Msg_CALLER As String
    Public Property Msg_STATE As clsComServer.MSGSTATE
    Public Property Msg_SUBTYPE As clsComServer.MSGSUBTYPE
    Public Property Msg_OBJECT As String
    Public Property Text1 As String
    Public Property Text2 As String
    Public Property Text3 As String
    Public Property Text4 As String
    Public Property Text5 As String
    Public Property TOGGLE As Long
End Class
