' Legend entry model that wraps an OxyPlot series and exposes its title and color to WPF binding,
' together with a current value, date and unit. Every settable property raises PropertyChanged
' with its own name, so bound views refresh. The color is read according to SeriesType:
' LineSeries.Color for lines, ColumnSeries.FillColor for bars, transparent otherwise. Setting
' CurrDate also fills the date and time strings, and setting TextColorString also replaces the
' TextColor brush.
Option Strict On

Imports System.ComponentModel
Imports OxyPlot
Imports OxyPlot.Series
Imports System.Windows.Media
Imports OxyPlot.Annotations

Public Class CustomLegendEntry
  Implements INotifyPropertyChanged

  Public Property SeriesType As ChartType

  Public Property Series As OxyPlot.Series.Series
    Set(value As OxyPlot.Series.Series)
      _series = value
      RaisePropertyChanged("Series")
    End Set
    Get
      Return _series
    End Get
  End Property

  ''' <summary>
  ''' SeriesType must match the real class of the assigned series, because each CType cast fails on
  ''' a mismatch.
  ''' </summary>
  Public ReadOnly Property SeriesColor As SolidColorBrush
    Get
      If Me.SeriesType = ChartType.Line Then
        Return ConvertToBrush(CType(_series, LineSeries).Color)
      ElseIf Me.SeriesType = ChartType.Bar Then
        Return ConvertToBrush(CType(_series, ColumnSeries).FillColor)
      Else
        Return Brushes.Transparent
      End If
    End Get
  End Property

  Private _TextColor As SolidColorBrush
  Public Property TextColor As SolidColorBrush
    Set(value As SolidColorBrush)
      ' A Nothing value is ignored, so the old brush stays; the getter falls back to black when
      ' nothing was ever set.
      If Not value Is Nothing Then
        _TextColor = value
        RaisePropertyChanged("TextColor")
      End If
    End Set
    Get
      If _TextColor Is Nothing Then
        _TextColor = Brushes.Black
      End If
      Return _TextColor
    End Get
  End Property

  Public Property TextColorString As String
    Get
      ' A blank value is replaced by the localized resource for black and stored, but the getter
      ' leaves TextColor unchanged.
      If String.IsNullOrWhiteSpace(_TextColorString) Then
        _TextColorString = SiMon_Languages.Resources.black
      End If
      Return _TextColorString
    End Get
    Set(value As String)
      If Not String.IsNullOrWhiteSpace(value) Then
        _TextColorString = value
        ' An unparsable string gives a transparent brush rather than an exception, because
        ' ConvertToBrush catches the failure.
        TextColor = ConvertToBrush(value)
        RaisePropertyChanged("TextColorString")
      End If
    End Set
  End Property

  Public ReadOnly Property SeriesTitle As String
    Get
      ' Needs a series to have been assigned; with none the member access fails.
      Return Me._series.Title
    End Get
  End Property

  Private _series As OxyPlot.Series.Series
  Private _TextColorString As String
  Private _currValue As Double
  Private _currDate As Date
  Private _currDateDateString As String
  Private _currDateTimeString As String
  Private _currValueUnit As String


  Public Property CurrValue As Double
    Get
      Return _currValue
    End Get
    Set(value As Double)
      _currValue = value
      RaisePropertyChanged("CurrValue")
    End Set
  End Property

  Public Property CurrDate As Date
    Get
      Return _currDate
    End Get
    Set(value As Date)
      _currDate = value
      ' "dd.MM.yy" gives a two-digit day, month and year joined by dots, and "HH:mm:ss" gives
      ' 24-hour time; both setters raise their own events before CurrDate's.
      CurrDateDateString = _currDate.ToString("dd.MM.yy")
      CurrDateTimeString = _currDate.ToString("HH:mm:ss")
      RaisePropertyChanged("CurrDate")
    End Set
  End Property

  Public Property CurrDateDateString As String
    Get
      Return _currDateDateString
    End Get
    Set(value As String)
      _currDateDateString = value
      RaisePropertyChanged("CurrDateDateString")
    End Set
  End Property

  Public Property CurrDateTimeString As String
    Get
      Return _currDateTimeString
    End Get
    Set(value As String)
      _currDateTimeString = value
      RaisePropertyChanged("CurrDateTimeString")
    End Set
  End Property

  Public Property CurrValueUnit As String
    Get
      Return _currValueUnit
    End Get
    Set(value As String)
      _currValueUnit = value
      RaisePropertyChanged("CurrValueUnit")
    End Set
  End Property

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Sub RaisePropertyChanged(prop As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
  End Sub

  Private Function ConvertToBrush(color As OxyColor) As SolidColorBrush
    Try
      Dim result As New SolidColorBrush
      ' The alpha and RGB channels are copied one-to-one into a new brush on each call.
      result.Color = System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B)
      Return result
    Catch ex As Exception
      Return Brushes.Transparent
    End Try
  End Function

  Private Function ConvertToBrush(color As String) As SolidColorBrush
    Try
      ' BrushConverter parses colour names and hex notations; a parse failure or a result that is
      ' not a SolidColorBrush both end in the Catch and give transparent.
      Return CType(New BrushConverter().ConvertFromString(color), SolidColorBrush)
    Catch ex As Exception
      Return Brushes.Transparent
    End Try
  End Function


  ''' <summary>
  ''' Selects which series property SeriesColor reads.
  ''' </summary>
  Enum ChartType
    Line = 0
    Bar = 1
  End Enum

End Class
