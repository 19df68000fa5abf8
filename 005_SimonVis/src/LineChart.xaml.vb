Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports PelnoVia
Imports SiMon_CommonControls.WPF.Business

Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Series

Partial Public Class LineChart
    Inherits DiagramBase


    Private _NavigationBar As Grid
    ''' <summary>
    ''' Created on first read as a 1-pixel-wide black vertical line, left-aligned and collapsed;
    ''' HandleMouseMove moves it to the pointer X and shows it, and HandleMouseLeave hides it again.
    ''' Assigning a new grid raises change notification.
    ''' </summary>
    Public Property NavigationBar As Grid
        Get
            If _NavigationBar Is Nothing Then
                _NavigationBar = New Grid With {.Width = 1}
                _NavigationBar.Background = Brushes.Black
                _NavigationBar.HorizontalAlignment = HorizontalAlignment.Left
                _NavigationBar.Visibility = Visibility.Collapsed
            End If
            Return _NavigationBar
        End Get
        Set(ByVal value As Grid)
            _NavigationBar = value
            Me.RaisePropertyChanged("NavigationBar")
        End Set
    End Property

    Private _SelectionGrid As Rectangle
    ''' <summary>
    ''' Created on first read as a left-aligned, collapsed rectangle; HandleMouseLeftDown sets its
    ''' fill and shows it, and it is sized through its left margin and width.
    ''' </summary>
    Public Property SelectionGrid As Rectangle
        Get
            If _SelectionGrid Is Nothing Then
                _SelectionGrid = New Rectangle With {.HorizontalAlignment = HorizontalAlignment.Left}
                _SelectionGrid.Visibility = Visibility.Collapsed
                _SelectionGrid.Margin = New Thickness(0, 20, 0, 20) 'make selection grid a few pixels shorter than the main view
            End If
            Return _SelectionGrid
        End Get
        Set(ByVal value As Rectangle)
            _SelectionGrid = value
            Me.RaisePropertyChanged("SelectionGrid")
        End Set
    End Property

    ''' <summary>
    ''' Pointer mode flags. HandleMouseMove tests selecting before panning, so while a selection is
    ''' active a right drag resizes the selection instead of panning.
    ''' </summary>
    Private _CurrentlyPanning As Boolean
    ''' <summary>
    ''' Pixel X of the previous pan step, not of the original press; HandleMouseMove overwrites it
    ''' after each step.
    ''' </summary>
    Private _PanningStartPoint As Point
    Private _CurrentlySelecting As Boolean
    ''' <summary>
    ''' Pixel positions relative to PlotGrid where the selection began and where it last reached;
    ''' HandleMouseLeftUp turns both into axis values.
    ''' </summary>
    Private _SelectionStartPoint As Point
    Private _SelectionEndPoint As Point

    Public Sub New()
        InitializeComponent()

    End Sub

    Public Overrides Sub Init(settings As clsDiagramSettings)
        MyBase.Init(settings)
    End Sub

    ''' <summary>
    ''' The base invalidation runs first. The plot view redraw is queued on the application
    ''' dispatcher, so it runs on the UI thread after this call returns, whichever thread called it.
    ''' </summary>
    Public Overrides Sub InvalidatePlotView(Optional updateData As Boolean = True)
        MyBase.InvalidatePlotView(updateData)
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       MainModel_PlotView.InvalidatePlot(updateData)
                                                   End Sub)
    End Sub

    Protected Overrides Sub DiagramSettingsChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramSettingsChangedHandler(sender, e)

        Try

            ' Only the four Y-limit properties trigger work here; any other settings property,
            ' including the axis line colour, needs nothing beyond the base handler.
            If Not sender Is Nothing AndAlso TypeOf sender Is clsDiagramSettings Then
                Dim settings As clsDiagramSettings = CType(sender, clsDiagramSettings)
                Dim field As String = e.PropertyName
                Select Case field

                    ' A change to any one of these recomputes both Y limits from the whole
                    ' settings object.
                    Case "MinYAxisLimitSet", "MinYAxisLimit", "MaxYAxisLimitSet", "MaxYAxisLimit"
                        SetLinearYAxisMinMaxValues(settings)

                    Case "AxisLineColorString"

                    Case Else
                End Select

            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only LineThickness is applied here. StairStepSeries derives from LineSeries, so both series
    ''' kinds take the new StrokeThickness, and InvalidateModel(False) redraws without reloading
    ''' data.
    ''' </summary>
    Protected Overrides Sub DiagramDKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramDKPropertyChangedHandler(sender, e)

        Try
            If Not sender Is Nothing AndAlso TypeOf sender Is clsDiagramDataKonfig Then
                Dim diagramDK As clsDiagramDataKonfig = CType(sender, clsDiagramDataKonfig)
                Dim sName As String = diagramDK.DKSName
                Dim field As String = e.PropertyName
                Select Case field

                    Case "LineThickness"
                        Dim width As Double = diagramDK.LineThickness
                        If Me.DiagramSeries.ContainsKey(sName) Then
                            Dim seriesWrapper As clsDiagramSeriesWrapper = Me.DiagramSeries.Item(sName)
                            Dim s As OxyPlot.Series.Series = seriesWrapper.Series
                            If Not seriesWrapper Is Nothing AndAlso TypeOf s Is LineSeries Then
                                CType(s, LineSeries).StrokeThickness = width
                                InvalidateModel(False)
                            End If
                        End If

                    Case Else


                End Select
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The base handles the wrapper first; the OxyPlot line is recoloured only when the wrapper
    ''' holds a LineSeries and the colour string is not blank.
    ''' </summary>
    Protected Overrides Sub ChangeSeriesColor(seriesWrapper As clsDiagramSeriesWrapper, colorString As String)
        MyBase.ChangeSeriesColor(seriesWrapper, colorString)
        Dim lineSeries As LineSeries = GetSeries(Of LineSeries)(seriesWrapper)
        If Not lineSeries Is Nothing AndAlso Not String.IsNullOrWhiteSpace(colorString) Then
            lineSeries.Color = ColorParser.ParseStringColorToOxyColor(colorString)
        End If
    End Sub
    ''' <summary>
    ''' AddSeries creates Ellipse highlight items, and only those get the new fill; any other
    ''' element type is left as it was.
    ''' </summary>
    Protected Overrides Sub ChangeHighlightItemColor(seriesWrapper As clsDiagramSeriesWrapper, colorBrush As SolidColorBrush)
        If Not seriesWrapper Is Nothing Then
            Dim HI As FrameworkElement = seriesWrapper.HighlightItem
            If Not HI Is Nothing AndAlso TypeOf HI Is Ellipse Then
                CType(HI, Ellipse).Fill = colorBrush
            End If
        End If
    End Sub
    ''' <summary>
    ''' Hiding uses the series' own IsVisible flag. SetHighlights separately skips series whose data
    ''' config is marked IsHidden.
    ''' </summary>
    Protected Overrides Sub SwitchSeriesVisibility(seriesWrapper As clsDiagramSeriesWrapper, isHidden As Boolean)
        MyBase.SwitchSeriesVisibility(seriesWrapper, isHidden)
        seriesWrapper.Series.IsVisible = Not isHidden
        InvalidateModel(False)
    End Sub

    Public Overrides Sub UpdateDateLimits()
        MyBase.UpdateDateLimits()
    End Sub

    Public Overrides Sub InitAxes(settings As clsDiagramSettings)
        MyBase.InitAxes(settings)

        Dim showXAxis As Boolean = settings.ShowXAxis
        Dim settingsFontColor As String = settings.FontColorString
        Dim AxisLineColorString As String = settings.AxisLineColorString


        Dim xAxis As New DateTimeAxis With {
            .Position = AxisPosition.Bottom,
            .IsAxisVisible = showXAxis,
            .TextColor = ColorParser.ParseStringColorToOxyColor(settingsFontColor)
        }

        MyModel.Axes.Add(xAxis)

    End Sub

    ''' <summary>
    ''' Builds a highlight ellipse, an OxyPlot series and a legend entry for one data config. It
    ''' registers them in DiagramSeries, the highlight panel and the model, so later lookups by
    ''' sName find all three.
    ''' </summary>
    Public Overrides Sub AddSeries(settings As clsDiagramSettings, diagdk As clsDiagramDataKonfig)

        Dim colorString As String = diagdk.DiagramColorString
        Dim odk As clsDataKonfig = diagdk.DK

        '###################### Highlight Ellipse Definieren ##########################
        Dim myX = New Ellipse With {
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Top,
            .Height = 14,
            .Width = 14,
            .Stroke = Brushes.Black,
            .Fill = ColorParser.ParseStringColorToBrush(colorString, 128),
            .StrokeThickness = 1,
            .Visibility = Visibility.Collapsed,
            .Tag = odk
            }

        '###################### Lint Series Definieren ##########################
        Dim lineSeries As LineSeries

        ' onlyOnChange = 1 selects a StairStepSeries, which holds each value flat until the next
        ' sample instead of sloping between samples; any other value gives a plain LineSeries.
        ' Both turn off tracker interpolation, so the tracker reports only real samples, and both
        ' start hidden when the config is hidden.
        If odk.onlyOnChange = 1 Then
            lineSeries = New StairStepSeries() With {
                .Title = odk.bez,
                .CanTrackerInterpolatePoints = False,
                 .Color = ColorParser.ParseStringColorToOxyColor(colorString),
                .StrokeThickness = diagdk.LineThickness,
                .Tag = odk,
                 .IsVisible = Not diagdk.IsHidden
             }
        Else
            lineSeries = New LineSeries() With {
                .Title = odk.bez,
                .CanTrackerInterpolatePoints = False,
                .Color = ColorParser.ParseStringColorToOxyColor(colorString),
                .StrokeThickness = diagdk.LineThickness,
                .Tag = odk,
                 .IsVisible = Not diagdk.IsHidden
                }
        End If


        '##############################################################################
        'Store Legend Entry in Wrapper

        Dim createdLegendEntry As New clsDiagramLegendEntry(diagdk) With {
            .EntryTextColorBrush = ColorParser.ParseStringColorToBrush(settings.LegendFontColorString)
            }

        ' The wrapper ties the data config, highlight ellipse, series and legend entry together
        ' under the config's sName. SetHighlights, both UpdateData overloads and the change
        ' handlers all look series up by this key.
        Dim diagramSeriesWrapper As New clsDiagramSeriesWrapper With {
                .DK = odk,
                .DKSName = odk.sName,
                .HighlightItem = myX,
                .Series = lineSeries,
                .LegendEntry = createdLegendEntry
        }
        Me.DiagramSeries.Add(diagramSeriesWrapper.DKSName, diagramSeriesWrapper)
        ' The ellipse stays collapsed until DrawHighlight positions and shows it.
        Me.HighlightElementControl.Children.Add(myX)


        MyModel.Series.Add(lineSeries)

    End Sub

    ''' <summary>
    ''' Loads data for one series by sName. Nothing happens for a null name, an unregistered name,
    ''' null data or a series that is not an ItemsSeries.
    ''' </summary>
    Public Overrides Sub UpdateData(Optional dksname As String = Nothing, Optional data As List(Of clsValueDate) = Nothing, Optional appendData As Boolean = False)
        MyBase.UpdateData(dksname, data, appendData)
        If Not dksname Is Nothing AndAlso DiagramSeries.ContainsKey(dksname) AndAlso Not data Is Nothing Then
            Dim myseries As OxyPlot.Series.Series = DiagramSeries(dksname).Series
            If Not myseries Is Nothing AndAlso TypeOf myseries Is ItemsSeries Then
                ' With appendData the points shown so far come first, so the new samples add to
                ' them and the range below spans both.
                Dim shown = TryCast(CType(myseries, ItemsSeries).ItemsSource, IEnumerable(Of DataPoint))
                If appendData AndAlso shown IsNot Nothing Then data = shown.Select(Function(p) New clsValueDate With {.Datum = DateTimeAxis.ToDateTime(p.X), .WertNumeric = p.Y}).Concat(data).ToList()

                ' UpdateSeries replaces ItemsSource with a projection of the whole list, so with
                ' appendData the series is rebuilt from old plus new points rather than extended
                ' in place.
                UpdateSeries(myseries, data)
                'invalidate highlights (and remove highlight elements from control)
                RemoveHighlights()

                ' Empty data leaves the absolute limits as they were, but the model is still
                ' refreshed. Otherwise the limits become the earliest and latest dates of this
                ' series alone, even if other series span more.
                If data.Count > 0 Then
                    Dim minDate As Date = data.Min(Function(x) x.Datum)
                    Dim maxDate As Date = data.Max(Function(x) x.Datum)

                    SetAbsoluteMinAndMax(DateTimeAxis.ToDouble(minDate), DateTimeAxis.ToDouble(maxDate))
                End If

                InvalidateModel(True)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads several series in one pass and sets the absolute X limits to the overall earliest and
    ''' latest dates across all non-empty lists.
    ''' </summary>
    Public Overrides Sub UpdateData(keyVals As Dictionary(Of String, List(Of clsValueDate)))
        MyBase.UpdateData(keyVals)

        ' Start values any real date will beat; they survive only when no list held data.
        Dim minDate As Date = Date.MaxValue
        Dim maxDate As Date = Date.MinValue


        If Not keyVals Is Nothing Then
            For Each kvp In keyVals

                Dim sName As String = kvp.Key
                Dim data As List(Of clsValueDate) = kvp.Value.ToList

                ' The lookup uses Item directly, so each key in keyVals is expected to be a
                ' registered series name.
                Dim diagramSeriesWrapper As clsDiagramSeriesWrapper = DiagramSeries.Item(sName)

                If Not diagramSeriesWrapper Is Nothing Then

                    Dim mySeries As OxyPlot.Series.Series = diagramSeriesWrapper.Series

                    If Not mySeries Is Nothing Then
                        UpdateSeries(mySeries, data)

                        If data.Count > 0 Then
                            Dim valueMinDate As Date = data.Min(Function(x) x.Datum)
                            Dim valueMaxDate As Date = data.Max(Function(x) x.Datum)

                            If valueMinDate < minDate Then
                                minDate = valueMinDate
                            End If
                            If valueMaxDate > maxDate Then
                                maxDate = valueMaxDate
                            End If

                        End If

                    End If

                End If

            Next
        End If


        ' Example: with no data at all minDate is still MaxValue and maxDate MinValue, so the
        ' range becomes MinValue..MaxValue, the full date span, rather than an inverted one.
        Dim adjustedMinDate As Date = If(minDate = Date.MaxValue, Date.MinValue, minDate)
        Dim adjustedMaxDate As Date = If(maxDate = Date.MinValue, Date.MaxValue, maxDate)

        ' The summary line with series count and date range is built every time but logged only in
        ' the debugger build.
        Dim infotext As String = String.Format(SiMon_Languages.Resources.line_chart_updated, "LineChart", If(keyVals Is Nothing, 0, keyVals.Keys.Count), adjustedMinDate, adjustedMaxDate)
        If AppSettings._DebuggerVersion Then Logging.LogInfo(infotext)

        SetAbsoluteMinAndMax(DateTimeAxis.ToDouble(adjustedMinDate), DateTimeAxis.ToDouble(adjustedMaxDate))

        InvalidateModel(True)

    End Sub

    ''' <summary>
    ''' Series that are not ItemsSeries are ignored. The points are a LINQ Select over data with
    ''' deferred execution, so OxyPlot recomputes them from the list each time it enumerates
    ''' ItemsSource.
    ''' </summary>
    Private Sub UpdateSeries(series As OxyPlot.Series.Series, data As List(Of clsValueDate))
        If Not series Is Nothing AndAlso TypeOf series Is ItemsSeries Then
            Dim lineSeries As ItemsSeries = series
            Dim points = data.Select(Function(x) New DataPoint(DateTimeAxis.ToDouble(x.Datum), x.WertNumeric))
            Dim s As Object = lineSeries.ItemsSource
            lineSeries.ItemsSource = points
        End If
    End Sub


    ''' <summary>
    ''' True only when the X axis is a DateTimeAxis and dp.X lies within its visible range, ends
    ''' included. Any other axis type or an error gives False.
    ''' </summary>
    Protected Overrides Function IsDataPointVisible(dp As DataPoint) As Boolean
        Try
            Dim xAxis As Axis = GetCurrentXAxis()
            If TypeOf xAxis Is DateTimeAxis Then
                Dim DTA As DateTimeAxis = xAxis
                Return DTA.ActualMinimum <= dp.X AndAlso dp.X <= DTA.ActualMaximum
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Converts the screen position to data coordinates once, then for each registered series finds
    ''' the sample nearest in X only and, if visible, shows its ellipse and writes its date and
    ''' value into the legend.
    ''' </summary>
    Public Overrides Sub SetHighlights(pos As ScreenPoint)
        MyBase.SetHighlights(pos)

        Dim diagSysPos As DataPoint = InverseTransform(pos)
        Dim nearestPoint As DataPoint?

        Dim definedDK As ObservableCollection(Of clsDiagramDataKonfig) = CurrentSettings.DatakonfigCollection


        For Each kvp As KeyValuePair(Of String, clsDiagramSeriesWrapper) In DiagramSeries

            Dim sname As String = kvp.Key


            Dim seriesWrapper As clsDiagramSeriesWrapper = kvp.Value
            Dim series As OxyPlot.Series.Series = seriesWrapper.Series

            '##################### Alle Linienserien Hidden Ausgeschlossen ######################
            Dim dk = definedDK.FirstOrDefault(Function(item) item.DKSName.Equals(sname))
            ' A series with no matching config is still highlighted; only a config marked IsHidden
            ' excludes it.
            If dk Is Nothing OrElse Not dk.IsHidden Then

                If Not series Is Nothing AndAlso TypeOf series Is LineSeries Then
                    Dim scatterSeries As LineSeries = series
                    nearestPoint = GetNearestLineSeriesPointFromX(scatterSeries, diagSysPos.X)
                    ' Points outside the visible X range are neither highlighted nor written to
                    ' the legend. This method does not hide an ellipse shown earlier.
                    If nearestPoint.HasValue AndAlso IsDataPointVisible(nearestPoint.Value) Then

                        DrawHighlight(seriesWrapper, nearestPoint)

                        'Update Legend
                        Dim sX As String = DateTimeAxis.ToDateTime(nearestPoint.Value.X).ToString
                        Dim sY As String = nearestPoint.Value.Y.ToString
                        UpdateLegend(seriesWrapper, sX, sY)

                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Linear scan over all points through Aggregate, comparing X distance only. On equal distance
    ''' the later point wins because the comparison is strict; example: X = 5 with points at 3 and 7
    ''' returns the point at 7. A null series or empty source gives Nothing.
    ''' </summary>
    Private Function GetNearestLineSeriesPointFromX(series As LineSeries, X As Double) As DataPoint?
        If series Is Nothing Then Return Nothing
        ' ItemsSource must hold DataPoints, as UpdateSeries sets it, or this cast fails.
        Dim scatterPoints = CType(series.ItemsSource, IEnumerable(Of DataPoint))
        If scatterPoints Is Nothing OrElse Not scatterPoints.Any Then Return Nothing
        Return scatterPoints.Aggregate(Function(a As DataPoint, b As DataPoint) If(Math.Abs(a.X - X) < Math.Abs(b.X - X), a, b))

    End Function
    ''' <summary>
    ''' Moves the wrapper's ellipse onto the screen position of one data point. It leaves the
    ''' ellipse unchanged if there is no point, no transform or the point lies outside the plot
    ''' area.
    ''' </summary>
    Private Sub DrawHighlight(seriesWrapper As clsDiagramSeriesWrapper, dataPoint As DataPoint?)
        If Not seriesWrapper Is Nothing AndAlso dataPoint.HasValue Then
            Try
                Dim series As OxyPlot.Series.Series = seriesWrapper.Series
                If series Is Nothing Then Exit Sub
                Dim screenPoint As ScreenPoint? = TransformDataPointToScreenPoint(series, dataPoint.Value)
                If Not screenPoint.HasValue Then Exit Sub

                Dim screenposi As ScreenPoint = screenPoint.Value

                If Not MyModel.PlotArea.Contains(screenposi) Then Exit Sub

                Dim HI = seriesWrapper.HighlightItem
                ' Offsetting by half the size centres the ellipse on the point; example: screen
                ' point (100, 50) with the 14-pixel ellipse gives margin (93, 43, 0, 0).
                HI.Margin = New Thickness(screenposi.X - (HI.Width / 2), screenposi.Y - (HI.Height / 2), 0, 0)
                HI.Visibility = Visibility.Visible

            Catch ex As Exception
                Logging.LogError(ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns the wrapper's series only when it is a LineSeries, including StairStepSeries;
    ''' otherwise Nothing.
    ''' </summary>
    Private Function GetLineSeries(seriesWrapper As clsDiagramSeriesWrapper) As LineSeries
        If seriesWrapper Is Nothing Then Return Nothing
        Dim s As OxyPlot.Series.Series = seriesWrapper.Series
        If s Is Nothing OrElse Not TypeOf s Is LineSeries Then Return Nothing
        Return s
    End Function

    Protected Overrides Sub HandleMouseLeftDown(e As MouseButtonEventArgs)
        Try
            Dim firstClickPos As Point = e.GetPosition(PlotGrid)  'setup the selection rectangle
            _SelectionStartPoint = firstClickPos
            _SelectionEndPoint = firstClickPos
            ' The rectangle starts with zero width at the click X. Its vertical margins of 20 keep
            ' it shorter than the plot, matching the SelectionGrid default.
            SelectionGrid.Margin = New Thickness(firstClickPos.X, 20, 0, 20)
            SelectionGrid.Width = 0
            SelectionGrid.Fill = ColorParser.ParseStringColorToBrush("LimeGreen", 128)
            SelectionGrid.Visibility = Visibility.Visible
            _CurrentlySelecting = True  'Now setup for either selecting or panning (unless we move massively without 1st releasing the mouse)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Starts panning from the press position and clears highlights, so ellipses do not stay at
    ''' stale positions while the axis moves.
    ''' </summary>
    Protected Overrides Sub HandleMouseRightDown(e As MouseButtonEventArgs)
        Try
            _CurrentlyPanning = True
            _PanningStartPoint = e.GetPosition(PlotGrid)
            RemoveHighlights()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Protected Overrides Sub HandleMouseMove(e As MouseEventArgs)
        Try
            Dim currPoint As Point = e.GetPosition(PlotGrid)
            ' The navigation line follows the pointer X in every mode, including during a
            ' selection or pan.
            NavigationBar.Margin = New Thickness(currPoint.X, 0, 0, 0)
            NavigationBar.Visibility = Visibility.Visible
            If _CurrentlySelecting Then
                'Update size of selection rectangle according to how far mouse has moved from starting point
                If currPoint.X > _SelectionStartPoint.X Then
                    Dim offsetX = currPoint.X - _SelectionStartPoint.X
                    SelectionGrid.Margin = New Thickness(_SelectionStartPoint.X, 20, 0, 20)
                    SelectionGrid.Width = offsetX
                ElseIf currPoint.X < _SelectionStartPoint.X Then
                    SelectionGrid.Margin = New Thickness(currPoint.X, 20, 0, 20)
                    SelectionGrid.Width = _SelectionStartPoint.X - currPoint.X
                End If
                _SelectionEndPoint = currPoint  ' Store user's current selection endpoint
            ElseIf _CurrentlyPanning Then
                'Pan plot according to the distance the mouse has moved

                Dim xAxis As Axis = GetCurrentXAxis()
                If xAxis Is Nothing Then Exit Sub

                ' Pans by the pixel change since the previous move and then resets the start
                ' point, so each move pans only by its own step; example: moves from 200 to 205 to
                ' 212 pan by 5 and then by 7.
                Dim mDiff As Double = currPoint.X - _PanningStartPoint.X
                xAxis.Pan(mDiff)
                MainModel_PlotView.InvalidatePlot(False)
                _PanningStartPoint = currPoint

                CalculateAndUpdateScrollbarValues()

            Else

                '############## Highlight on Mouse ##############

                Dim screenpoint As ScreenPoint = New ScreenPoint(currPoint.X, currPoint.Y)
                ' Highlights follow the pointer only when neither selecting nor panning.
                SetHighlights(screenpoint)

            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Protected Overrides Sub HandleMouseLeftUp(e As MouseButtonEventArgs)

        Try

            If _CurrentlySelecting Then

                Dim xAxis As Axis = GetCurrentXAxis()
                Dim yAxis As Axis = GetCurrentYAxis()

                ' Both pixel ends are turned into X axis values, and the smaller becomes the zoom
                ' minimum whichever way the user dragged. Equal values mean a click without a
                ' drag, which only clears the flag and hides the rectangle, with no zoom or scroll
                ' bar update.
                Dim selectionStartValue As Double = PointToPlotModelXValue(_SelectionStartPoint, xAxis, yAxis)
                Dim selectionEndValue As Double = PointToPlotModelXValue(_SelectionEndPoint, xAxis, yAxis)

                If selectionStartValue < selectionEndValue Then
                    xAxis.Zoom(selectionStartValue, selectionEndValue)
                ElseIf selectionStartValue > selectionEndValue Then
                    xAxis.Zoom(selectionEndValue, selectionStartValue)
                Else
                    'Clicked but not moved - reset
                    SelectionGrid.Visibility = Visibility.Collapsed
                    _CurrentlySelecting = False
                    Exit Sub
                End If
                MyModel.InvalidatePlot(False)    'zoom in and redraw

                ' Recomputed after the zoom so the thumb reflects the narrower range.
                CalculateAndUpdateScrollbarValues()

                SelectionGrid.Width = 0  'reset selection grid
                SelectionGrid.Visibility = Visibility.Collapsed
                _CurrentlySelecting = False
                RemoveHighlights()
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaving first commits or clears any selection and hides the overlays; the X axis then goes
    ''' back to its unzoomed range.
    ''' </summary>
    Protected Overrides Sub HandleMouseLeftDouble()
        Try
            HandleMouseLeave()
            ResetZoom()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Protected Overrides Sub HandleMouseRightUp(e As MouseButtonEventArgs)
        Try
            If _CurrentlyPanning Then
                _CurrentlyPanning = False
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An active selection is committed as a zoom instead of being dropped. HandleMouseLeftUp does
    ''' not read its argument, so passing Nothing is enough.
    ''' </summary>
    Protected Overrides Sub HandleMouseLeave()
        Try
            If _CurrentlySelecting Then
                'Commit the zoom
                HandleMouseLeftUp(Nothing)
            End If
            _CurrentlyPanning = False  'Stop selecting and panning
            _CurrentlySelecting = False
            SelectionGrid.Visibility = Visibility.Collapsed  'hide the selection rectangle
            NavigationBar.Visibility = Visibility.Collapsed

            RemoveHighlights()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The wheel event is forwarded to the plot view, whose own handling zooms the axis; the scroll
    ''' bar is recomputed afterwards from the new range.
    ''' </summary>
    Protected Overrides Sub HandleMouseWheel(e As MouseWheelEventArgs)
        Try
            RemoveHighlights()
            MainModel_PlotView.RaiseEvent(e)  'this will zoom in/out
            CalculateAndUpdateScrollbarValues()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the X axis's visible and absolute ranges and passes the resulting thumb size and
    ''' position to the scroll bar. It does nothing when there is no X axis.
    ''' </summary>
    Private Sub CalculateAndUpdateScrollbarValues()
        Try
            Dim xAxis As Axis = GetCurrentXAxis()
            If xAxis Is Nothing Then Exit Sub

            Dim zoomFactor As Double = CalculateZoomFactor(xAxis)
            Dim position As Double = CalculatePosition(xAxis)

            UpdateScrollBar(zoomFactor, position)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fraction of the absolute range currently visible; example: absolute 0..100 with a visible
    ''' 20..40 gives 0.2. Errors are logged and rethrown so the caller's handler sees them.
    ''' </summary>
    Private Function CalculateZoomFactor(myAxis As Axis) As Double
        Try
            Dim absoluteDifference As Double = myAxis.AbsoluteMaximum - myAxis.AbsoluteMinimum
            Dim actualDifference As Double = myAxis.ActualMaximum - myAxis.ActualMinimum
            Dim zoomFactor = actualDifference / absoluteDifference
            Return zoomFactor
        Catch ex As Exception
            Logging.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Where the view starts, as a fraction of the room it has to move in; example: absolute 0..100
    ''' with a visible 20..40 gives a relative minimum of 0.2, a gap of 0.6 after the view, a view
    ''' size of 0.2 and position 0.2 / 0.8 = 0.25.
    ''' </summary>
    Private Function CalculatePosition(myAxis As Axis) As Double
        Try
            Dim absoluteDifference As Double = myAxis.AbsoluteMaximum - myAxis.AbsoluteMinimum
            Dim actualMax As Double = myAxis.ActualMaximum
            Dim actualMin As Double = myAxis.ActualMinimum
            Dim tolerance As Double = 0

            If Math.Abs(myAxis.ActualMinimum - myAxis.AbsoluteMinimum) < tolerance Then
                'all the way to the start, then the bar should be at position 0
                Return 0
            ElseIf Math.Abs(myAxis.ActualMaximum - myAxis.AbsoluteMaximum) < tolerance Then
                'all the way to the end, then the bar should be at position 1
                Return 1
            Else
                'this is the harder part
                'We need to find the position such that
                'actualMin =  (1 - position) * absoluteMin + position * absoluteMax
                'actualMax =  (1 - position) * absoluteMin + position * absoluteMax + viewportsize * zoomFactor

                Dim relativeActualMinimum As Double = (myAxis.ActualMinimum - myAxis.AbsoluteMinimum) / absoluteDifference
                Dim relativeViewportMaximum As Double = (myAxis.AbsoluteMaximum - myAxis.ActualMaximum) / absoluteDifference
                ' This equals the value CalculateZoomFactor returns, since both are the visible
                ' width over the absolute width.
                Dim relativeViewportSize As Double = 1 - relativeViewportMaximum - relativeActualMinimum

                'position = relativeActualMinimum/ (1 - relativeViewportSize)
                Return relativeActualMinimum / (1 - relativeViewportSize)

            End If
        Catch ex As Exception
            Logging.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The position is written only in the middle branch. A factor of 1 or more sets the viewport
    ''' to Double.MaxValue so the thumb fills the track, and a factor of exactly 0 also lands there.
    ''' WPF sizes the thumb as ViewportSize / (range + ViewportSize), so with a range of 1 a factor
    ''' of 0.2 gives 0.25 and a thumb covering 0.25 / 1.25, which is 20% of the track.
    ''' </summary>
    Private Sub UpdateScrollBar(zoomFactor As Double, position As Double)
        Try

            If zoomFactor < 0 Then
                ' size is already small, cannot decrease more
                OxyPlot_ScrollBar.ViewportSize = 0
            ElseIf 0 < zoomFactor AndAlso zoomFactor < 1 Then
                'size is smaller than 1, can change proportionately
                'f = zoomFactor / (1-zoomFactor)
                'Example: zoomFactor = 20% / (1 - 20%)  --> f = 0.25 ... mmh, 25%
                OxyPlot_ScrollBar.ViewportSize = zoomFactor / (1 - zoomFactor)
                OxyPlot_ScrollBar.Value = position
            Else
                'zoomFactor >= 1 ==> viewportsize maximum already at 100%
                OxyPlot_ScrollBar.ViewportSize = Double.MaxValue
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inverts CalculatePosition and keeps the current visible width. The relative minimum is the
    ''' new value times (1 − zoom factor); example: absolute 0..100, factor 0.2 and new value 0.25
    ''' give a relative minimum of 0.2, so the axis zooms to 20..40.
    ''' </summary>
    Private Sub OxyPlot_ScrollBar_Scroll(sender As Object, e As System.Windows.Controls.Primitives.ScrollEventArgs)
        Try
            Dim myAxis As Axis = GetCurrentXAxis()
            If myAxis Is Nothing Then Exit Sub
            Dim position As Double = e.NewValue

            Dim zoomfactor As Double = CalculateZoomFactor(myAxis)

            'position = relativeActualMinimum/ (1 - zoomfactor)
            'position * (1-zoomfactor) = relativeActualMinimum
            '(1-zoomfactor) = relativeActualMinimum /  position

            Dim absoluteDifference As Double = myAxis.AbsoluteMaximum - myAxis.AbsoluteMinimum

            Dim relativeActualMinimum As Double = position - position * zoomfactor 'relative minimum...zwischen 0 und 1
            Dim actualValueMin As Double = absoluteDifference * relativeActualMinimum + myAxis.AbsoluteMinimum
            ' Holds the visible width, not a maximum; it is added to the minimum when zooming.
            Dim actualValueMax As Double = absoluteDifference * zoomfactor

            myAxis.Zoom(actualValueMin, actualValueMax + actualValueMin)
            MyModel.InvalidatePlot(False)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' setzt neue Minimal- und Maximal-Werte. automatische Berechnung z.B. bei Zoom
    ''' </summary>
    ''' <param name="newMinNullable">neuer Minimum X-Wert (Nullable: ist der Wert nicht gesetzt, wird Date.MinValue verwendet)</param>
    ''' <param name="newMaxNullable">neuer Maximum X-Wert (Nullable: ist der Wert nicht gesetzt, wird Date.MaxValue verwendet)</param>
    ''' <remarks>Abhängigkeiten: IsAxisZoomed</remarks>
    Private Sub SetAbsoluteMinAndMax(newMinNullable As Double?, newMaxNullable As Double?, Optional forceRefresh As Boolean = False)
        Try


            Dim newMin As Double = If(newMinNullable, DateTimeAxis.ToDouble(Date.MinValue))
            Dim newMax As Double = If(newMaxNullable, DateTimeAxis.ToDouble(Date.MaxValue))

            ' Both zero, or an empty or inverted range, falls back to the full date range;
            ' example: a single sample makes min equal max, so the axis spans all dates.
            If (newMin = 0 And newMax = 0) OrElse newMin >= newMax Then
                newMin = DateTimeAxis.ToDouble(Date.MinValue)
                newMax = DateTimeAxis.ToDouble(Date.MaxValue)
            End If

            If Me.MyModel Is Nothing OrElse Me.MyModel.Axes Is Nothing OrElse Me.MyModel.Axes.Count = 0 Then Exit Sub

            Dim currAxis As Axis = GetCurrentXAxis()
            ' DateTimeAxis derives from LinearAxis, so the date X axis passes this check.
            If currAxis Is Nothing OrElse Not TypeOf currAxis Is LinearAxis Then
                Exit Sub
            End If

            Dim la As LinearAxis = currAxis

            ' Runs later on the UI dispatcher. The zoom state is read before the limits change: a
            ' zoomed view keeps its range unless forceRefresh is set, while an unzoomed view is
            ' zoomed to the new full span and refreshed.
            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           Dim wasZoomed As Boolean = IsAxisZoomed(la)

                                                           la.AbsoluteMaximum = newMax
                                                           la.AbsoluteMinimum = newMin
                                                           If Not wasZoomed OrElse forceRefresh Then
                                                               la.Zoom(newMin, newMax)
                                                               InvalidateModel(True)
                                                           End If
                                                       End Sub)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Axis.Reset drops any zoom and pan on the X axis; the model is then refreshed and the scroll
    ''' bar recomputed from the reset range.
    ''' </summary>
    Private Sub ResetZoom()
        Try
            GetCurrentXAxis().Reset()
            InvalidateModel(True)
            CalculateAndUpdateScrollbarValues()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

End Class
