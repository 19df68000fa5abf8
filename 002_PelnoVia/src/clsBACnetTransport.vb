' Stores the transport settings of a BACnet connection under the name sname, which is also its
' identifier. The transport type, port and local IP are marked for shallow comparison and start as
' UDP, 47808 and empty text. sname itself is not marked.
Imports OneOf

Public Class clsBACnetTransport
    Implements IDevOpsChangeable(Of clsBACnetTransport)

    Private _sname As String
    Public Property sname() As String
        Get
            Return _sname
        End Get
        Set(ByVal Value As String)
            _sname = Value
        End Set
    End Property

    <ShallowEqualProperty(True)>
    Public Property TransportTyp As BACNetTransportType = BACNetTransportType.UDP

    ''' <summary>
    ''' 47808 is the standard BACnet/IP UDP port.
    ''' </summary>
    <ShallowEqualProperty(True)>
    Public Property port As Integer = 47808

    <ShallowEqualProperty(True)>
    Public Property localIP As String = ""

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsBACnetTransport).GetIdentifier
        Return sname
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsBACnetTransport).SetIdentifier
        ' A Nothing or empty argument leaves sname unchanged. Only the first value is used.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        sname = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsBACnetTransport) As OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsBACnetTransport).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsBACnetTransport).GetDevOpsSaveType
        Return DevOpsSaveType.BACNetTransport
    End Function
End Class
