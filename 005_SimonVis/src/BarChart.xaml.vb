' Shows one column per data series: each series gets its own category on the bottom axis, and its
' column height is the series' latest value. AddSeries registers a wrapper for each series in
' DiagramSeries, keyed by sName. The wrapper holds a hidden highlight rectangle, an OxyPlot
' ColumnSeries and a legend entry. UpdateData rebuilds the categories from all registered
' wrappers, then gives every series a single ColumnItem at its own category index and refreshes
' its legend. Color, visibility and Y-axis limit changes are applied through the base class hooks,
' after the base implementation has run.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Series
Imports SiMon_CommonControls.WPF.Business

Public Class BarChart

    Private ReadOnly _CurrentCategories As List(Of String)
    Private ReadOnly _ColumnSeriesList As List(Of ColumnSeriesWrapper) = New List(Of ColumnSeriesWrapper)
    Private ReadOnly _BarChartLabelAmount As Integer = 5

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Public Overrides Sub Init(settings As clsDiagramSettings)
        MyBase.Init(settings)
    End Sub

    ''' <summary>
    ''' Replaces the X axis with a category axis that starts with a single placeholder category, the
    ''' current time in _DateTimeFormat. UpdateColumnChartValues later swaps in the real category
    ''' list.
    ''' </summary>
    Public Overrides Sub InitAxes(settings As clsDiagramSettings)
        MyBase.InitAxes(settings)

        'add x axis
        Dim showXAxis As Boolean = settings.ShowXAxis
        Dim fontColorString As String = settings.FontColorString
        Dim axislineColorString As String = settings.AxisLineColorString

        'create category axis
        Dim xCategoryAxis As CategoryAxis = New CategoryAxis()
        xCategoryAxis.Position = AxisPosition.Bottom
        xCategoryAxis.IsAxisVisible = showXAxis
        xCategoryAxis.IsTickCentered = True
        xCategoryAxis.ItemsSource = New List(Of String) From {DateTime.Now.ToString(_DateTimeFormat)}
        xCategoryAxis.TextColor = ColorParser.ParseStringColorToOxyColor(fontColorString)
        'add axis to plot
        xCategoryAxis.AbsoluteMinimum = -1
        Me._MyModel.Axes.Add(xCategoryAxis)

    End Sub

    ''' <summary>
    ''' Creates all per-series objects, registers the wrapper under dk.sName, then adds the series
    ''' to the plot model and the highlighter to the overlay canvas.
    ''' </summary>
    Public Overrides Sub AddSeries(settings As clsDiagramSettings, diagdk As clsDiagramDataKonfig)

        Dim dk As PelnoVia.clsDataKonfig = diagdk.DK
        Dim seriesColor As String = diagdk.DiagramColorString

        'initialisiere neue Serie
        'create new column Item for another highlight
        Dim highlightItem As Rectangle = New Rectangle() With {
            .Fill = ColorParser.ParseStringColorToBrush(seriesColor),
            .Tag = dk,
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Left,
            .VerticalAlignment = System.Windows.VerticalAlignment.Top,
            .Margin = New Thickness(0, Me.MyModel.PlotArea.Top, 0, 0),
            .Height = Me.MyModel.PlotArea.Height,
            .Visibility = Visibility.Hidden
        }

        Dim lineSerie As ColumnSeries = New ColumnSeries() With {
        .Title = dk.bez,
        .FillColor = ColorParser.ParseStringColorToOxyColor(seriesColor),
        .Tag = dk,
        .IsVisible = Not diagdk.IsHidden
    }

        Dim legendEntry As clsDiagramLegendEntry = New clsDiagramLegendEntry(diagdk) With {
            .EntryTextColorBrush = ColorParser.ParseStringColorToBrush(settings.LegendFontColorString),
            .X = dk.lastvalueupdate(True).ToString(),
            .Y = dk.LastValue
        }

        'Erzeuge eigenen Wrapper zum Halten der diagramm-relevanten Daten
        Dim dsw As clsDiagramSeriesWrapper = New clsDiagramSeriesWrapper() With {
            .DK = dk,
            .DKSName = dk.sName,
            .HighlightItem = highlightItem,
            .Series = lineSerie,
            .LegendEntry = legendEntry
        }
        Me.DiagramSeries.Add(dsw.DKSName, dsw)

        'add serie to diagramm
        Me.MyModel.Series.Add(lineSerie)

        'add highlighters to canvas
        Me.HighlightElementControl.Children.Add(highlightItem)

    End Sub

    ''' <summary>
    ''' The fill is changed only for a ColumnSeries and a non-blank color string; otherwise the
    ''' existing fill stays.
    ''' </summary>
    Protected Overrides Sub ChangeSeriesColor(seriesWrapper As clsDiagramSeriesWrapper, colorString As String)
        MyBase.ChangeSeriesColor(seriesWrapper, colorString)

        Dim colSeries As ColumnSeries = GetSeries(Of ColumnSeries)(seriesWrapper)

        If colSeries IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(colorString) Then
            'Line-Color
            colSeries.FillColor = ColorParser.ParseStringColorToOxyColor(colorString)
        End If

    End Sub

    Protected Overrides Sub SwitchSeriesVisibility(seriesWrapper As clsDiagramSeriesWrapper, isHidden As Boolean)
        MyBase.SwitchSeriesVisibility(seriesWrapper, isHidden)

        seriesWrapper.Series.IsVisible = Not isHidden

        ' False redraws the model without reloading data, because only visibility changed.
        InvalidateModel(False)
    End Sub

    ''' <summary>
    ''' Category positions are whole indices, so the visible range is rounded inward. For example,
    ''' ActualMinimum -0.5 and ActualMaximum 2.5 give 0..2, so columns 0, 1 and 2 count as visible.
    ''' Any other axis type, or an exception, gives False.
    ''' </summary>
    Protected Overrides Function IsDataPointVisible(dp As DataPoint) As Boolean
        Try
            Dim currentAxis As Axis = GetCurrentXAxis()

            If TypeOf currentAxis Is CategoryAxis Then
                Dim ca As CategoryAxis = CType(currentAxis, CategoryAxis)
                If Math.Ceiling(ca.ActualMinimum) <= dp.X AndAlso dp.X <= Math.Floor(ca.ActualMaximum) Then
                    Return True
                End If
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return False
    End Function

    Protected Overrides Sub DiagramSettingsChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramSettingsChangedHandler(sender, e)

        Try
            If sender Is Nothing OrElse Not TypeOf sender Is clsDiagramSettings Then
                Return
            End If

            Dim settings As clsDiagramSettings = CType(sender, clsDiagramSettings)

            ' Only Y-axis limit changes are handled here; all other property names are left to the
            ' base handler.
            Select Case e.PropertyName
                Case "MinYAxisLimitSet", "MinYAxisLimit", "MaxYAxisLimitSet", "MaxYAxisLimit"
                    SetLinearYAxisMinMaxValues(settings)
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    Public Overrides Sub InvalidatePlotView(Optional updateData As Boolean = True)
        MyBase.InvalidatePlotView(updateData)

        ' The redraw is queued asynchronously on the application dispatcher, so callers on any
        ' thread can request it without touching the view directly.
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       MainModel_PlotView.InvalidatePlot(updateData)
                                                   End Sub)
    End Sub

    Public Overrides Sub UpdateData(Optional dksname As String = Nothing, Optional data As List(Of PelnoVia.clsValueDate) = Nothing, Optional appendData As Boolean = False)
        MyBase.UpdateData(dksname, data, appendData)

        ' Nothing means refresh everything, and a registered name also rebuilds every column,
        ' because the categories depend on all series. Unknown names are ignored.
        If dksname Is Nothing OrElse DiagramSeries.ContainsKey(dksname) Then
            UpdateColumnChartValues()
            InvalidateModel(True)
        End If
    End Sub

    Private Sub UpdateColumnChartValues()

        Try
            ' The categories follow the enumeration order of DiagramSeries. For example, series A
            ' and B give {A:0, B:1}, so B's column sits at x = 1.
            Dim categorieIndexLookup As Dictionary(Of String, Integer) = CreateColumnChartCategories()

            ' With no series registered, the axis keeps its previous categories.
            If categorieIndexLookup Is Nothing OrElse Not categorieIndexLookup.Any() Then
                Return
            End If

            Dim xAxis As Axis = GetCurrentXAxis()

            If xAxis Is Nothing OrElse Not TypeOf xAxis Is CategoryAxis Then
                Return
            End If

            Dim caX As CategoryAxis = CType(xAxis, CategoryAxis)

            caX.ItemsSource = categorieIndexLookup.Select(Function(x) x.Key).ToList()
            ' AbsoluteMaximum is the category count, e.g. 2 for two series. Together with
            ' AbsoluteMinimum -1, this keeps half a category of margin on each side.
            caX.AbsoluteMaximum = categorieIndexLookup.Count

            For Each kv As KeyValuePair(Of String, clsDiagramSeriesWrapper) In DiagramSeries
                Dim dksName As String = kv.Key
                Dim wrapper As clsDiagramSeriesWrapper = kv.Value
                Dim dk As PelnoVia.clsDataKonfig = wrapper.DK
                Dim measuredValueName = dk.sName
                Dim serie As OxyPlot.Series.Series = wrapper.Series

                If serie IsNot Nothing AndAlso TypeOf serie Is ColumnSeries Then
                    Dim cs As ColumnSeries = CType(serie, ColumnSeries)
                    Dim lastUpdate As DateTime = dk.lastvalueupdate(True, 1)
                    Dim lastValue As Double = 0.0

                    ' A series with no last value keeps its previous ItemsSource and legend text.
                    Dim optLastValue As Double? = GetDKLastValueAsDouble(dk)

                    If optLastValue.HasValue Then

                        lastValue = optLastValue.Value

                        ' This lookup relies on DKSName having been set from dk.sName in
                        ' AddSeries, so the key is always present in the lookup.
                        Dim categorieIndex = categorieIndexLookup(measuredValueName)

                        Dim newItem As ColumnItem = New ColumnItem(lastValue, categorieIndex)
                        Dim SourceList As List(Of ColumnItem) = New List(Of ColumnItem) From {newItem}

                        ' Each series gets a new single-item list, so the column is replaced
                        ' rather than accumulated.
                        cs.ItemsSource = SourceList
                        UpdateLegend(wrapper, lastUpdate.ToString(), lastValue.ToString())
                    End If
                End If
            Next

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    Private Function CreateColumnChartCategories() As Dictionary(Of String, Integer)
        Try
            Dim categories As List(Of String) = DiagramSeries.Select(Function(wrapper) wrapper.Value.DKSName).Distinct().ToList()
            ' Maps each distinct name to its position in the list, which becomes its category
            ' index. An exception is logged and yields an empty map.
            Dim indexLookup As Dictionary(Of String, Integer) = Enumerable.Range(0, categories.Count()).ToDictionary(Function(index) categories(index), Function(index) index)
            Return indexLookup
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return New Dictionary(Of String, Integer)
    End Function

    ''' <summary>
    ''' Gives the current Y axis only when it is a LinearAxis, otherwise Nothing.
    ''' </summary>
    Private ReadOnly Property CurrentLinearYAxis As LinearAxis
        Get
            Dim yAxis As Axis = GetCurrentYAxis()
            If yAxis IsNot Nothing AndAlso TypeOf yAxis Is LinearAxis Then
                Return CType(yAxis, LinearAxis)
            End If
            Return Nothing
        End Get
    End Property

End Class
