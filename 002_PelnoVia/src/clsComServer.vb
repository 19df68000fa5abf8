' Holds the enumerations shared by the messaging classes: message kind, error sub-kind, device
' online state and message processing state. clsCom_Devices and clsCom_Interface type their
' properties with these enums.
Option Strict On
Option Explicit On
Option Infer On

Public Class clsComServer

    Public Enum MSGTYPE
        MSGTYPE_UNKNOWN
        MSGTYPE_ERROR
        MSGTYPE_STATISTIC
        MSGTYPE_USERMESSAGE
        MSGTYPE_ALIVE
    End Enum

    Public Enum MSGSUBTYPE
        MSGTYPE_ERROR_REPORT
        MSGTYPE_ERROR_CLEARED
        MSGTYPE_ERROR_ALLCLEARED
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so a field of this type left at its default of 0 matches neither
    ''' member.
    ''' </summary>
    Public Enum DEV_ENABLED
        DEV_ONLINE = 1      '--- Gerät ist online
        DEV_OFFLINE = 2     '--- Gerät ist offline
    End Enum

    Public Enum MSGSTATE
        MSGSTATE_WAITING
        MSGSTATE_RETRY
        MSGSTATE_PROCESSING
        MSGSTATE_ERROR
        MSGSTATE_ACK
        MSGSTATE_IGNORED
        MSGSTATE_CLEARED
    End Enum



End Class
