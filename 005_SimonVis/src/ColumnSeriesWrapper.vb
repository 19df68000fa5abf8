' Bundles one column series with its data configuration, raw data points, current column items and
' legend entry.
Option Strict On

Imports OxyPlot
Imports OxyPlot.Series
Imports PelnoVia

Public Class ColumnSeriesWrapper
  Public Property MyDK As clsDataKonfig
  Public Property ValueColl As List(Of DataPoint)
  Public Property CurrValueColl As List(Of ColumnItem)
  Public Property Series As ColumnSeries
  Public Property LegendItem As CustomLegendEntry
End Class
