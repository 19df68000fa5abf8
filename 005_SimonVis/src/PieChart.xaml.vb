' Draws a pie chart in which each added data entry becomes one slice sized by that entry's latest
' value. BeforeBaseInit creates the single PieSeries and adds it to the model, so AddSeries and
' every later update rely on that step having run. AddSeries records each entry twice: a wrapper
' with a legend entry in DiagramSeries under its name, and a slice in a dictionary keyed by the
' configuration object. Value, colour and visibility changes all pass through UpdateSlice, which
' rebuilds that entry's slice, refreshes its legend and then refills the whole series from the
' dictionary.
Imports System.ComponentModel
Imports System.Windows
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Series
Imports PelnoVia
Imports SiMon_CommonControls.WPF.Business
Imports SimonVis.Logging

Public Class PieChart
    Inherits DiagramBase

    ''' <summary>
    ''' The one series holding all slices; Redraw refills it from _PieSliceCollection instead of
    ''' editing single slices.
    ''' </summary>
    Private _PieSeries As PieSeries
    ''' <summary>
    ''' Current slice per data configuration; UpdateSlice finds a key by DKSName with a linear
    ''' search, and adding the same configuration twice throws.
    ''' </summary>
    Private _PieSliceCollection As Dictionary(Of clsDiagramDataKonfig, PieSlice) = New Dictionary(Of clsDiagramDataKonfig, PieSlice)
    ''' <summary>
    ''' Taken around every access to _PieSliceCollection; the series itself is edited outside it.
    ''' </summary>
    Private _PieSliceCollectionLock As Object = New Object


    Public Overrides Sub Init(settings As clsDiagramSettings)
        MyBase.Init(settings)
    End Sub

    Public Overrides Sub BeforeBaseInit(settings As clsDiagramSettings)
        MyBase.BeforeBaseInit(settings)

        _PieSeries = New PieSeries With {
            .StrokeThickness = 2.0,
            .AngleSpan = 360,
            .StartAngle = 0,
            .InnerDiameter = 0,
            .InsideLabelPosition = 0.8
        }
        MyModel.Series.Add(_PieSeries)


    End Sub

    Public Overrides Sub InitAxes(settings As clsDiagramSettings)
        'Da das Kuchendiagramm keine Achsen nutzt, müssen diese bei einem Umschalten auf ein anderes Diagramm requested werden

    End Sub

    Public Overrides Sub AddSeries(settings As clsDiagramSettings, diagdk As clsDiagramDataKonfig)
        MyBase.AddSeries(settings, diagdk)

        Dim dk = diagdk.DK
        Dim dkscolor = diagdk.DiagramColorString
        Dim dksname = diagdk.DKSName

        Dim slice = CreatePieSlice(diagdk)

        Dim legendEntry = New clsDiagramLegendEntry(diagdk) With {
                .EntryTextColorBrush = ColorParser.ParseStringColorToBrush(settings.LegendFontColorString, Nothing),
                .X = dk.lastvalueupdate(True, 1).ToString,
                .Y = dk.LastValue
                }

        Dim seriesWrapper = New clsDiagramSeriesWrapper With {
            .DK = dk,
            .DKSName = dksname,
            .Series = _PieSeries,
            .LegendEntry = legendEntry}

        DiagramSeries.Add(dksname, seriesWrapper)

        SyncLock _PieSliceCollectionLock
            _PieSliceCollection.Add(diagdk, slice)
        End SyncLock

        ' Appended directly so the slice shows before any redraw; a hidden entry still gets a
        ' slice here, valued 0 by CreatePieSlice.
        _PieSeries.Slices.Add(slice)

    End Sub


    ''' <summary>
    ''' Hidden entries and entries without a numeric last value get 0, e.g. a last value of 12.5
    ''' gives a slice of 12.5 when shown and 0 when hidden.
    ''' </summary>
    Private Function CreatePieSlice(diagdk As clsDiagramDataKonfig) As PieSlice
        Dim dkscolor = diagdk.DiagramColorString
        Dim tmpLastValue = GetDKLastValueAsDouble(diagdk.DK)
        Return New PieSlice(diagdk.DKSName, If(tmpLastValue.HasValue AndAlso Not diagdk.IsHidden, tmpLastValue.Value, 0)) With {.Fill = ColorParser.ParseStringColorToOxyColor(dkscolor)}
    End Function

    Public Overrides Sub SetHighlights(pos As ScreenPoint)
        MyBase.SetHighlights(pos)
    End Sub

    Public Overrides Sub UpdateData(Optional dksname As String = Nothing, Optional data As List(Of clsValueDate) = Nothing, Optional appendData As Boolean = False)
        MyBase.UpdateData(dksname, data, appendData)

        If dksname Is Nothing Then
            Dim updateList As List(Of clsDiagramDataKonfig) = New List(Of clsDiagramDataKonfig)

            ' Keys are copied first because UpdateSlice replaces dictionary values, which would
            ' break an enumeration over the live collection.
            SyncLock _PieSliceCollectionLock
                updateList.AddRange(_PieSliceCollection.Keys)
            End SyncLock

            For Each d In updateList
                UpdateSlice(d.DKSName)
            Next
        Else
            UpdateSlice(dksname)
        End If

    End Sub

    Private Sub UpdateSlice(dksname As String)
        Dim diagdk As clsDiagramDataKonfig = Nothing

        SyncLock _PieSliceCollectionLock
            ' The first entry with that name wins; an unknown name ends the update without any
            ' change.
            diagdk = _PieSliceCollection.Keys.FirstOrDefault(Function(x) x.DKSName.Equals(dksname))
        End SyncLock

        If diagdk Is Nothing Then Return

        Dim dk = diagdk.DK
        Dim lastUpdate = dk.lastvalueupdate(True, 1).ToString
        Dim lastValue = GetDKLastValueAsDouble(dk)

        ' A new slice replaces the old one instead of being edited, so colour, value and hidden
        ' state are all read again.
        Dim slice = CreatePieSlice(diagdk)
        If slice Is Nothing Then Return

        SyncLock _PieSliceCollectionLock
            _PieSliceCollection(diagdk) = slice
        End SyncLock

        Dim p = DiagramSeries(dksname)

        UpdateLegend(p, lastUpdate, lastValue.ToString)

        Redraw()
    End Sub

    Private Sub Redraw()
        ' Cleared and refilled so hidden entries drop out and the slices follow the dictionary's
        ' order.
        _PieSeries.Slices.Clear()
        Dim colliness As List(Of PieSlice) = New List(Of PieSlice)

        SyncLock _PieSliceCollectionLock
            colliness.AddRange(_PieSliceCollection.Where(Function(x) Not x.Key.IsHidden).[Select](Of PieSlice)(Function(x) x.Value))
        End SyncLock

        For Each s In colliness
            _PieSeries.Slices.Add(s)
        Next

        InvalidateModel(True)

    End Sub

    Protected Overrides Sub DiagramSettingsChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramSettingsChangedHandler(sender, e)
    End Sub

    Protected Overrides Sub DiagramDKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramDKPropertyChangedHandler(sender, e)
    End Sub

    Protected Overrides Sub ChangeSeriesColor(seriesWrapper As clsDiagramSeriesWrapper, colorString As String)
        MyBase.ChangeSeriesColor(seriesWrapper, colorString)
        ' The fill is only set in CreatePieSlice, so the slice must be rebuilt to show the new
        ' colour.
        UpdateSlice(seriesWrapper.DKSName)
    End Sub

    Public Overrides Sub InvalidatePlotView(Optional updateData As Boolean = True)
        MyBase.InvalidatePlotView(updateData)
        ' Queued on the UI dispatcher without waiting, so a refresh can be requested from any
        ' thread.
        Application.Current.Dispatcher.BeginInvoke(Sub() Me.MainModel_PlotView.InvalidatePlot(updateData))

    End Sub

    Protected Overrides Sub SwitchSeriesVisibility(seriesWrapper As clsDiagramSeriesWrapper, isHidden As Boolean)
        MyBase.SwitchSeriesVisibility(seriesWrapper, isHidden)
        ' Once rebuilt, a hidden entry's slice is valued 0 and Redraw leaves it out.
        UpdateSlice(seriesWrapper.DKSName)
    End Sub

    Protected Overrides Sub ChangeHighlightItemColor(seriesWrapper As clsDiagramSeriesWrapper, colorBrush As Media.SolidColorBrush)
        MyBase.ChangeHighlightItemColor(seriesWrapper, colorBrush)
    End Sub

    Protected Overrides Function IsDataPointVisible(dp As DataPoint) As Boolean
        Return MyBase.IsDataPointVisible(dp)
    End Function

End Class
