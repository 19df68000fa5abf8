''' <summary>
''' One dated value for refID, held in numeric, integer, integer-boolean, text and string slots.
''' </summary>
Public Class clsValueDate

    Public Property refID As Long
    Public Property Datum As Date
    Public Property WertNumeric As Double
    Public Property WertInt As Long
    Public Property WertBool As Integer
    Public Property WertText As String
    Public Property WertAsString As String
    Public Property istOnline As Long
End Class
