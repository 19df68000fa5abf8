' Base class for OxyPlot diagrams. It holds the PlotModel the XAML binds to, a dictionary of
' series wrappers keyed by data config name, the current settings, and a grid for highlight
' elements. Init builds in a fixed order: store settings, create a fresh model, run a subclass
' hook, set up the y axis, add one series per data config, then subscribe to property changes of
' each config and of the settings. The change handlers route axis visibility, colors and series
' visibility to helpers, most of which end in a repaint queued on the UI dispatcher. CleanUp
' removes those subscriptions and empties the model, series and highlight grid, so it belongs
' between two Init calls. Many members, including all mouse handlers, are empty overridable hooks
' for derived diagrams.
Imports System.ComponentModel
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Series
Imports OxyPlot.Annotations
Imports System.Windows
Imports System.Windows.Media
Imports SiMon_CommonControls.WPF.Business
Imports System.Windows.Controls
Imports PelnoVia

''' <summary>
'''controls all that diagrams have in common
''' </summary>
''' <remarks></remarks>
Public Class DiagramBase

    Inherits SimonControlBase


#Region "constants"

    ''' <summary>
    ''' the datetime formatting string shown in our diagrams
    ''' </summary>
    ''' <remarks></remarks>
    Protected ReadOnly _DateTimeFormat As String = "dd.MM.yy - HH:mm:ss"


    ''' <summary>
    ''' String-keyed collection of framework elements; the field is ReadOnly, so the dictionary
    ''' instance stays fixed for the control's lifetime and only its entries can change.
    ''' </summary>
    Protected ReadOnly _HighlightElementCollection As New Dictionary(Of String, FrameworkElement)

#End Region

#Region "public properties"
    
    ''' <summary>
    ''' the model to be shown by the corresponding xaml code
    ''' </summary>
    ''' <remarks></remarks>
    Public Property MyModel() As PlotModel
        Get
            Return _MyModel
        End Get
        Set(ByVal value As PlotModel)
            ' Raising the change notification lets the XAML binding pick up a newly created model,
            ' which happens on every Init through InitModel.
            _MyModel = value
            RaisePropertyChanged("MyModel")
        End Set
    End Property

    ''' <summary>
    ''' the different series to be shown in this diagram
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DiagramSeries As Dictionary(Of String, clsDiagramSeriesWrapper)
        Get
            ' The getter never returns Nothing: a missing dictionary is created on first read, so
            ' after CleanUp assigns Nothing the next read yields a new empty dictionary.
            If _DiagramSeries Is Nothing Then _DiagramSeries = New Dictionary(Of String, clsDiagramSeriesWrapper)
            Return _DiagramSeries
        End Get
        Set(ByVal value As Dictionary(Of String, clsDiagramSeriesWrapper))
            _DiagramSeries = value
            RaisePropertyChanged("DiagramSeries")
        End Set
    End Property

    ''' <summary>
    ''' the settings to be shown in this diagram
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CurrentSettings As clsDiagramSettings
        Get
            Return _CurrentSettings
        End Get
        Set(ByVal value As clsDiagramSettings)
            _CurrentSettings = value
            RaisePropertyChanged("CurrentSettings")
        End Set
    End Property

    ''' <summary>
    ''' this type of diagram can react to highlighting. this grid is the container for this
    ''' </summary>
    ''' <remarks></remarks>
    Public Property HighlightElementControl As Grid
        Get
            ' Created lazily like DiagramSeries, so after CleanUp assigns Nothing the next read
            ' gives a fresh, empty Grid rather than the one that was cleared.
            If _HighlightElementControl Is Nothing Then _HighlightElementControl = New Grid
            Return _HighlightElementControl
        End Get
        Set(ByVal value As Grid)
            _HighlightElementControl = value
            RaisePropertyChanged("HighlightElementControl")
        End Set
    End Property

#End Region

#Region "public methods"

    ''' <summary>
    ''' basically call the init functions from the base class, but in the correct order
    ''' either clear existing or populate with current data
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub Init(settings As clsDiagramSettings)
        ' Settings are stored first because CleanUp later walks CurrentSettings to find the
        ' objects whose handlers it must remove.
        CurrentSettings = settings
        ' InitModel must run before InitAxes, which clears and fills MyModel.Axes and would fail
        ' on a missing model.
        InitModel(settings)
        ' Hook for derived diagrams between model creation and axis setup; it is empty in this
        ' class.
        BeforeBaseInit(settings)
        InitAxes(settings)
        ' Each data config gets its series through the AddSeries hook and a subscription, so later
        ' color or visibility changes of that config reach DiagramDKPropertyChangedHandler.
        For Each diagdk As clsDiagramDataKonfig In settings.DatakonfigCollection
            AddSeries(settings, diagdk)
            AddHandler diagdk.PropertyChanged, AddressOf DiagramDKPropertyChangedHandler
        Next
        ' Calling Init again on the same settings without CleanUp in between would attach this
        ' handler a second time, so each change would be handled twice.
        AddHandler settings.PropertyChanged, AddressOf DiagramSettingsChangedHandler
    End Sub

    ''' <summary>
    ''' things that need to be updated on the model
    ''' </summary>
    ''' <param name="settings"></param>
    Protected Overridable Sub InitModel(settings As clsDiagramSettings)
        ' OxyPlot's own legend is switched off; per-series legend entries are reached through
        ' clsDiagramSeriesWrapper.LegendEntry. The transparent background lets the hosting control
        ' show through, and the text and plot border colors are parsed from the settings strings.
        MyModel = New PlotModel With {
                    .IsLegendVisible = False,
                    .Background = ColorParser.ColorToOxyColor(Colors.Transparent),
                    .TextColor = ColorParser.ParseStringColorToOxyColor(settings.FontColorString),
                    .PlotAreaBorderColor = ColorParser.ParseStringColorToOxyColor(settings.AxisLineColorString)
                }
    End Sub

    ''' <summary>
    ''' things that need final updates in the be fore building the inherited diagram form
    ''' </summary>
    ''' <param name="settings"></param>
    Public Overridable Sub BeforeBaseInit(settings As clsDiagramSettings)

    End Sub

    ''' <summary>
    ''' appearance of the surrounding diagram meaning font color, axis color,... no datas yet
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub InitAxes(settings As clsDiagramSettings)
        Dim textcolor = settings.FontColorString
        Dim showY = settings.ShowYAxis
        Dim axislinecolor = settings.AxisLineColorString

        'clear and create new axis
        MyModel.Axes.Clear()

        ' Only a left-positioned linear axis is created here, with zoom and pan disabled and
        ' visibility taken from ShowYAxis. GetCurrentYAxis finds it by that Left position. No
        ' Bottom axis is made, so GetCurrentXAxis returns Nothing until a derived diagram adds
        ' one.
        Dim yAxis As New LinearAxis With
                {
                    .Position = AxisPosition.Left,
                    .IsZoomEnabled = False,
                        .IsPanEnabled = False,
                        .AxislineStyle = LineStyle.Solid,
                        .TextColor = ColorParser.ParseStringColorToOxyColor(textcolor),
                        .AxislineColor = ColorParser.ParseStringColorToOxyColor(axislinecolor),
                        .IsAxisVisible = showY
                    }
        ' Limits are applied through the private overload before the axis joins the model, so no
        ' repaint is queued at this point.
        SetLinearYAxisMinMaxValues(yAxis, settings)

        MyModel.Axes.Add(yAxis)
    End Sub

    ''' <summary>
    ''' Hook called by Init once per data config. It is empty here, so the base class adds no series
    ''' and no DiagramSeries entries.
    ''' </summary>
    Public Overridable Sub AddSeries(settings As clsDiagramSettings, diagdk as clsDiagramDataKonfig)
        
    End Sub

    ''' <summary>
    ''' react to mouse hovering the diagram
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub SetHighlights(pos As ScreenPoint)

    End Sub

    ''' <summary>
    ''' Hook for setting or, with appendData, extending the values of the series named by dksname;
    ''' it is empty in this class.
    ''' </summary>
    Public Overridable Sub UpdateData(Optional dksname As String = Nothing, Optional data As List(Of clsValueDate) = Nothing, Optional appendData As Boolean = False)

    End Sub

    ''' <summary>
    ''' Hook for updating several series at once, keyed by data config name; it is empty in this
    ''' class.
    ''' </summary>
    Public Overridable Sub UpdateData(values As Dictionary(Of String, List(Of clsValueDate)))

    End Sub

    ''' <summary>
    ''' Subscribed to the settings by Init. Only four property names are handled and any other
    ''' change is ignored. Exceptions are logged and not rethrown, because this runs inside the
    ''' settings object's event raise.
    ''' </summary>
    Protected Overridable Sub DiagramSettingsChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        Try
            ' Rejecting other senders guarantees that the cast below succeeds.
            If sender Is Nothing OrElse Not TypeOf sender Is clsDiagramSettings Then Exit Sub
            Dim settings = CType(sender, clsDiagramSettings)
            Select Case e.PropertyName
                Case "ShowXAxis"
                    ShowAxis(AxisType.XAxis, settings.ShowXAxis)
                Case "ShowYAxis"
                    ShowAxis(AxisType.YAxis, settings.ShowYAxis)
                Case "AxisLineColorString"
                    SetAxisLineColor(settings.AxisLineColorString)
                Case "FontColorString"
                    SetFontColor(settings.FontColorString)
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The axis is looked up by position, so an unknown axis type or a missing axis is ignored. A
    ''' repaint is queued only when the visibility actually changes.
    ''' </summary>
    Protected Overridable Sub ShowAxis(axisType As AxisType, showValue As Boolean)
        Dim changedAxis As Axis = Nothing
        Select Case axisType
            Case AxisType.XAxis
                changedAxis = GetCurrentXAxis()
            Case AxisType.YAxis
                changedAxis = GetCurrentYAxis()
        End Select
        If changedAxis IsNot Nothing Then
            If changedAxis.IsAxisVisible <> showValue Then
                changedAxis.IsAxisVisible = showValue
                ' Passing False repaints without updating data, since only appearance changed.
                InvalidateModel(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The new font color goes to the model and to whichever of the Bottom and Left axes exist. The
    ''' repaint is left to InvalidatePlotView, which does nothing unless a derived diagram overrides
    ''' it.
    ''' </summary>
    Protected Overridable Sub SetFontColor(colorString As String)
        Dim changedAxis As Axis = Nothing
        Dim newColor = ColorParser.ParseStringColorToOxyColor(colorString)
        MyModel.TextColor = newColor
        changedAxis = GetCurrentXAxis()
        If changedAxis IsNot Nothing Then
            changedAxis.TextColor = newColor
        End If
        changedAxis = GetCurrentYAxis()
        If changedAxis IsNot Nothing Then
            changedAxis.TextColor = newColor
        End If
        InvalidatePlotView(False)
    End Sub

    ''' <summary>
    ''' Only the plot area border is recolored; the y axis line color set in InitAxes keeps its
    ''' value until the next Init.
    ''' </summary>
    Protected Overridable Sub SetAxisLineColor(colorString As String)
        Dim newColor = ColorParser.ParseStringColorToOxyColor(colorString)
        MyModel.PlotAreaBorderColor = newColor
        InvalidatePlotView(False)
    End Sub

    ''' <summary>
    ''' Subscribed per data config by Init. The config's DKSName is the key into DiagramSeries, so a
    ''' name with no entry raises KeyNotFoundException, which the catch block logs.
    ''' </summary>
    Protected Overridable Sub DiagramDKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        Try
            If sender Is Nothing OrElse Not TypeOf sender Is clsDiagramDataKonfig Then Exit Sub
            Dim dk = CType(sender, clsDiagramDataKonfig)
            Dim dksname = dk.DKSName
            Select Case e.PropertyName
                Case "DiagramColorString"
                    ChangeColor(DiagramSeries(dksname), dk.DiagramColorString)
                Case "IsHidden"
                    SwitchSeriesVisibility(DiagramSeries(dksname), dk.IsHidden)
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A color change spreads in a fixed order: legend brush, highlight item hook, series hook with
    ''' the raw color string, then one repaint. A Nothing wrapper leaves everything unchanged.
    ''' </summary>
    Protected Sub ChangeColor(seriesWrapper As clsDiagramSeriesWrapper, colorString As String)
        If seriesWrapper IsNot Nothing Then
            Dim colorBrush = ColorParser.ParseStringColorToBrush(colorString)
            If seriesWrapper.LegendEntry IsNot Nothing Then seriesWrapper.LegendEntry.EntryBrushColor = colorBrush
            ChangeHighlightItemColor(seriesWrapper, colorBrush)
            ChangeSeriesColor(seriesWrapper, colorString)
            InvalidateModel(False)
        End If
    End Sub

    ''' <summary>
    ''' Hook for recoloring the OxyPlot series itself; it is empty here, so only the legend and
    ''' highlight hooks take effect in this class.
    ''' </summary>
    Protected Overridable Sub ChangeSeriesColor(seriesWrapper As clsDiagramSeriesWrapper, colorString As String)

    End Sub

    ''' <summary>
    ''' Hook for adjusting date limits; it is empty in this class.
    ''' </summary>
    Public Overridable Sub UpdateDateLimits()

    End Sub

    ''' <summary>
    ''' The base class only marks the legend entry, so an override must hide the OxyPlot series
    ''' itself. LegendEntry is expected to be set; when called from DiagramDKPropertyChangedHandler,
    ''' an exception ends in that handler's catch.
    ''' </summary>
    Protected Overridable Sub SwitchSeriesVisibility(seriesWrapper As clsDiagramSeriesWrapper, isHidden As Boolean)
        seriesWrapper.LegendEntry.IsCurrentlyHidden = isHidden
    End Sub

    ''' <summary>
    ''' Hook for recoloring the per-series highlight element; it is empty in this class.
    ''' </summary>
    Protected Overridable Sub ChangeHighlightItemColor(clsDiagramSeriesWrapper As clsDiagramSeriesWrapper, colorBrush As SolidColorBrush)

    End Sub

    ''' <summary>
    ''' The base class reports every point as not visible; derived diagrams supply the real test.
    ''' </summary>
    Protected Overridable Function IsDataPointVisible(dp As DataPoint) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Handlers are removed from the objects found through CurrentSettings, so these must be the
    ''' same objects Init subscribed to. MyModel must already exist, which means Init has run.
    ''' </summary>
    Public Overridable Sub CleanUp()
        If CurrentSettings IsNot Nothing Then
            For Each dk In CurrentSettings.DatakonfigCollection
                RemoveHandler dk.PropertyChanged, AddressOf DiagramDKPropertyChangedHandler
            Next
            RemoveHandler CurrentSettings.PropertyChanged, AddressOf DiagramSettingsChangedHandler
        End If

        'cleaning up model
        MyModel.Series.Clear()
        MyModel.Axes.Clear()

        'cleaning up highlighting
        DiagramSeries.Clear()
        ' Clearing before dropping the reference empties the dictionary instance itself. A later
        ' read of DiagramSeries then returns a new empty dictionary through the lazy getter.
        DiagramSeries = Nothing

        'cleaning up highlighting-elements
        HighlightElementControl.Children.Clear()
        ' The grid's children are removed first; a later read of HighlightElementControl then
        ' creates a new Grid through the lazy getter.
        HighlightElementControl = Nothing
    End Sub

    ''' <summary>
    ''' Picks the last stored value that matches the config's value type and returns it as a Double.
    ''' A Nothing config or any value type other than the three listed gives Nothing, so callers
    ''' must handle a missing value.
    ''' </summary>
    Protected Function GetDKLastValueAsDouble(dk As clsDataKonfig) As Double?
        If dk Is Nothing Then Return Nothing

        Select Case dk.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Bool
                Return dk.lastvaluebool
            Case clsDataKonfig.DataKonfigTyp._Integer
                Return dk.lastvalueint
            Case clsDataKonfig.DataKonfigTyp._Numeric
                Return dk.lastvaluenumeric
        End Select
        Return Nothing
    End Function

#End Region

#Region "protected methods"

    ''' <summary>
    ''' sets the linear axis min/max values for all diagrams
    ''' </summary>
    ''' <param name="settings"></param>
    ''' <remarks></remarks>
    Protected Sub SetLinearYAxisMinMaxValues(settings As clsDiagramSettings)
        ' The lambda returns the Left axis only when it is a LinearAxis, otherwise Nothing, which
        ' the private overload ignores. A repaint is queued in either case.
        Dim linAxis = (Function()
                           Dim myAxis = GetCurrentYAxis()
                           If myAxis IsNot Nothing AndAlso TypeOf myAxis Is LinearAxis Then
                               Return CType(myAxis, LinearAxis)
                           End If
                           Return Nothing
                       End Function)()
        SetLinearYAxisMinMaxValues(linAxis, settings)
        InvalidateModel(False)
    End Sub

    ''' <summary>
    ''' offload the tasks from SetLinearYAxisMinMaxValues(DiagramSettings), so actually we scrap the need for a "TypeOf" check
    ''' </summary>
    ''' <param name="linearAxis"></param>
    ''' <param name="settings"></param>
    ''' <remarks></remarks>
    Private Sub SetLinearYAxisMinMaxValues(linearAxis As LinearAxis, settings As clsDiagramSettings)
        ' A Nothing axis leaves the limits unchanged.
        If linearAxis Is Nothing Then Exit Sub
        ' A set limit fixes both the shown bound and the absolute bound. For example,
        ' MinYAxisLimit 0 gives Minimum 0 and AbsoluteMinimum 0.
        If settings.MinYAxisLimitSet Then
            linearAxis.AbsoluteMinimum = settings.MinYAxisLimit
            linearAxis.Minimum = settings.MinYAxisLimit
        Else
            ' Without a limit, a NaN Minimum lets OxyPlot scale from the data, and the absolute
            ' bound is opened to the full Double range.
            linearAxis.AbsoluteMinimum = Double.MinValue
            linearAxis.Minimum = Double.NaN
        End If
        If settings.MaxYAxisLimitSet Then
            linearAxis.AbsoluteMaximum = settings.MaxYAxisLimit
            linearAxis.Maximum = settings.MaxYAxisLimit
        Else
            linearAxis.AbsoluteMaximum = Double.MaxValue
            linearAxis.Maximum = Double.NaN
        End If
    End Sub


    ''' <summary>
    ''' Queues the repaint asynchronously on the UI dispatcher, so it can be called from other
    ''' threads. MyModel?. skips the repaint while no model exists, and the property notification
    ''' refreshes bindings to MyModel.
    ''' </summary>
    Public Sub InvalidateModel(updateData As Boolean)
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       MyModel?.InvalidatePlot(updateData)
                                                       RaisePropertyChanged("MyModel")
                                                   End Sub)
    End Sub

    ''' <summary>
    ''' Empty hook used by SetFontColor and SetAxisLineColor. Unlike InvalidateModel, it repaints
    ''' nothing unless a derived diagram overrides it.
    ''' </summary>
    Public Overridable Sub InvalidatePlotView(Optional updateData As Boolean = True)

    End Sub

    ''' <summary>
    ''' Zoomed means the visible range is narrower than the absolute bounds; for example, absolute
    ''' 0..100 with actual 10..100 counts as zoomed. With no limits set, the absolute bounds are the
    ''' full Double range, so any finite actual range counts as zoomed.
    ''' </summary>
    Protected Function IsAxisZoomed(axis As Axis) As Boolean
        Try
            If axis.AbsoluteMinimum < axis.ActualMinimum OrElse axis.ActualMaximum < axis.AbsoluteMaximum Then
                Return True
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Converts a WPF point to an x data value through the given axes. Missing axes or any
    ''' exception yield 0, which callers cannot tell apart from a real 0.
    ''' </summary>
    Public Function PointToPlotModelXValue(p As System.Windows.Point, xAxis As Axis, yAxis As Axis) As Double
        Try
            If xAxis Is Nothing OrElse yAxis Is Nothing Then Return 0
            Return xAxis.InverseTransform(p.X, p.Y, yAxis).X
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Returns True when the series is Nothing, is not an ItemsSeries, has no ItemsSource, or its
    ''' enumerator has no first item. Any error also yields True.
    ''' </summary>
    Protected Function IsSeriesNullOrEmpty(series As OxyPlot.Series.Series) As Boolean
        Try
            If series Is Nothing Then Return True
            If TypeOf series Is ItemsSeries Then
                Dim itemSeries = CType(series, ItemsSeries)
                Return itemSeries.ItemsSource Is Nothing OrElse Not itemSeries.ItemsSource.GetEnumerator.MoveNext
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Only XY axis series can map data to screen coordinates; any other series gives Nothing.
    ''' </summary>
    Protected Function TransformDataPointToScreenPoint(series As OxyPlot.Series.Series, point As DataPoint) As ScreenPoint?
        If TypeOf series Is XYAxisSeries Then
            Dim xySeries = CType(series, XYAxisSeries)
            Return xySeries.Transform(point)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a screen position back to data using the Bottom and Left axes found by position, the
    ''' reverse of TransformDataPointToScreenPoint.
    ''' </summary>
    Protected Function InverseTransform(pos As ScreenPoint) As DataPoint
        Dim axisX = GetCurrentXAxis()
        Dim axisY = GetCurrentYAxis()
        Return Axis.InverseTransform(pos, axisX, axisY)
    End Function

    ''' <summary>
    ''' Axes are identified only by position: the first Bottom axis counts as x and the first Left
    ''' axis as y. MyModel must exist for either lookup.
    ''' </summary>
    Protected Function GetCurrentXAxis() As Axis
        Return MyModel.Axes.FirstOrDefault(Function(axis) axis.Position = AxisPosition.Bottom)
    End Function

    Protected Function GetCurrentYAxis() As Axis
        Return MyModel.Axes.FirstOrDefault(Function(axis) axis.Position = AxisPosition.Left)
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing wrapper, a missing series, or a series of another type, so
    ''' callers test the result instead of risking a failed cast.
    ''' </summary>
    Protected Function GetSeries(Of T As OxyPlot.Series.Series)(seriesWrapper As clsDiagramSeriesWrapper) As T
        If seriesWrapper Is Nothing Then Return Nothing
        Dim tSeries = seriesWrapper.Series
        If tSeries Is Nothing OrElse Not TypeOf tSeries Is T Then Return Nothing
        Return CType(tSeries, T)
    End Function

    ''' <summary>
    ''' Errors from the legend entry, including a missing one, are logged and not rethrown.
    ''' </summary>
    Protected Sub UpdateLegend(item As clsDiagramSeriesWrapper, x As String, y As String)
        If item Is Nothing Then Exit Sub
        Try
            item.LegendEntry.UpdateLegendValues(x, y)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides each series' highlight element on the UI thread. The loop runs later, over whatever
    ''' DiagramSeries holds at that time.
    ''' </summary>
    Protected Sub RemoveHighlights()
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       For Each dsw In DiagramSeries
                                                           Dim key = dsw.Key
                                                           Dim value = dsw.Value
                                                           value.HighlightItem.Visibility = Visibility.Collapsed
                                                       Next
                                                   End Sub)
    End Sub

#End Region

#Region "privat"

    ''' <summary>
    '''the model to display in the form
    ''' </summary>
    Protected _MyModel As PlotModel

    ''' <summary>
    '''the series to display in the form
    ''' </summary>
    Private _DiagramSeries As Dictionary(Of String, clsDiagramSeriesWrapper)

    ''' <summary>
    ''' the settings shown in this diagram
    ''' </summary>
    Private _CurrentSettings As clsDiagramSettings

    ''' <summary>
    ''' a grid as control used to render highlighting
    ''' </summary>
    ''' <remarks></remarks>
    Private _HighlightElementControl As Grid

#End Region

#Region "mousecatcher"

    ''' <summary>
    ''' Mouse events from the XAML catcher element are forwarded to overridable hooks, which are
    ''' empty in this class.
    ''' </summary>
    Protected Sub MouseCatcher_MouseMove(sender As Object, e As Input.MouseEventArgs)
        HandleMouseMove(e)
    End Sub

    Protected Sub MouseCatcher_MouseWheel(sender As Object, e As Input.MouseWheelEventArgs)
        HandleMouseWheel(e)
    End Sub

    ''' <summary>
    ''' A left press with ClickCount above 1 goes only to the double-click hook, not also to
    ''' HandleMouseLeftDown. Presses of other buttons are ignored.
    ''' </summary>
    Protected Sub MouseCatcher_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        If e.ChangedButton = Input.MouseButton.Left Then
            If e.ClickCount > 1 Then
                HandleMouseLeftDouble()
            Else
                HandleMouseLeftDown(e)
            End If
        ElseIf e.ChangedButton = Input.MouseButton.Right Then
            HandleMouseRightDown(e)
        End If
    End Sub

    ''' <summary>
    ''' Release has no double-click variant, so every left release reaches HandleMouseLeftUp.
    ''' </summary>
    Protected Sub MouseCatcher_MouseUp(sender As Object, e As Input.MouseButtonEventArgs)
        If e.ChangedButton = Input.MouseButton.Left Then
            HandleMouseLeftUp(e)
        ElseIf e.ChangedButton = Input.MouseButton.Right Then
            HandleMouseRightUp(e)
        End If
    End Sub

    Protected Sub MouseCatcher_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        HandleMouseLeave()
    End Sub

    Protected Overridable Sub HandleMouseLeftDown(e As Input.MouseButtonEventArgs)

    End Sub

    Protected Overridable Sub HandleMouseRightDown(e As Input.MouseButtonEventArgs)

    End Sub

    Protected Overridable Sub HandleMouseMove(e As Input.MouseEventArgs)

    End Sub

    Protected Overridable Sub HandleMouseLeftUp(e As Input.MouseButtonEventArgs)

    End Sub

    Protected Overridable Sub HandleMouseLeftDouble()

    End Sub

    Protected Overridable Sub HandleMouseRightUp(e As Input.MouseButtonEventArgs)

    End Sub

    Protected Overridable Sub HandleMouseLeave()

    End Sub

    Protected Overridable Sub HandleMouseWheel(e As Input.MouseWheelEventArgs)

    End Sub

#End Region

End Class
