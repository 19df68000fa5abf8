' A control that hosts arbitrary XAML content inside a ZoomControl and turns touch manipulation
' deltas into zoom or pan calls on it. The ContentProperty attribute makes a child element written
' in XAML become InnerContent. A GestureDetector bound to the ZoomControl decides whether scaling
' or panning is allowed. When a delta contains a scale change, that change wins and ends the
' handling of the delta; otherwise its translation pans. An optional debug window lists
' timestamped manipulation messages, newest first, and messages are recorded only while that
' window is open.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports SiMon_CommonControls.WPF.Controls
Imports SiMon_CommonControls.WPF.Helper

''' <summary>
''' Interaktionslogik für simonZoom.xaml
''' </summary>
<ContentProperty("InnerContent")>
Partial Public Class simonZoom
    Inherits SimonControlBase

    ''' <summary>
    ''' Although typed Object, the default is an empty string, and the change callback is empty.
    ''' </summary>
    Public Shared ReadOnly InnerContentProperty As DependencyProperty = DependencyProperty.Register("InnerContent", GetType(Object), GetType(simonZoom),
                                                                                                new FrameworkPropertyMetadata("",
                                                                                                                              FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                                                              New PropertyChangedCallback(AddressOf InnerContentChanged)))

    ''' <summary>
    ''' Must be created after InitializeComponent, because the ZoomControl element it wraps exists
    ''' only once the XAML has loaded.
    ''' </summary>
    Private _GestureDetector As GestureDetector
    Private _DebugWindow As Window
    ''' <summary>
    ''' Initialized at declaration and never reassigned, so it survives closing the debug window and
    ''' any reopened window shows the earlier messages again.
    ''' </summary>
    Private _DebugMessages As ObservableCollection(of String) = New ObservableCollection(Of string)()

    'view/control-model which shows a zoomed and dragged/scaled panel
    Public Sub New()
        Me.InitializeComponent()

        _GestureDetector = New GestureDetector(ZoomControl)
    End Sub

    ''' <summary>
    ''' Property contained the child/inner content
    ''' </summary>
    ''' <value>
    ''' The inner content
    ''' </value>
    Public Property InnerContent() As Object
        Get
            Return GetValue(InnerContentProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(InnerContentProperty, value)
        End Set
    End Property
    Private Shared Sub InnerContentChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub
    Private Sub Control_ManipulationStarting(sender As Object, e As Input.ManipulationStartingEventArgs)
        ' Making this control the manipulation container makes ManipulationOrigin and all deltas
        ' relative to it, which is the coordinate space Zoom and Pan receive.
        e.ManipulationContainer = Me
        e.Handled = True

        AddDebugMessage("####")
    End Sub

    Private Sub Control_ManipulationCompleted(sender As Object, e As Input.ManipulationCompletedEventArgs)
        AddDebugMessage("#### ")
    End Sub

    Private Sub Control_ManipulationDelta(sender As Object, e As Input.ManipulationDeltaEventArgs)
        ' Deltas are processed only when the sender is a simonZoom; the ZoomControl used is the
        ' sender's, not necessarily this instance's.
        If (Not (sender Is Nothing) AndAlso TypeOf sender Is simonZoom) Then
            Dim myZoomControl As ZoomControl = CType(sender, simonZoom).ZoomControl
            If (_GestureDetector.IsScalingAllowed()) Then
                Dim zoomDelta As Vector = e.DeltaManipulation.Scale
                Dim zoomCenter As Point = e.ManipulationOrigin
                ' A scale of (1,1) means this delta carries no scaling, so handling falls through
                ' to panning. Example: a pinch delta of (1.05,1.05) zooms about the origin and
                ' returns, and any translation in the same delta is dropped.
                If (zoomDelta.X <> 1 OrElse zoomDelta.Y <> 1) Then
                    myZoomControl.Zoom(zoomCenter, zoomDelta)
                    Return
                End If
            End If

            If (_GestureDetector.IsPanningAllowed()) Then
                Dim moveDelta As Vector = e.DeltaManipulation.Translation
                myZoomControl.Pan(moveDelta)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Left empty, so inertia is not configured here.
    ''' </summary>
    Private Sub Control_ManipulationInertiaStarting(sender As Object, e As Input.ManipulationInertiaStartingEventArgs)

    End Sub

    Private Sub AddDebugMessage(ByVal msg As String)
        ' Messages are dropped unless the debug window is open.
        If ((_DebugMessages IsNot Nothing) AndAlso (_DebugWindow IsNot Nothing)) Then
            ' Minutes, seconds and milliseconds only, e.g. "[07:42.315] "; hours are not shown.
            Dim time As String = DateTime.Now.ToString("[mm:ss.fff] ")
            ' Invoke runs the insert synchronously on the UI thread that owns the bound
            ' collection; inserting at index 0 keeps the newest message on top.
            Application.Current.Dispatcher.Invoke(new action(Sub()
                                                                 _DebugMessages.Insert(0, time + msg)
                                                             End Sub))
        End If
    End Sub

    Private Sub OpenZoomControlDebugMenu(sender As Object, e As RoutedEventArgs)
        ' At most one debug window exists; calling again while it is open does nothing.
        If (_DebugWindow Is Nothing) Then
            _DebugWindow = New Window()
            Dim dataGrid As ListView = New ListView() With {
                .ItemsSource = _DebugMessages
            }
            Dim scrollViewer As ScrollViewer = New ScrollViewer() With {
                .Content = dataGrid,
                .HorizontalScrollBarVisibility = Controls.ScrollBarVisibility.Disabled,
                .VerticalScrollBarVisibility = Controls.ScrollBarVisibility.Auto
            }
            _DebugWindow.Content = scrollViewer
            ' Clearing the field on Closing lets the next call create a fresh window and stops
            ' AddDebugMessage from recording.
            AddHandler _DebugWindow.Closing, Sub(s As Object, args As CancelEventArgs)
                                                 _DebugWindow = Nothing
                                             End Sub

            _DebugWindow.Show()
        End If
    End Sub
End Class
