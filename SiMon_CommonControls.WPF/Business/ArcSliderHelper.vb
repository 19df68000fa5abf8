Namespace Business

    ''' <summary>
    ''' Maths of an arc slider, whose arc grows with the value like a clock hand.
    ''' </summary>
    Public NotInheritable Class ArcSliderHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Angle in degrees (0 to 360) of value's place between minimum and maximum; values outside
        ''' are taken as the nearer bound. With minimum -120 and maximum 120: -120 gives 0, 0 gives
        ''' 180, 60 gives 270, 120 gives 360. Equal bounds give 0.
        ''' </summary>
        Public Shared Function GetAngle(value As Double, maximum As Double, minimum As Double) As Double
            If maximum = minimum Then Return 0
            Dim bounded = Math.Min(Math.Max(value, Math.Min(minimum, maximum)), Math.Max(minimum, maximum))
            Return (bounded - minimum) / (maximum - minimum) * 360
        End Function

    End Class

End Namespace
