Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Stand-in for OxyPlot.Wpf.PlotView: shows a PlotModel. It attaches itself to the model (so
''' PlotModel.InvalidatePlot reaches it), updates the model on InvalidatePlot and renders it through
''' DrawingContextRenderContext, which also lays out the axes that the callers' screen/data transforms
''' use. The mouse wheel goes to OxyPlot's default PlotController (zoom); tracker and zoom rectangle
''' are not shown.
''' </summary>
Public Class PlotView
    Inherits Control
    Implements IPlotView

    Public Shared ReadOnly ModelProperty As DependencyProperty = DependencyProperty.Register(NameOf(Model), GetType(PlotModel), GetType(PlotView),
        New FrameworkPropertyMetadata(Nothing, AddressOf OnModelChanged))

    Private _AttachedModel As PlotModel
    Private _Controller As IController

    Public Property Model As PlotModel
        Get
            Return GetValue(ModelProperty)
        End Get
        Set(value As PlotModel)
            SetValue(ModelProperty, value)
        End Set
    End Property

    Private Shared Sub OnModelChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim view As PlotView = d
        If view._AttachedModel IsNot Nothing Then CType(view._AttachedModel, IPlotModel).AttachPlotView(Nothing)
        view._AttachedModel = view.Model
        If view._AttachedModel IsNot Nothing Then CType(view._AttachedModel, IPlotModel).AttachPlotView(view)
        view.InvalidatePlot(True)
    End Sub

    ''' <summary>Updates the model (re-reading the series data when updateData) and redraws.</summary>
    Public Sub InvalidatePlot(Optional updateData As Boolean = True) Implements IPlotView.InvalidatePlot
        If Model IsNot Nothing Then
            SyncLock Model.SyncRoot
                CType(Model, IPlotModel).Update(updateData)
            End SyncLock
        End If
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnRender(dc As Media.DrawingContext)
        If Background IsNot Nothing Then dc.DrawRectangle(Background, Nothing, New Rect(RenderSize))
        If Model Is Nothing OrElse ActualWidth <= 0 OrElse ActualHeight <= 0 Then Exit Sub
        SyncLock Model.SyncRoot
            CType(Model, IPlotModel).Render(New DrawingContextRenderContext(dc, Media.VisualTreeHelper.GetDpi(Me).PixelsPerDip), ActualWidth, ActualHeight)
        End SyncLock
    End Sub

    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Only the wheel reaches the controller: there are no button, key or touch handlers, so the
    ''' left-click tracker and right-drag panning of OxyPlot's PlotView do nothing here.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
        MyBase.OnMouseWheel(e)
        If e.Handled OrElse Model Is Nothing Then Exit Sub
        Dim p As Point = e.GetPosition(Me)
        e.Handled = ActualController.HandleMouseWheel(Me, New OxyMouseWheelEventArgs With {.Delta = e.Delta, .Position = New ScreenPoint(p.X, p.Y)})
    End Sub

    Private ReadOnly Property ActualModel As PlotModel Implements IPlotView.ActualModel
        Get
            Return Model
        End Get
    End Property

    Private ReadOnly Property ActualViewModel As Model Implements IView.ActualModel
        Get
            Return Model
        End Get
    End Property

    ''' <summary>
    ''' A private PlotController is always used, as this stub has no Controller property for
    ''' supplying one, unlike OxyPlot's PlotView.
    ''' </summary>
    Private ReadOnly Property ActualController As IController Implements IView.ActualController
        Get
            If _Controller Is Nothing Then _Controller = New PlotController()
            Return _Controller
        End Get
    End Property

    Private ReadOnly Property ClientArea As OxyRect Implements IView.ClientArea
        Get
            Return New OxyRect(0, 0, ActualWidth, ActualHeight)
        End Get
    End Property

    Private Sub SetCursorType(cursorType As CursorType) Implements IView.SetCursorType
        Cursor = If(cursorType = OxyPlot.CursorType.Default, Nothing, Cursors.Cross)
    End Sub

    Private Sub HideZoomRectangle() Implements IView.HideZoomRectangle
    End Sub

    Private Sub ShowZoomRectangle(rectangle As OxyRect) Implements IView.ShowZoomRectangle
    End Sub

    Private Sub HideTracker() Implements IPlotView.HideTracker
    End Sub

    Private Sub ShowTracker(trackerHitResult As TrackerHitResult) Implements IPlotView.ShowTracker
    End Sub

    Private Sub SetClipboardText(text As String) Implements IPlotView.SetClipboardText
        Clipboard.SetText(text)
    End Sub
End Class
