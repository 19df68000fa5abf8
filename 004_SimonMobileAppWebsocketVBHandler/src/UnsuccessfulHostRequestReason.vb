''' <summary>
''' Reasons a host request can fail; Unknown is the default value.
''' </summary>
Public Enum UnsuccessfulHostRequestReason
    Unknown
    ProfileNotFound
    InvalidPassword
    SocketWasNull
    CouldNotConnectSocket
    CouldNotLogin
    NoPayload
    Timeout
    Cancelled
End Enum
