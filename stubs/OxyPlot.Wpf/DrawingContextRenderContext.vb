Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports Media = System.Windows.Media

''' <summary>
''' Stand-in for OxyPlot.Wpf's render contexts: draws OxyPlot's lines, polygons and text (ellipses and
''' rectangles come as polygons from RenderContextBase) onto a WPF DrawingContext.
''' </summary>
Friend Class DrawingContextRenderContext
    Inherits RenderContextBase

    Private ReadOnly _Dc As Media.DrawingContext
    Private ReadOnly _PixelsPerDip As Double
    Private _ClipPushed As Boolean

    Public Sub New(dc As Media.DrawingContext, pixelsPerDip As Double)
        _Dc = dc
        _PixelsPerDip = pixelsPerDip
        RendersToScreen = True
    End Sub

    Public Overrides Sub DrawLine(points As IList(Of ScreenPoint), stroke As OxyColor, thickness As Double, dashArray As Double(), lineJoin As LineJoin, aliased As Boolean)
        ' lineJoin and aliased are ignored, so the pen keeps WPF's default joins and
        ' anti-aliasing, whereas OxyPlot's WPF render context applies both.
        DrawFigure(points, False, OxyColors.Undefined, stroke, thickness, dashArray)
    End Sub

    Public Overrides Sub DrawPolygon(points As IList(Of ScreenPoint), fill As OxyColor, stroke As OxyColor, thickness As Double, dashArray As Double(), lineJoin As LineJoin, aliased As Boolean)
        DrawFigure(points, True, fill, stroke, thickness, dashArray)
    End Sub

    Private Sub DrawFigure(points As IList(Of ScreenPoint), closed As Boolean, fill As OxyColor, stroke As OxyColor, thickness As Double, dashArray As Double())
        If points Is Nothing OrElse points.Count < 2 Then Exit Sub
        Dim pen As Media.Pen = Nothing
        If stroke.IsVisible() AndAlso thickness > 0 Then
            pen = New Media.Pen(ToBrush(stroke), thickness)
            If dashArray IsNot Nothing Then pen.DashStyle = New Media.DashStyle(dashArray, 0)
        End If
        Dim geometry As New Media.StreamGeometry()
        Using ctx = geometry.Open()
            ctx.BeginFigure(ToPoint(points(0)), fill.IsVisible(), closed)
            ctx.PolyLineTo(points.Skip(1).Select(AddressOf ToPoint).ToList(), True, True)
        End Using
        geometry.Freeze()
        _Dc.DrawGeometry(If(fill.IsVisible(), ToBrush(fill), Nothing), pen, geometry)
    End Sub

    Public Overrides Sub DrawText(p As ScreenPoint, text As String, fill As OxyColor, fontFamily As String, fontSize As Double, fontWeight As Double, rotate As Double,
                                  halign As HorizontalAlignment, valign As VerticalAlignment, maxSize As OxySize?)
        If String.IsNullOrEmpty(text) OrElse Not fill.IsVisible() Then Exit Sub
        Dim ft As Media.FormattedText = Format(text, fontFamily, fontSize, fontWeight, ToBrush(fill))
        If maxSize.HasValue Then
            ft.MaxTextWidth = Math.Max(1, maxSize.Value.Width)
            ft.MaxTextHeight = Math.Max(1, maxSize.Value.Height)
        End If
        Dim dx As Double = If(halign = HorizontalAlignment.Center, -ft.Width / 2, If(halign = HorizontalAlignment.Right, -ft.Width, 0))
        Dim dy As Double = If(valign = VerticalAlignment.Middle, -ft.Height / 2, If(valign = VerticalAlignment.Bottom, -ft.Height, 0))
        _Dc.PushTransform(New Media.TranslateTransform(p.X, p.Y))
        _Dc.PushTransform(New Media.RotateTransform(rotate))
        _Dc.DrawText(ft, New Point(dx, dy))
        _Dc.Pop()
        _Dc.Pop()
    End Sub

    Public Overrides Function MeasureText(text As String, fontFamily As String, fontSize As Double, fontWeight As Double) As OxySize
        If String.IsNullOrEmpty(text) Then Return OxySize.Empty
        Dim ft As Media.FormattedText = Format(text, fontFamily, fontSize, fontWeight, Media.Brushes.Black)
        Return New OxySize(ft.Width, ft.Height)
    End Function

    Public Overrides Function SetClip(clippingRect As OxyRect) As Boolean
        ResetClip()
        _Dc.PushClip(New Media.RectangleGeometry(New Rect(clippingRect.Left, clippingRect.Top, clippingRect.Width, clippingRect.Height)))
        _ClipPushed = True
        Return True
    End Function

    Public Overrides Sub ResetClip()
        If _ClipPushed Then _Dc.Pop()
        _ClipPushed = False
    End Sub

    Private Function Format(text As String, fontFamily As String, fontSize As Double, fontWeight As Double, brush As Media.Brush) As Media.FormattedText
        ' Weights are reduced to Normal or Bold, so a semibold or light weight from OxyPlot is
        ' drawn as one of those two, while OxyPlot's WPF context keeps the exact OpenType weight.
        Dim weight As System.Windows.FontWeight = If(fontWeight > OxyPlot.FontWeights.Normal, System.Windows.FontWeights.Bold, System.Windows.FontWeights.Normal)
        Dim face As New Media.Typeface(New Media.FontFamily(If(String.IsNullOrEmpty(fontFamily), "Segoe UI", fontFamily)), FontStyles.Normal, weight, FontStretches.Normal)
        Return New Media.FormattedText(text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, face, If(fontSize > 0, fontSize, 12), brush, _PixelsPerDip)
    End Function

    Private Shared Function ToBrush(c As OxyColor) As Media.Brush
        Return New Media.SolidColorBrush(Media.Color.FromArgb(c.A, c.R, c.G, c.B))
    End Function

    Private Shared Function ToPoint(p As ScreenPoint) As Point
        Return New Point(p.X, p.Y)
    End Function
End Class
