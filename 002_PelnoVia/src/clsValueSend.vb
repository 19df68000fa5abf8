''' <summary>
''' Serializable record of three short-named strings: w, d and r.
''' </summary>
<Serializable>
Public Class clsValueSend
    Public Property w As String
    Public Property d As String
    Public Property r As String
End Class
