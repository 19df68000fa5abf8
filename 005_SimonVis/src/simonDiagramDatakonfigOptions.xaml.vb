' Option panel whose DataContext is the diagram settings object. The update button raises
' RequestUpdate, and the selector button opens a separate window hosting a simonDKSearcher.
' RefreshTimerModes offers one choice, RefreshBehaviour.All.
Imports System.Collections.ObjectModel

Public Class simonDiagramDatakonfigOptions
    Inherits OptionBase

    Private _RefreshTimerModes As ObservableCollection(Of RefreshBehaviour) = New ObservableCollection(Of RefreshBehaviour)
    Public Property RefreshTimerModes As ObservableCollection(Of RefreshBehaviour)
        Get
            Return _RefreshTimerModes
        End Get
        Set(value As ObservableCollection(Of RefreshBehaviour))
            _RefreshTimerModes = value
            RaisePropertyChanged("RefreshTimerModes")
        End Set
    End Property

    Public Sub New(ByVal settings As clsDiagramSettings)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = settings

        RefreshTimerModes.Add(RefreshBehaviour.All)
    End Sub

    Private Sub RequestUpdate_Button_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        RaiseRequestUpdate()
    End Sub

    Private Sub OpenDKSelector_Button_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim dkSearcher As New simonDKSearcher()

        Dim w As New System.Windows.Window
        w.SizeToContent = System.Windows.SizeToContent.WidthAndHeight
        w.Content = dkSearcher
        ' Show keeps the window non-modal, so this handler returns at once.
        w.Show()
    End Sub

    Public Event RequestUpdate As EventHandler

    Private Sub RaiseRequestUpdate()
        RaiseEvent RequestUpdate(Me, EventArgs.Empty)
    End Sub

End Class
