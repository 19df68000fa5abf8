' Plain data record for one notification device, with its name, type, online state, call number,
' e-mail and reporting settings.
Option Strict On
Option Explicit On
Option Infer On

Public Class clsCom_Devices

    Public Property NAME As String
    Public Property COM_TYPE As Long
    ''' <summary>
    ''' Reads as 0 until assigned, which is neither DEV_ONLINE nor DEV_OFFLINE.
    ''' </summary>
    Public Property DEV_ENABLED As clsComServer.DEV_ENABLED
    Public Property CALLNR As String
    Public Property EMAIL As String
    Public Property USAGE As Long
    Public Property REPORT_ERR_CLEARED As Long

End Class
