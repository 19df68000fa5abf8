' Builds the dashboard's options menu, creates the option control for each menu entry when it is
' needed, and relays each child's AddXAMLSchema event outward as this menu's own event. The
' content page raises the dashboard's selected available schema. The developer page builds a new
' XAMLSchemaItem from a cached XAML schema and the entered replace text. The handler that
' InitControl attaches for a target is detached again in CleanUpControl for that target. The item
' options control only binds one dashboard item setting.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports CommunityToolkit.Mvvm.ComponentModel
Imports PelnoVia

#Region "Dashboard"
''' <summary>
''' Hamburger menu keyed by DashboardMenuTarget; every child page's schema request leaves through
''' this class's AddXAMLSchema event.
''' </summary>
Public Class simonDashboardOptions : Inherits HamburgerMenuControl(Of DashboardMenuTarget)
    ''' <summary>
    ''' Kept so each child page that InitControl creates is bound to the same dashboard as the menu.
    ''' </summary>
    Private ReadOnly _Dashboard As simonDashboard

    Public Sub New(dashboard As simonDashboard)
        InitializeComponent()
        ' XAML bindings of the menu resolve against the dashboard itself.
        DataContext = dashboard
        _Dashboard = dashboard

        HamburgerMenuItems.Add(New OptionMenuItem(Of DashboardMenuTarget) With {
                               .Icon = New MahApps.Metro.IconPacks.PackIconForkAwesome() With {.Kind = CType(178, MahApps.Metro.IconPacks.PackIconForkAwesomeKind)},
                               .Label = SiMon_Languages.Resources.content,
                               .MenuTarget = DashboardMenuTarget.Content
                              })

        ' The developer entry starts hidden and carries the IsDevelopmentProperty flag, unlike the
        ' content entry.
        HamburgerMenuItems.Add(New OptionMenuItem(Of DashboardMenuTarget) With {
                               .Icon = New MahApps.Metro.IconPacks.PackIconForkAwesome() With {.Kind = CType(215, MahApps.Metro.IconPacks.PackIconForkAwesomeKind)},
                               .Label = SiMon_Languages.Resources.develop,
                               .IsVisible = False,
                               .IsDevelopmentProperty = True,
                               .MenuTarget = DashboardMenuTarget.DeveloperMenu
                              })

    End Sub

    ''' <summary>
    ''' Creates the page for a target and subscribes to its AddXAMLSchema event; any target other
    ''' than the two handled cases returns Nothing.
    ''' </summary>
    Protected Overrides Function InitControl(target As DashboardMenuTarget, cache As clsCache) As OptionBase
        Dim ControlToShow As OptionBase = Nothing
        Select Case target
            Case DashboardMenuTarget.Content
                Dim content As New simonDashboardContentOptions(_Dashboard)
                AddHandler content.AddXAMLSchema, AddressOf AddXAMLSchemaHandler
                ControlToShow = content
            Case DashboardMenuTarget.DeveloperMenu
                ' Only the developer page receives the cache, which it uses to list the cached
                ' XAML schemas.
                Dim content As New simonDashboardDev(_Dashboard, cache)
                AddHandler content.AddXAMLSchema, AddressOf AddXAMLSchemaHandler
                ControlToShow = content
        End Select

        Return ControlToShow
    End Function

    ''' <summary>
    ''' Counterpart of InitControl: it detaches the same handler, so a discarded page no longer
    ''' holds a delegate to this menu; Nothing or a control of another type is ignored.
    ''' </summary>
    Protected Overrides Sub CleanUpControl(itemType As DashboardMenuTarget, itemControl As OptionBase)
        Select Case itemType
            Case DashboardMenuTarget.Content
                If itemControl Is Nothing Then Return
                If TypeOf itemControl Is simonDashboardContentOptions Then
                    Dim content = CType(itemControl, simonDashboardContentOptions)
                    RemoveHandler content.AddXAMLSchema, AddressOf AddXAMLSchemaHandler
                End If

            Case DashboardMenuTarget.DeveloperMenu
                If itemControl Is Nothing Then Return
                If TypeOf itemControl Is simonDashboardDev Then
                    Dim content = CType(itemControl, simonDashboardDev)
                    RemoveHandler content.AddXAMLSchema, AddressOf AddXAMLSchemaHandler
                End If

        End Select

    End Sub


    ''' <summary>
    ''' Content is the entry chosen when no other option is given.
    ''' </summary>
    Protected Overrides Function GetDefaultMenuOption() As DashboardMenuTarget
        Return DashboardMenuTarget.Content
    End Function

    ''' <summary>
    ''' The child's sender is dropped and the event is raised again with this menu as sender, so
    ''' listeners see only the menu.
    ''' </summary>
    Private Sub AddXAMLSchemaHandler(sender As Object, schema As XAMLSchemaItem)
        RaiseAddXAMLSchema(schema)
    End Sub

    Public Event AddXAMLSchema As EventHandler(Of XAMLSchemaItem)

    Private Sub RaiseAddXAMLSchema(schema As XAMLSchemaItem)
        RaiseEvent AddXAMLSchema(Me, schema)
    End Sub

End Class

#End Region

#Region "Dashboard Content"
Public Class simonDashboardContentOptions : Inherits OptionBase


    Public Sub New(dashboard As simonDashboard)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        DataContext = dashboard
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' Returns silently when the data context is not a dashboard or when no available schema is
    ''' selected.
    ''' </summary>
    Private Sub AddSchema_Button_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If DataContext Is Nothing Then Return
        If Not (TypeOf (DataContext) Is simonDashboard) Then Return

        Dim selSchema = CType(DataContext, simonDashboard).SelectedAvailableSchema
        If selSchema Is Nothing Then Return

        ' The dashboard's selected item object is raised directly, not a newly built
        ' XAMLSchemaItem.
        RaiseAddXAMLSchema(selSchema)
    End Sub

    Public Event AddXAMLSchema As System.EventHandler(Of XAMLSchemaItem)

    Private Sub RaiseAddXAMLSchema(schema As XAMLSchemaItem)
        RaiseEvent AddXAMLSchema(Me, schema)
    End Sub

End Class
#End Region

#Region "simonDashboard Item Options"
Public Class simonDashboardItemOptions : Inherits SimonControlBase

    ''' <summary>
    ''' The page binds directly to the given item setting and has no other logic.
    ''' </summary>
    Public Sub New(item As clsDashboardItemSetting)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        DataContext = item

    End Sub

End Class

#End Region


#Region "Developer"
''' <summary>
''' Developer page: pick a cached XAML schema, optionally enter replace text, and raise it as a new
''' XAMLSchemaItem.
''' </summary>
Public Class simonDashboardDev : Inherits OptionBase
    Private ReadOnly _Cache As clsCache

    Private _AllXAMLSchemas As ObservableCollection(Of clsSchemaXAML)
    Public Property AllXAMLSchemas As ObservableCollection(Of clsSchemaXAML)
        Get
            Return _AllXAMLSchemas
        End Get
        Set(value As ObservableCollection(Of clsSchemaXAML))
            _AllXAMLSchemas = value
            ' Each setter raises PropertyChanged so bound controls refresh.
            RaisePropertyChanged(NameOf(AllXAMLSchemas))
        End Set
    End Property

    Private _SelectedXAMLSchema As clsSchemaXAML
    Public Property SelectedXAMLSchema As clsSchemaXAML
        Get
            Return _SelectedXAMLSchema
        End Get
        Set(value As clsSchemaXAML)
            _SelectedXAMLSchema = value
            RaisePropertyChanged(NameOf(SelectedXAMLSchema))
        End Set
    End Property

    Private _SelectedReplaces As String
    Public Property SelectedReplaces As String
        Get
            Return _SelectedReplaces
        End Get
        Set(value As String)
            _SelectedReplaces = value
            RaisePropertyChanged(NameOf(SelectedReplaces))
        End Set
    End Property

    Public Sub New(dashboard As simonDashboard, cache As clsCache)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _Cache = cache
        ' The ObservableCollection constructor copies the cache's items, so later changes to the
        ' cached list do not appear here.
        AllXAMLSchemas = New ObservableCollection(Of clsSchemaXAML)(cache.CachedSchemaXAML)
        Me.DataContext = dashboard
    End Sub

    Private Sub OpenSchemaCode_Button_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If sender Is Nothing Then Return
            If Not TypeOf sender Is FrameworkElement Then Return

            ' The schema comes from the clicked element's tag through GetTag; if that yields
            ' Nothing, no window opens.
            Dim schemaXAML = CType(sender, FrameworkElement).GetTag(Of clsSchemaXAML)()
            If schemaXAML Is Nothing Then Return

            Dim winDlg As New winSchemaXAML(schemaXAML)
            ' Modal: the handler waits here until the schema window closes.
            winDlg.ShowDialog()

        Catch ex As Exception
            ' Any exception is logged and swallowed, so a failed click does not reach the UI
            ' thread's caller.
            LogError(ex)
        End Try
    End Sub

    Private Sub AddSchema_Button_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim selSchema = SelectedXAMLSchema
            If selSchema Is Nothing Then Return

            ' A fresh item is built on each click, so two clicks raise two separate objects.
            Dim schemaToInsert As New XAMLSchemaItem
            With schemaToInsert
                .Description = selSchema.bez
                .SchemaName = selSchema.sName
                ' With no replace text entered, SelectedReplaces is Nothing and ReplaceTags
                ' becomes "".
                .ReplaceTags = If(SelectedReplaces, "")

            End With

            RaiseAddXAMLSchema(schemaToInsert)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Event AddXAMLSchema As System.EventHandler(Of XAMLSchemaItem)

    Private Sub RaiseAddXAMLSchema(schema As XAMLSchemaItem)
        RaiseEvent AddXAMLSchema(Me, schema)
    End Sub

End Class
#End Region
