' Connection states, each with a readable text in a System.ComponentModel Description attribute
' that can be read through reflection to show the status.
Imports System.ComponentModel


''' <summary>
''' Each connected route (router, local, peer-to-peer) has a matching trying-to-connect state.
''' </summary>
Public Enum enumConnectionInformation

    <Description("Unknown status")>
    wsConnInfo_unknown

    <Description("Disconnected")>
    wsConnInfo_disconnected

    <Description("Connected")>
    wsConnInfo_connected

    <Description("Connected via router")>
    wsConnInfo_connectedRouter

    <Description("Connected locally")>
    wsConnInfo_connectedLocal

    <Description("Connected peer-to-peer")>
    wsConnInfo_connectedPunchThrough

    <Description("Connection init")>
    wsConnInfo_inInit

    <Description("Trying to connect to router")>
    wsConnInfo_tryingToConnectToRouter

    <Description("Trying to connect locally")>
    wsConnInfo_tryingToConnectLocal

    <Description("Trying to connect peer-to-peer")>
    wsConnInfo_tryingToConnectPunchThrough

End Enum
