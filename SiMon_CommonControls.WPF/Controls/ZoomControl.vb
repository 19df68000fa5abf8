Namespace Controls

    ''' <summary>
    ''' Shows its child zoomed and moved by Zoom and Pan. Touch manipulation is switched on here, so
    ''' touch gestures on the child raise the Manipulation events that 005's simonZoom handles.
    ''' </summary>
    Public Class ZoomControl
        Inherits Border

        Private ReadOnly _Transform As New MatrixTransform

        Public Sub New()
            ClipToBounds = True
            IsManipulationEnabled = True
        End Sub

        ''' <summary>
        ''' Scales the child by scale.X and scale.Y around center (in this control's coordinates);
        ''' (1.1, 1.1) enlarges by a tenth and keeps the point under center in place.
        ''' </summary>
        Public Sub Zoom(center As Point, scale As Vector)
            Dim matrix = _Transform.Matrix
            matrix.ScaleAt(scale.X, scale.Y, center.X, center.Y)
            ApplyMatrix(matrix)
        End Sub

        ''' <summary>
        ''' Moves the child by offset.
        ''' </summary>
        Public Sub Pan(offset As Vector)
            Dim matrix = _Transform.Matrix
            matrix.Translate(offset.X, offset.Y)
            ApplyMatrix(matrix)
        End Sub

        Private Sub ApplyMatrix(matrix As Matrix)
            _Transform.Matrix = matrix
            If Child IsNot Nothing Then Child.RenderTransform = _Transform
        End Sub

    End Class

End Namespace
