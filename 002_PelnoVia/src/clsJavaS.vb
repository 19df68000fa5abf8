''' <summary>
''' Plain record of a Long ID and a Name, without change notification.
''' </summary>
Public Class clsJavaS
    Public Property ID As Long
    Public Property Name As String
End Class
