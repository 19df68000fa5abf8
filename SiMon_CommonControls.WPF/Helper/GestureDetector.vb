Namespace Helper

    ''' <summary>
    ''' Tells from the number of fingers of the running touch manipulation on an element which
    ''' gesture may act: two or more fingers may scale, one or more may pan. Its handlers are added
    ''' to the element itself, so they run before those of the element's parents.
    ''' </summary>
    Public Class GestureDetector

        Private _FingerCount As Integer

        Public Sub New(element As UIElement)
            AddHandler element.ManipulationStarted, Sub(sender, e) _FingerCount = e.Manipulators.Count()
            AddHandler element.ManipulationDelta, Sub(sender, e) _FingerCount = e.Manipulators.Count()
            AddHandler element.ManipulationCompleted, Sub(sender, e) _FingerCount = 0
        End Sub

        Public Function IsScalingAllowed() As Boolean
            Return _FingerCount >= 2
        End Function

        Public Function IsPanningAllowed() As Boolean
            Return _FingerCount >= 1
        End Function

    End Class

End Namespace
