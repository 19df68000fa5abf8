''' <summary>
''' Groups the punch-through helper passed to the constructor with the init info and host client,
''' which are assigned later through their properties. User reads the active client from that host
''' client.
''' </summary>
Public Class clsActivePunchThrough
    Private _PunchThroughInfo As WebSockets.Common.Punchthrough.clsPunchThroughHelper
    Private _WSInitInfo As clsWSInitInfo
    Private _PunchClient As clsWSHostClient

    Property PunchThroughInfo As WebSockets.Common.Punchthrough.clsPunchThroughHelper
        Set(value As WebSockets.Common.Punchthrough.clsPunchThroughHelper)
            _PunchThroughInfo = value
        End Set
        Get
            Return _PunchThroughInfo
        End Get
    End Property
    Property WSInitInfo As clsWSInitInfo
        Set(value As clsWSInitInfo)
            _WSInitInfo = value
        End Set
        Get
            Return _WSInitInfo
        End Get
    End Property
    Property PunchClient As clsWSHostClient
        Set(value As clsWSHostClient)
            _PunchClient = value
        End Set
        Get
            Return _PunchClient
        End Get
    End Property

    ''' <summary>
    ''' The link the viewer uses on this punch-through (UserID and clientID); Nothing while there is
    ''' no punch client.
    ''' </summary>
    ReadOnly Property User As WebSockets.Common.WebSocketBase
        Get
            Return _PunchClient?.activeClient
        End Get
    End Property

    ''' <summary>
    ''' Only the helper is set here; WSInitInfo and PunchClient stay Nothing, so User returns
    ''' Nothing until a punch client is assigned.
    ''' </summary>
    Public Sub New(mPunchThroughInfo As WebSockets.Common.Punchthrough.clsPunchThroughHelper)
        Me.PunchThroughInfo = mPunchThroughInfo
    End Sub


End Class
