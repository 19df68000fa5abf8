''' <summary>
''' How a BACnet transport reaches its devices.
''' </summary>
Public Enum BACNetTransportType
    UDP
End Enum
