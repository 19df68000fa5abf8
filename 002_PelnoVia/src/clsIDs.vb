''' <summary>
''' Plain pair of Long values, ID and refID, without change notification.
''' </summary>
Public Class clsIDs
    Public Property ID As Long
    Public Property refID As Long
End Class
