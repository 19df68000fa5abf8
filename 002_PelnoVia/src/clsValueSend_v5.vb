''' <summary>
''' Adds an integer array MigType to the v4 send record.
''' </summary>
<Serializable>
Public Class clsValueSend_v5
    Inherits clsValueSend_v4

    Public Property MigType() As Integer()

End Class
