Imports System.Xml
Imports System.Xml.Serialization

Namespace Common.Punchthrough

    ''' <summary>
    ''' The data of one TCP punch-through between a viewer and a host, passed along in "tcppunch"
    ''' messages as XML (Serialize/Deserialize, XmlSerializer):
    ''' step 1 the viewer's internal endpoint (New), step 2 the router adds the viewer's external one,
    ''' step 3 the host's internal endpoint and its router service ID (SetStep3), step 4 the router adds
    ''' the host's external one; then both sides connect to each other's external endpoint.
    ''' </summary>
    Public Class clsPunchThroughHelper

        Public Property NetworkName As String = ""
        ''' <summary>Identifies this punch-through in every step.</summary>
        Public Property ChannelSessionID As String = ""
        Public Property CurrentStep As Integer
        Public Property RouterIP As String = ""
        Public Property RouterPort As Integer
        Public Property ClientInternalIP As String = ""
        Public Property ClientInternalPort As Integer
        Public Property ClientExternalIP As String = ""
        Public Property ClientExternalPort As Integer
        Public Property HostServiceID As String = ""
        Public Property HostInternalIP As String = ""
        Public Property HostInternalPort As Integer
        Public Property HostExternalIP As String = ""
        Public Property HostExternalPort As Integer

        ''' <summary>For XmlSerializer.</summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Step 1 on the viewer: localEP and remoteEP are the two ends of its socket to the router.
        ''' </summary>
        Public Sub New(networkName As String, localEP As EndPoint, remoteEP As EndPoint)
            Me.NetworkName = networkName
            ChannelSessionID = Guid.NewGuid().ToString()
            CurrentStep = 1
            Dim localIP As IPEndPoint = ToIPv4(localEP)
            ClientInternalIP = localIP.Address.ToString()
            ClientInternalPort = localIP.Port
            Dim routerIPEndPoint As IPEndPoint = ToIPv4(remoteEP)
            RouterIP = routerIPEndPoint.Address.ToString()
            RouterPort = routerIPEndPoint.Port
        End Sub

        ''' <summary>
        ''' Step 3 on the host: serviceID is the ID the router gave the host's socket, localEP and
        ''' remoteEP are the two ends of that socket.
        ''' </summary>
        Public Sub SetStep3(serviceID As String, localEP As EndPoint, remoteEP As EndPoint)
            HostServiceID = serviceID
            Dim localIP As IPEndPoint = ToIPv4(localEP)
            HostInternalIP = localIP.Address.ToString()
            HostInternalPort = localIP.Port
            Dim routerIPEndPoint As IPEndPoint = ToIPv4(remoteEP)
            RouterIP = routerIPEndPoint.Address.ToString()
            RouterPort = routerIPEndPoint.Port
            CurrentStep = 3
        End Sub

        Private Shared Function ToIPv4(ep As EndPoint) As IPEndPoint
            Dim ipEP As IPEndPoint = DirectCast(ep, IPEndPoint)
            If ipEP.Address.IsIPv4MappedToIPv6 Then Return New IPEndPoint(ipEP.Address.MapToIPv4(), ipEP.Port)
            Return ipEP
        End Function

        Public Shared Function Serialize(helper As clsPunchThroughHelper) As String
            Dim serializer As New XmlSerializer(GetType(clsPunchThroughHelper))
            Using writer As New StringWriter()
                serializer.Serialize(writer, helper)
                Return writer.ToString()
            End Using
        End Function

        Public Shared Function Deserialize(Of T)(xml As String) As T
            Dim serializer As New XmlSerializer(GetType(T))
            Using reader As New StringReader(xml)
                Return CType(serializer.Deserialize(reader), T)
            End Using
        End Function

    End Class

End Namespace
