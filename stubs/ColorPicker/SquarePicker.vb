''' <summary>
''' Stand-in for ColorPicker.SquarePicker: a square whose hue runs left to right and brightness top
''' to bottom; clicking or dragging in it sets SelectedColor to the colour under the mouse.
''' </summary>
Public Class SquarePicker
    Inherits Control

    Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register(NameOf(SelectedColor), GetType(Color), GetType(SquarePicker),
        New FrameworkPropertyMetadata(Colors.Black, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Property SelectedColor As Color
        Get
            Return GetValue(SelectedColorProperty)
        End Get
        Set(value As Color)
            SetValue(SelectedColorProperty, value)
        End Set
    End Property

    Protected Overrides Function MeasureOverride(constraint As Size) As Size
        Return New Size(200, 200)
    End Function

    Protected Overrides Sub OnRender(dc As DrawingContext)
        Dim area As New Rect(RenderSize)
        Dim hues As New LinearGradientBrush() With {.StartPoint = New Point(0, 0), .EndPoint = New Point(1, 0)}
        For i As Integer = 0 To 6
            hues.GradientStops.Add(New GradientStop(FromHsv(i * 60, 1), i / 6))
        Next
        dc.DrawRectangle(hues, Nothing, area)
        dc.DrawRectangle(New LinearGradientBrush(Colors.Transparent, Colors.Black, 90), Nothing, area)
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        CaptureMouse()
        PickAt(e.GetPosition(Me))
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If IsMouseCaptured Then PickAt(e.GetPosition(Me))
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        ReleaseMouseCapture()
    End Sub

    Private Sub PickAt(p As Point)
        If ActualWidth <= 0 OrElse ActualHeight <= 0 Then Exit Sub
        Dim x As Double = Math.Min(1, Math.Max(0, p.X / ActualWidth))
        Dim y As Double = Math.Min(1, Math.Max(0, p.Y / ActualHeight))
        SetCurrentValue(SelectedColorProperty, FromHsv(x * 360, 1 - y))
    End Sub

    ''' <summary>Colour of hue (0..360 degrees) at full saturation and the given value (0..1).</summary>
    Private Shared Function FromHsv(hue As Double, value As Double) As Color
        Dim h As Double = (hue Mod 360) / 60
        Dim f As Double = h - Math.Floor(h)
        Dim v As Byte = CByte(Math.Round(255 * value))
        Dim q As Byte = CByte(Math.Round(255 * value * (1 - f)))
        Dim t As Byte = CByte(Math.Round(255 * value * f))
        Select Case CInt(Math.Floor(h))
            Case 0 : Return Color.FromRgb(v, t, 0)
            Case 1 : Return Color.FromRgb(q, v, 0)
            Case 2 : Return Color.FromRgb(0, v, t)
            Case 3 : Return Color.FromRgb(0, q, v)
            Case 4 : Return Color.FromRgb(t, 0, v)
            Case Else : Return Color.FromRgb(v, 0, q)
        End Select
    End Function
End Class
