' Provides the bindable state of one diagram legend row: its title, its colors, the current X and
' Y value texts with a unit, and whether its series is hidden. Each setter stores the value and
' raises PropertyChanged so WPF bindings update, and changing the hidden flag also raises
' LegendRefreshRequest. clsDiagramSeriesWrapper groups an entry with its data configuration, its
' OxyPlot series and its highlight element.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports PelnoVia
Imports System.Windows
Imports System.Windows.Media

Public Class clsDiagramLegendEntry
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised from the IsCurrentlyHidden setter after PropertyChanged, so listeners can rebuild the
    ''' legend.
    ''' </summary>
    Public Event LegendRefreshRequest As EventHandler

    Private _DiagramDK As clsDiagramDataKonfig

    Public Property DiagramDK As clsDiagramDataKonfig
        Get
            Return _DiagramDK
        End Get
        Set(value As clsDiagramDataKonfig)
            _DiagramDK = value
            RaisePropertyChanged("DiagramDK")
        End Set
    End Property

    Private _EntryTitle As String

    Public Property EntryTitle As String
        Get
            Return _EntryTitle
        End Get
        Set(value As String)
            _EntryTitle = value
            RaisePropertyChanged("EntryTitle")
        End Set
    End Property

    Private _EntryTextColorBrush As SolidColorBrush

    Public Property EntryTextColorBrush As SolidColorBrush
        Get
            Return _EntryTextColorBrush
        End Get
        Set(value As SolidColorBrush)
            _EntryTextColorBrush = value
            RaisePropertyChanged("EntryTextColorBrush")
        End Set
    End Property

    Private _EntryColorString As String

    Public Property EntryColorString As String
        Get
            Return _EntryColorString
        End Get
        Set(value As String)
            _EntryColorString = value
            RaisePropertyChanged("EntryColorString")
        End Set
    End Property

    Private _EntryBrushColor As SolidColorBrush

    Public Property EntryBrushColor As SolidColorBrush
        Get
            Return _EntryBrushColor
        End Get
        Set(value As SolidColorBrush)
            _EntryBrushColor = value
            RaisePropertyChanged("EntryBrushColor")
        End Set
    End Property

    Private _X As String

    Public Property X As String
        Get
            Return _X
        End Get
        Set(Value As String)
            _X = Value
            RaisePropertyChanged("X")
        End Set
    End Property

    Private _Y As String

    Public Property Y As String
        Get
            Return _Y
        End Get
        Set(Value As String)
            _Y = Value
            RaisePropertyChanged("Y")
        End Set
    End Property

    Private _ValueUnit As String

    Public Property ValueUnit As String
        Get
            Return _ValueUnit
        End Get
        Set(Value As String)
            _ValueUnit = Value
            RaisePropertyChanged("ValueUnit")
        End Set
    End Property

    Private _IsCurrentlyHidden As Boolean

    Public Property IsCurrentlyHidden As Boolean
        Get
            Return _IsCurrentlyHidden
        End Get
        Set(value As Boolean)
            _IsCurrentlyHidden = value
            RaisePropertyChanged("IsCurrentlyHidden")
            ' This fires after the field is stored and bindings are notified, so handlers read the
            ' new value, and it fires on every set, even when the value is unchanged.
            RaiseEvent LegendRefreshRequest(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>
    ''' Writes both fields directly and then raises a single PropertyChanged with no name. WPF
    ''' treats a missing name as every property changed, so one event refreshes all bindings of the
    ''' entry.
    ''' </summary>
    Public Sub UpdateLegendValues(x As String, y As String)
        _X = x
        _Y = y
        RaisePropertyChanged(Nothing)
    End Sub

    Public Sub New(diagdk As clsDiagramDataKonfig)
        MyBase.New()
        Me.DiagramDK = diagdk
        ' The title is copied once from DK.bez and does not follow later changes, and a Nothing
        ' diagdk or DK throws here.
        Me.EntryTitle = diagdk.DK.bez
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The setters pass names explicitly, and a call without a name gets the calling member's name
    ''' through CallerMemberName.
    ''' </summary>
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

''' <summary>
''' Bundles everything belonging to one plotted series so that it can be reached from a single
''' object.
''' </summary>
Public Class clsDiagramSeriesWrapper
    Public Property DKSName As String
    Public Property DK As clsDataKonfig
    Public Property Series As OxyPlot.Series.Series
    Public Property LegendEntry As clsDiagramLegendEntry
    Public Property HighlightItem As FrameworkElement

End Class
