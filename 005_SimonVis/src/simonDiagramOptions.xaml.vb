' Provides a hamburger-menu options panel for a diagram, where each menu target lazily gets its
' own option control built from the shared diagram settings, the diagram and a cache. InitControl
' creates a control per target and subscribes to its events, and CleanUpControl removes exactly
' those subscriptions again. Events from the child controls are either relayed outward as this
' class's ChangeDiagramType, RequestDataUpdate and RequestReset events, or turned into busy and
' toast state on this control. The busy and toast updates are marshalled onto the dispatcher, and
' every property raises a change notification for XAML bindings.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports MahApps.Metro.Controls
Imports MahApps.Metro.IconPacks

''' <summary>
''' Menu targets are the DiagramMenuTarget values, and the option controls they produce derive from
''' OptionBase, which supplies the Busy and ToastNotification events handled here.
''' </summary>
Public Class simonDiagramOptions
    Inherits HamburgerMenuControl(Of DiagramMenuTarget)

#Region "Properties"

    ''' <summary>
    ''' Backing field for IsBusy; only BusyHandler writes it, and always on the dispatcher thread.
    ''' </summary>
    Private _IsBusy As Boolean
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            _IsBusy = value
            RaisePropertyChanged("IsBusy")
        End Set
    End Property

    Private _BusyMessage As String
    Public Property BusyMessage() As String
        Get
            Return _BusyMessage
        End Get
        Set(ByVal value As String)
            _BusyMessage = value
            RaisePropertyChanged("BusyMessage")
        End Set
    End Property

    ''' <summary>
    ''' Set to True by ToastNotificationHandler; nothing in this class sets it back to False.
    ''' </summary>
    Private _IsToastVisible As Boolean
    Public Property IsToastVisible As Boolean
        Get
            Return _IsToastVisible
        End Get
        Set(value As Boolean)
            _IsToastVisible = value
            RaisePropertyChanged("IsToastVisible")
        End Set
    End Property

    Private _ToastMessage As String
    Public Property ToastMessage As String
        Get
            Return _ToastMessage
        End Get
        Set(value As String)
            _ToastMessage = value
            RaisePropertyChanged("ToastMessage")
        End Set
    End Property

    Private _Diagram As simonDiagramm2
    Public Property Diagram As simonDiagramm2
        Get
            Return _Diagram
        End Get
        Set(value As simonDiagramm2)
            _Diagram = value
            RaisePropertyChanged("Diagram")
        End Set
    End Property

    Private _DiagramSettings As clsDiagramSettings
    Public Property DiagramSettings As clsDiagramSettings
        Get
            Return _DiagramSettings
        End Get
        Set(value As clsDiagramSettings)
            _DiagramSettings = value
            RaisePropertyChanged("DiagramSettings")
        End Set
    End Property

    ''' <summary>
    ''' Holds the default view of DiagramSettings.DatakonfigCollection, created once in the
    ''' constructor.
    ''' </summary>
    Private _DatakonfigCollectionView As ICollectionView
    Public Property DatakonfigCollectionView As ICollectionView
        Get
            Return _DatakonfigCollectionView
        End Get
        Set(value As ICollectionView)
            _DatakonfigCollectionView = value
            RaisePropertyChanged("DatakonfigCollectionView")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The settings must be non-null, since the constructor reads DatakonfigCollection from them
    ''' straight away.
    ''' </summary>
    Public Sub New(diagram As simonDiagramm2, settings As clsDiagramSettings)
        InitializeComponent()

        Me.Diagram = diagram
        Me.DiagramSettings = settings

        ' GetDefaultView returns the same view object for the same collection, so sorting,
        ' filtering or the current item set through this view is shared with any other binding
        ' that uses the collection's default view.
        DatakonfigCollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(DiagramSettings.DatakonfigCollection)
        ' The DataContext is the settings object rather than this control, so plain XAML bindings
        ' resolve against clsDiagramSettings, and the properties declared here have to be reached
        ' some other way.
        Me.DataContext = settings

        'Initialise menu
        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With {
                               .Icon = New PackIconForkAwesome() With {
                               .Kind = CType(256, PackIconForkAwesomeKind)
                               },
                               .Label = SiMon_Languages.Resources.appearance,
                               .MenuTarget = DiagramMenuTarget.Appearance
                               })

        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With {
                               .Icon = New PackIconForkAwesome() With {
                               .Kind = CType(430, PackIconForkAwesomeKind)
                               },
                               .Label = SiMon_Languages.Resources.chart_type,
                               .MenuTarget = DiagramMenuTarget.ChartType
                               })

        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With {
                               .Icon = New PackIconForkAwesome() With {
                               .Kind = CType(209, PackIconForkAwesomeKind)
                               },
                               .Label = SiMon_Languages.Resources.datakonfigs,
                               .MenuTarget = DiagramMenuTarget.Datakonfigs
                               })

        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With {
                               .Icon = New PackIconForkAwesome() With {
                               .Kind = CType(425, PackIconForkAwesomeKind)
                               },
                               .Label = SiMon_Languages.Resources.axis_limits,
                               .MenuTarget = DiagramMenuTarget.Limits
                               })

        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With {
                               .Icon = New PackIconForkAwesome() With {
                               .Kind = CType(247, PackIconForkAwesomeKind)
                               },
                               .Label = SiMon_Languages.Resources.export,
                               .MenuTarget = DiagramMenuTarget.Export
                               })

        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With {
                               .Icon = New PackIconForkAwesome() With {
                               .Kind = CType(564, PackIconForkAwesomeKind)
                               },
                               .Label = SiMon_Languages.Resources.reset,
                               .MenuTarget = DiagramMenuTarget.Reset
                               })

        ' The developer entry is added hidden and flagged as a development property; InitControl
        ' still returns no control for it unless DeveloperModeActive is set.
        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With {
                               .Icon = New PackIconForkAwesome() With {
                               .Kind = CType(215, PackIconForkAwesomeKind)
                               },
                               .Label = SiMon_Languages.Resources.develop,
                               .IsDevelopmentProperty = True,
                               .IsVisible = False,
                               .MenuTarget = DiagramMenuTarget.DeveloperMode
                               })
    End Sub

#Region "Implementation of abstract methods"

    ''' <summary>
    ''' Builds the option control for one menu target, hooks the target-specific event where one
    ''' exists, and then hooks Busy and ToastNotification on every non-null result. Any exception is
    ''' logged rather than rethrown, and whatever result holds at that point is returned.
    ''' </summary>
    Protected Overrides Function InitControl(target As DiagramMenuTarget, cache As clsCache) As OptionBase
        Dim result As OptionBase = Nothing
        Try
            Select Case target
                Case DiagramMenuTarget.Appearance
                    result = New simonDiagramAppearanceOptions(DiagramSettings)
                Case DiagramMenuTarget.ChartType
                    Dim simonDiagramChartTypeOption As New simonDiagramChartTypeOption(DiagramSettings)
                    ' The handler added here has to be removed in CleanUpControl, which checks for
                    ' the same concrete type before unhooking.
                    AddHandler simonDiagramChartTypeOption.ChangeDiagramType, AddressOf ChangeDiagramTypeHandler
                    result = simonDiagramChartTypeOption
                Case DiagramMenuTarget.Datakonfigs
                    Dim simonDiagramDataOptions As New simonDiagramDatakonfigOptions(DiagramSettings)
                    AddHandler simonDiagramDataOptions.RequestUpdate, AddressOf RequestUpdateHandler
                    result = simonDiagramDataOptions
                Case DiagramMenuTarget.Limits
                    result = New simonDiagramLimitOptions(DiagramSettings)
                Case DiagramMenuTarget.Export
                    ' Export is the only target that receives the diagram itself instead of the
                    ' settings.
                    result = New simonDiagramDataExport(Diagram, cache)
                Case DiagramMenuTarget.Reset
                    Dim simonDiagramReset As New simonDiagramReset
                    AddHandler simonDiagramReset.RequestReset, AddressOf RequestResetHandler
                    result = simonDiagramReset
                Case DiagramMenuTarget.DeveloperMode
                    If DeveloperModeActive Then
                        result = New simonDiagramDev(DiagramSettings, cache)
                    Else
                        ' Returns at once, so no Busy or Toast handlers are attached when
                        ' developer mode is off.
                        Return Nothing
                    End If
            End Select

            If result IsNot Nothing Then
                AddHandler result.Busy, AddressOf BusyHandler
                AddHandler result.ToastNotification, AddressOf ToastNotificationHandler
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Mirrors InitControl: the same three targets get their specific handler removed, after a type
    ''' check so that a null or unexpected item is skipped, and then the common Busy and Toast
    ''' handlers are removed from any non-null item.
    ''' </summary>
    Protected Overrides Sub CleanUpControl(itemType As DiagramMenuTarget, item As OptionBase)
        Select Case itemType
            Case DiagramMenuTarget.ChartType
                If item IsNot Nothing AndAlso TypeOf item Is simonDiagramChartTypeOption Then
                    RemoveHandler DirectCast(item, simonDiagramChartTypeOption).ChangeDiagramType, AddressOf ChangeDiagramTypeHandler
                End If
            Case DiagramMenuTarget.Datakonfigs
                If item IsNot Nothing AndAlso TypeOf item Is simonDiagramDatakonfigOptions Then
                    RemoveHandler DirectCast(item, simonDiagramDatakonfigOptions).RequestUpdate, AddressOf RequestUpdateHandler
                End If
            Case DiagramMenuTarget.Reset
                If item IsNot Nothing AndAlso TypeOf item Is simonDiagramReset Then
                    RemoveHandler DirectCast(item, simonDiagramReset).RequestReset, AddressOf RequestResetHandler
                End If
        End Select

        If item IsNot Nothing Then
            RemoveHandler item.Busy, AddressOf BusyHandler
            RemoveHandler item.ToastNotification, AddressOf ToastNotificationHandler
        End If
    End Sub

    ''' <summary>
    ''' Appearance is also the first item added to the menu in the constructor.
    ''' </summary>
    Protected Overrides Function GetDefaultMenuOption() As DiagramMenuTarget
        Return DiagramMenuTarget.Appearance
    End Function

#End Region

#Region "Eventhandlers"

    ''' <summary>
    ''' Forwards a chart-type request only when it differs from the current SelectedDiagramType, so
    ''' choosing the type already in use raises nothing.
    ''' </summary>
    Private Sub ChangeDiagramTypeHandler(sender As Object, e As DiagramType)
        Try
            If DiagramSettings.SelectedDiagramType <> e Then
                RaiseChangeDiagramType(e)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub RequestUpdateHandler(sender As Object, e As EventArgs)
        Try
            RaiseRequestDataUpdate()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Listeners get the reset event before the hosting window is closed. If the window cannot be
    ''' found or closed, the exception is logged after the reset event has already gone out.
    ''' </summary>
    Private Sub RequestResetHandler(sender As Object, e As EventArgs)
        Try
            RaiseRequestReset()
            Window.GetWindow(Me).Close()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the requested type from the sender's tag, falling back to Line when the sender is not
    ''' a FrameworkElement.
    ''' </summary>
    Private Sub SetDiagramTypeHandler(sender As Object, e As RoutedEventArgs)
        Try
            'Get current type
            Dim currentType As DiagramType = DiagramSettings.SelectedDiagramType

            'Get requested type from frameworkelement
            Dim requestedType As DiagramType = DiagramType.Line
            If sender IsNot Nothing AndAlso TypeOf sender Is FrameworkElement Then
                Dim t As DiagramType = DirectCast(sender, FrameworkElement).GetTag(Of DiagramType)
                ' The tag value is compared against Nothing, which for an enum means its zero
                ' value, so a tag holding the zero member leaves requestedType at Line. For
                ' example, a tag carrying the zero member while the current type is not Line still
                ' results in a request for Line.
                If t <> Nothing Then
                    requestedType = t
                End If
            End If

            'Adjust if there is a change
            If currentType <> requestedType Then
                RaiseChangeDiagramType(requestedType)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The ColorPicker's Tag is expected to carry the clsDiagramDataKonfig being edited. A
    ''' different sender, a missing or foreign tag, or a cleared colour (NewValue without a value)
    ''' all exit without any change.
    ''' </summary>
    Private Sub SelectedColorChangedHandler(sender As Object, e As RoutedPropertyChangedEventArgs(Of Color?))
        Try
            If sender Is Nothing OrElse Not TypeOf sender Is MahApps.Metro.Controls.ColorPicker Then Exit Sub

            Dim o As Object = DirectCast(sender, MahApps.Metro.Controls.ColorPicker).Tag
            If o Is Nothing OrElse Not TypeOf o Is clsDiagramDataKonfig Then Exit Sub

            Dim cfg As clsDiagramDataKonfig = DirectCast(o, clsDiagramDataKonfig)
            Dim newValue As Color? = e.NewValue
            If Not newValue.HasValue Then Exit Sub

            ' The colour is stored as a hex string in DiagramColorString rather than as a Color
            ' value.
            Dim stringColor As String = SiMon_CommonControls.WPF.Business.ColorParser.ParseColorToHex(newValue.Value)
            cfg.DiagramColorString = stringColor
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The new type travels as the event argument itself, and it is raised only from
    ''' ChangeDiagramTypeHandler and SetDiagramTypeHandler after their change checks.
    ''' </summary>
    Public Event ChangeDiagramType As EventHandler(Of DiagramType)
    Private Sub RaiseChangeDiagramType(newType As DiagramType)
        RaiseEvent ChangeDiagramType(Me, newType)
    End Sub

    ''' <summary>
    ''' Relayed unchanged from the Datakonfigs option control's RequestUpdate.
    ''' </summary>
    Public Event RequestDataUpdate As EventHandler
    Private Sub RaiseRequestDataUpdate()
        RaiseEvent RequestDataUpdate(Me, EventArgs.Empty)
    End Sub

    Public Event RequestReset As EventHandler
    Private Sub RaiseRequestReset()
        RaiseEvent RequestReset(Me, EventArgs.Empty)
    End Sub

#End Region

    ''' <summary>
    ''' Busy events may come from any thread, so the state changes are queued on the dispatcher at
    ''' Render priority. When turning busy, the message is set before IsBusy so it is already in
    ''' place when the flag goes true; when turning idle, IsBusy is cleared before the message
    ''' changes.
    ''' </summary>
    Private Async Sub BusyHandler(sender As Object, e As BusyEventArgs)
        Await Dispatcher.BeginInvoke(Sub()
                                         If e.IsBusy Then
                                             BusyMessage = e.BusyMessage
                                             IsBusy = e.IsBusy
                                         Else
                                             IsBusy = e.IsBusy
                                             BusyMessage = e.BusyMessage
                                         End If
                                     End Sub, DispatcherPriority.Render)
    End Sub

    ''' <summary>
    ''' The message is assigned before IsToastVisible is set, so the toast already holds the new
    ''' text when it becomes visible.
    ''' </summary>
    Private Async Sub ToastNotificationHandler(sender As Object, e As ToastNotificationEventArgs)
        Await Dispatcher.BeginInvoke(Sub()
                                         ToastMessage = e.ToastMessage
                                         IsToastVisible = True
                                     End Sub, DispatcherPriority.Render)
    End Sub

End Class
