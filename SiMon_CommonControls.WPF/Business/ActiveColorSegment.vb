Namespace Business

    ''' <summary>
    ''' One value range and its colour, read by 005's ColorSegmentHelper from "start|colour|end|...":
    ''' "0|Green|50" gives StartValue 0, EndValue 50, Color "Green".
    ''' </summary>
    Public Class ActiveColorSegment
        Public Property StartValue As Double
        Public Property EndValue As Double
        ''' <summary>Colour string as written, for ColorParser.</summary>
        Public Property Color As String
    End Class

End Namespace
