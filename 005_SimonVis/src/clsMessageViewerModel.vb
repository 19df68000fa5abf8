Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Collections.ObjectModel
Imports PelnoVia
Imports CommunityToolkit.Mvvm.ComponentModel

''' <summary>
''' Display model for one named group of messages. It holds only what is needed for showing and
''' enriching values, not the message actions.
''' </summary>
Public Class clsMeldungCollectionViewerModel
    Inherits ObservableObject
    Implements INotifyPropertyChanged

    ' DS 07.06.2023 - das ist die Datenstruktur zur Anzeige von Meldungen. Hier geht es nicht um die Aktionen, 
    ' sondern nur um die Anzeige und die dafür benötigten Eigenschaften, hauptsächlich die Wertanreicherung

    Private _Name As String
    Private _Meldungen As ObservableCollection(Of clsMeldung)

    'Wertdefinitionen
    Private Property _DPNameNavigationPath As String


    Private _BoolMeldung As Boolean
    Private _BoolText As String
    Private Property _Wert As String

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            ' SetProperty raises PropertyChanged only when the value actually differs.
            SetProperty(_Name, value)
        End Set
    End Property
    Public Property Meldungen() As ObservableCollection(Of clsMeldung)
        Get
            Return _Meldungen
        End Get
        Set(value As ObservableCollection(Of clsMeldung))
            ' Only replacing the whole collection is reported here. Adds and removes inside it are
            ' reported by the ObservableCollection itself.
            SetProperty(_Meldungen, value)
        End Set
    End Property


    Public Sub New(ByVal name As String, ByVal meldungen As ObservableCollection(Of clsMeldung))
        Me.Name = name
        Me.Meldungen = meldungen
    End Sub
End Class

''' <summary>
''' Top-level display list of message groups, sortable by Name.
''' </summary>
Public Class clsMeldungListView
    Inherits ObservableObject
    Implements IComparable

    ' DS 07.06.2023 - Das ist die Datenstruktur zur Anzeige von Meldungen. 
    ' Hier geht es memr um die Anzeige und sonst gar nichts

    Private _Name As String
    Private _Meldungen As ObservableCollection(Of clsMeldungCollectionViewerModel)

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            SetProperty(_Name, value)
        End Set
    End Property
    Public Property Meldungen() As ObservableCollection(Of clsMeldungCollectionViewerModel)
        Get
            Return _Meldungen
        End Get
        Set(value As ObservableCollection(Of clsMeldungCollectionViewerModel))
            SetProperty(_Meldungen, value)
        End Set
    End Property
    Public Sub New(ByVal name As String, ByVal meldungen As ObservableCollection(Of clsMeldungCollectionViewerModel))
        Me.Name = name
        Me.Meldungen = meldungen
    End Sub

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim diagramm = CType(obj, clsMeldungListView)
        ' obj must be a clsMeldungListView with a Name, and Me.Name must be set. Otherwise the
        ' cast or the compare throws. The string comparison is culture-sensitive.
        Return Me.Name.CompareTo(diagramm.Name)
    End Function
End Class
