' Lists LoggingHelper entries through a collection view sorted newest first, and a double-click
' shows the selected entry's full message in a detail tab. The constructor wraps the caller's
' observable collection in its default view, so entries added later appear in sorted order. The
' double-click handler reads SelectedLoggingItem, not the list's own selection.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input

Public Class winDebugWindow
    Implements INotifyPropertyChanged

    Private _IssueCollectionView As ICollectionView
    Private _SelectedLoggingItem As LoggingHelper
    Public Sub New(issueCollection As ObjectModel.ObservableCollection(Of LoggingHelper))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If issueCollection Is Nothing Then Throw New ArgumentNullException(NameOf(issueCollection))

        ' GetDefaultView returns the shared default view for this collection, so the sort added
        ' below also applies to other bindings on the same collection that use no explicit view.
        Me.IssueCollectionView = CollectionViewSource.GetDefaultView(issueCollection)
        ' "Timestamp" is looked up by name at runtime, so it must match a property name on
        ' LoggingHelper.
        Me.IssueCollectionView.SortDescriptions.Add(New SortDescription("Timestamp", ListSortDirection.Descending))
    End Sub

    Public Property IssueCollectionView As ICollectionView
        Get
            Return _IssueCollectionView
        End Get
        Set(value As ICollectionView)
            _IssueCollectionView = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property SelectedLoggingItem As LoggingHelper
        Get
            Return _SelectedLoggingItem
        End Get
        Set(value As LoggingHelper)
            _SelectedLoggingItem = value
            RaisePropertyChanged()
        End Set
    End Property

    Private Sub Item_ListView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim selctedItem = SelectedLoggingItem
        ' Nothing happens when no item is selected.
        If selctedItem Is Nothing = False Then
            Detail_Editor.Text = selctedItem.FullMessage
            ' Switches to the second tab (index 1) after filling the editor.
            Issues_TabControl.SelectedIndex = 1
        End If
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
