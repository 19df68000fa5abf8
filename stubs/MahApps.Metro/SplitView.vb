''' <summary>
''' Stand-in for MahApps.Metro.Controls.SplitView: Content with a Pane beside it (left or right) that
''' is shown while IsPaneOpen, OpenPaneLength wide; Inline puts the pane beside the content, Overlay
''' over it (template in Themes/Generic.xaml). Closing the pane raises PaneClosing first, which may
''' cancel it.
''' </summary>
Public Class SplitView
    Inherits ContentControl

    Public Shared ReadOnly DisplayModeProperty As DependencyProperty = DependencyProperty.Register(NameOf(DisplayMode), GetType(SplitViewDisplayMode), GetType(SplitView), New FrameworkPropertyMetadata(SplitViewDisplayMode.Overlay))
    Public Shared ReadOnly PanePlacementProperty As DependencyProperty = DependencyProperty.Register(NameOf(PanePlacement), GetType(SplitViewPanePlacement), GetType(SplitView), New FrameworkPropertyMetadata(SplitViewPanePlacement.Left))
    Public Shared ReadOnly IsPaneOpenProperty As DependencyProperty = DependencyProperty.Register(NameOf(IsPaneOpen), GetType(Boolean), GetType(SplitView),
        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsPaneOpenChanged))
    Public Shared ReadOnly OpenPaneLengthProperty As DependencyProperty = DependencyProperty.Register(NameOf(OpenPaneLength), GetType(Double), GetType(SplitView), New FrameworkPropertyMetadata(320.0))
    Public Shared ReadOnly PaneBackgroundProperty As DependencyProperty = DependencyProperty.Register(NameOf(PaneBackground), GetType(Brush), GetType(SplitView))
    Public Shared ReadOnly PaneProperty As DependencyProperty = DependencyProperty.Register(NameOf(Pane), GetType(Object), GetType(SplitView))

    ''' <summary>Raised before the pane closes; setting Cancel keeps it open.</summary>
    Public Event PaneClosing As EventHandler(Of SplitViewPaneClosingEventArgs)

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(SplitView), New FrameworkPropertyMetadata(GetType(SplitView)))
    End Sub

    Public Property DisplayMode As SplitViewDisplayMode
        Get
            Return GetValue(DisplayModeProperty)
        End Get
        Set(value As SplitViewDisplayMode)
            SetValue(DisplayModeProperty, value)
        End Set
    End Property

    Public Property PanePlacement As SplitViewPanePlacement
        Get
            Return GetValue(PanePlacementProperty)
        End Get
        Set(value As SplitViewPanePlacement)
            SetValue(PanePlacementProperty, value)
        End Set
    End Property

    Public Property IsPaneOpen As Boolean
        Get
            Return GetValue(IsPaneOpenProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsPaneOpenProperty, value)
        End Set
    End Property

    Public Property OpenPaneLength As Double
        Get
            Return GetValue(OpenPaneLengthProperty)
        End Get
        Set(value As Double)
            SetValue(OpenPaneLengthProperty, value)
        End Set
    End Property

    Public Property PaneBackground As Brush
        Get
            Return GetValue(PaneBackgroundProperty)
        End Get
        Set(value As Brush)
            SetValue(PaneBackgroundProperty, value)
        End Set
    End Property

    Public Property Pane As Object
        Get
            Return GetValue(PaneProperty)
        End Get
        Set(value As Object)
            SetValue(PaneProperty, value)
        End Set
    End Property

    Private Shared Sub OnIsPaneOpenChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not CBool(e.NewValue) Then CType(d, SplitView).OnPaneClosing()
    End Sub

    Private Sub OnPaneClosing()
        Dim args As New SplitViewPaneClosingEventArgs()
        RaiseEvent PaneClosing(Me, args)
        If args.Cancel Then SetCurrentValue(IsPaneOpenProperty, True)
    End Sub
End Class

''' <summary>Stand-in for MahApps.Metro.Controls.SplitViewPaneClosingEventArgs.</summary>
Public Class SplitViewPaneClosingEventArgs
    Inherits EventArgs

    Public Property Cancel As Boolean
End Class

''' <summary>Stand-in for MahApps.Metro.Controls.SplitViewPanePlacement: the side the pane is on.</summary>
Public Enum SplitViewPanePlacement
    Left
    Right
End Enum

''' <summary>Stand-in for MahApps.Metro.Controls.SplitViewDisplayMode: Overlay lays the pane over the content, Inline beside it.</summary>
Public Enum SplitViewDisplayMode
    ''' <summary>
    ''' Only two modes exist; MahApps also has CompactOverlay and CompactInline, which keep a narrow
    ''' strip of the pane visible while it is closed.
    ''' </summary>
    Overlay
    Inline
End Enum
