Imports OxyPlot
Imports OxyPlot.Series
Imports System.Windows
Imports System.Windows.Controls
Imports PelnoVia

''' <summary>
''' just a small class which combines an OxyPlot.Series.Series with an object from SIMON
''' </summary>
''' <remarks></remarks>
Public Class clsDiagramSeriesWrapper
    ''' <summary>
    ''' the OxyPlot series object to display in the corresponding diagram
    ''' </summary>
    ''' <remarks></remarks>
    Public property Series as Series

    ''' <summary>
    ''' if shown beside the half step diagram, there will be no highlighting, just a small marker
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SmallMarker as Marker

    ''' <summary>
    ''' the actual time series
    ''' </summary>
    Public property TimeSeries as clsTimeSeries
    
    ''' <summary>
    ''' a grid as control used to render highlighting or the entrys in the legend for this dataseries
    ''' </summary>
    ''' <remarks></remarks>
    Public property RenderControl as Grid

    ''' <summary>
    ''' a pair of coordinates if diagrambase sets highlights
    ''' </summary>
    Public Property RenderPoint as ScreenPoint

    ''' <summary>
    ''' the legend entry which shall react to highlighting
    ''' </summary>
    Public Property LegendEntry as clsDiagramLegendEntry

    ''' <summary>
    ''' if this item shall react to mouse hovering the diagramm, this is the element to show as the highlight
    ''' </summary>
    Public Property HighlightItem as FrameworkElement

    ''' <summary>
    ''' all data belonging to a single point
    ''' </summary>
    Public Property HighlightValues as String()

    ''' <summary>
    ''' put some wrapping til here to separate our data and the oxyplot objects. easier to manage and you can save data apart of the visualisation
    ''' </summary>
    ''' <param name="nTimeSeries"></param>
    ''' <remarks></remarks>
    Public Sub New(nTimeSeries as clsTimeSeries)
        ' Only the time series is set here. Series, SmallMarker, RenderControl, RenderPoint,
        ' LegendEntry, HighlightItem and HighlightValues stay Nothing until a diagram assigns
        ' them, so code reading them has to allow for Nothing.
        TimeSeries = nTimeSeries
    End Sub

End Class
