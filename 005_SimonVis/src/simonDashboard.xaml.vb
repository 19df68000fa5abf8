' Hosts a WPF dashboard of movable, resizable item panels on a grid. It restores them from a JSON
' list stored in a data configuration, which it finds in the cache by the SettingsDK key. After
' changes it writes that list back through the websocket sender. On Loaded it detaches and clears
' any existing items, resolves the configuration, deserializes the settings in ZIndex order, and
' adds each item to both the item dictionary and ContentGrid. Mouse down on an item's header or
' resizer captures the mouse and starts a drag or resize, MouseMove updates the item's settings,
' and MouseUp releases the mouse and stores everything. An options window adds items from XAML
' schemas and toggles a developer mode; closing that window only hides it until the control
' unloads.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports PelnoVia
Imports SimonVis.SimonVisModule
Imports SiMon_CommonControls.WPF.Business
Imports SiMon_CommonControls.WPF.Interfaces.Services

''' <summary>
''' Interaction logic for simonDashboard.xaml
''' </summary>
Public Class simonDashboard
    Inherits SimonControlBase

#Region "Private Property"

    ''' <summary>
    ''' Maps each displayed item to its setting object. StoreSettings serializes the values, and
    ''' UpdateCurrentZIndices only renumbers keys that are also children of ContentGrid, so both
    ''' collections must be kept in step when items are added or removed.
    ''' </summary>
    Private ReadOnly _ItemCollection As New Dictionary(Of simonDashboardItem, clsDashboardItemSetting)

    ''' <summary>
    ''' Created once on first use and then reused. Its Closing event is canceled and turned into
    ''' Hide, so it stays non-null until CloseSettingsWindow runs on unload.
    ''' </summary>
    Private _OptionWindow As Window
    ''' <summary>
    ''' Flipped by the Ctrl+Alt+Shift+D handler on the options window; turning it on requires the
    ''' password dialog, turning it off does not.
    ''' </summary>
    Private _DeveloperModeActive As Boolean

    ' variable to specify the current dashboard
    Private _SettingsDK As clsDataKonfig = Nothing

    ' management properties for the mini menu
    Private _ShowMiniMenu As Boolean = True
    Private _IsMiniMenuOpen As Boolean

    ''' <summary>
    ''' Bindable state for the view; only raised here, the values are supplied from outside this
    ''' code.
    ''' </summary>
    Private _XAMLCollection As ObservableCollection(Of String)
    Private _SelectedXAML As String
    Private _AvailableSchemas As New ObservableCollection(Of XAMLSchemaItem)
    Private _SelectedAvailableSchema As XAMLSchemaItem

    ''' <summary>
    ''' Panel that holds every dashboard item; positions are applied as left/top margins inside it,
    ''' and its children order decides stacking and stored ZIndex.
    ''' </summary>
    Private _ContentGrid As Grid
    Private _CurrentMouseX As Double
    Private _CurrentMouseY As Double
    ''' <summary>
    ''' Small coordinate display created in the constructor and moved in SetNewMousePosition.
    ''' </summary>
    Private _MouseFollowerControl As Grid
    Private _IsMouseFollowerActive As Boolean

    ' mouse interaction state
    Private _CurrentlyDraggingItem As Boolean = False
    ''' <summary>
    ''' At most one of dragging or resizing is true at a time, set on mouse down and cleared
    ''' together on MouseUp.
    ''' </summary>
    Private _CurrentlyResizingItem As Boolean = False
    ''' <summary>
    ''' Item that currently holds mouse capture; non-null means an interaction is running and the
    ''' next MouseUp will persist the layout.
    ''' </summary>
    Private _MouseInteractionItem As simonDashboardItem = Nothing
    ''' <summary>
    ''' Last mouse position in ContentGrid coordinates, refreshed on each move while an item is
    ''' captured.
    ''' </summary>
    Private _CurrentMouseMovementPoint As Point
    ''' <summary>
    ''' Click offset inside the item's own coordinates, subtracted during drag so the item keeps its
    ''' grab point instead of jumping to the cursor.
    ''' </summary>
    Private _DragItemAnchorPoint As Point
    ''' <summary>
    ''' Resize start point in ContentGrid coordinates; the size delta is measured from here.
    ''' </summary>
    Private _DragControlAnchorPoint As Point
    ''' <summary>
    ''' NaN until a resize begins, then the item's ActualWidth/ActualHeight at that moment.
    ''' </summary>
    Private _ResizeStartingWidth As Double = Double.NaN
    Private _ResizeStartingHeight As Double = Double.NaN

    ''' <summary>
    ''' Shared by all instances so the random helpers do not repeat sequences between dashboards.
    ''' </summary>
    Private Shared ReadOnly _Random As New Random()

#End Region

#Region "Public Property"

    Public Property ShowMiniMenu As Boolean
        Get
            Return _ShowMiniMenu
        End Get
        Set(value As Boolean)
            _ShowMiniMenu = value
            Me.RaisePropertyChanged("ShowMiniMenu")
        End Set
    End Property

    Public Property IsMiniMenuOpen As Boolean
        Get
            Return _IsMiniMenuOpen
        End Get
        Set(value As Boolean)
            _IsMiniMenuOpen = value
            Me.RaisePropertyChanged("IsMiniMenuOpen")
        End Set
    End Property

    Public Property XAMLCollection As ObservableCollection(Of String)
        Get
            Return _XAMLCollection
        End Get
        Set(value As ObservableCollection(Of String))
            _XAMLCollection = value
            Me.RaisePropertyChanged("XAMLCollection")
        End Set
    End Property

    Public Property SelectedXAML As String
        Get
            Return _SelectedXAML
        End Get
        Set(value As String)
            _SelectedXAML = value
            Me.RaisePropertyChanged("SelectedXAML")
        End Set
    End Property

    Public Property AvailableSchemas As ObservableCollection(Of XAMLSchemaItem)
        Get
            Return _AvailableSchemas
        End Get
        Set(value As ObservableCollection(Of XAMLSchemaItem))
            _AvailableSchemas = value
            Me.RaisePropertyChanged("AvailableSchemas")
        End Set
    End Property

    Public Property SelectedAvailableSchema As XAMLSchemaItem
        Get
            Return _SelectedAvailableSchema
        End Get
        Set(value As XAMLSchemaItem)
            _SelectedAvailableSchema = value
            Me.RaisePropertyChanged("SelectedAvailableSchema")
        End Set
    End Property

    ' background and menu Property

    Public Property ContentGrid As Grid
        Get
            Return _ContentGrid
        End Get
        Set(value As Grid)
            _ContentGrid = value
            Me.RaisePropertyChanged("ContentGrid")
        End Set
    End Property

    ''' <summary>
    ''' Bound by the mouse follower's value text in the constructor; raising PropertyChanged is what
    ''' refreshes the displayed number.
    ''' </summary>
    Public Property CurrentMouseX As Double
        Get
            Return _CurrentMouseX
        End Get
        Set(value As Double)
            _CurrentMouseX = value
            Me.RaisePropertyChanged("CurrentMouseX")
        End Set
    End Property

    Public Property CurrentMouseY As Double
        Get
            Return _CurrentMouseY
        End Get
        Set(value As Double)
            _CurrentMouseY = value
            Me.RaisePropertyChanged("CurrentMouseY")
        End Set
    End Property

    Public Property MouseFollowerControl As Grid
        Get
            Return _MouseFollowerControl
        End Get
        Set(value As Grid)
            _MouseFollowerControl = value
            Me.RaisePropertyChanged("MouseFollowerControl")
        End Set
    End Property

    Public Property IsMouseFollowerActive As Boolean
        Get
            Return _IsMouseFollowerActive
        End Get
        Set(value As Boolean)
            _IsMouseFollowerActive = value
            Me.RaisePropertyChanged("IsMouseFollowerActive")
        End Set
    End Property

#End Region

#Region "Public Dependency Properties"

    ''' <summary>
    ''' String key into CacheInstance.NewDKCacheDictionary. The empty default makes InitSettingsDK
    ''' return early, and no change callback is registered, so a new key is only read on the next
    ''' Loaded while no configuration has been resolved yet.
    ''' </summary>
    Public Shared ReadOnly SettingsDKProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(SettingsDK),
        GetType(String),
        GetType(simonDashboard),
        New FrameworkPropertyMetadata(
            "",
            FrameworkPropertyMetadataOptions.AffectsRender
        )
    )

#End Region

#Region "public Methods"

    Public Sub New()
        InitializeComponent()

        ' Stretches to fill its host so drag and resize clamping can use its ActualWidth and
        ' ActualHeight as the available area.
        ContentGrid = New Grid With {
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .VerticalAlignment = VerticalAlignment.Stretch
        }

        ' Top-left alignment makes the Margin set in SetNewMousePosition act as an absolute offset
        ' from the grid's corner.
        Dim mouseFollower As New Grid With {
            .Background = Brushes.LightBlue,
            .Width = 80,
            .Height = 32,
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Top
        }

        ' Two rows for X and Y; an auto-width label column and a value column that takes the rest
        ' of the 80-pixel width.
        With mouseFollower
            .RowDefinitions.Add(New RowDefinition())
            .RowDefinitions.Add(New RowDefinition())
            .ColumnDefinitions.Add(New ColumnDefinition() With {
                .Width = GridLength.Auto
            })
            .ColumnDefinitions.Add(New ColumnDefinition())

            Dim xText As New TextBlock() With {.Text = "X: ", .HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center}
            Dim yText As New TextBlock() With {.Text = "Y: ", .HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center}
            Dim xValue As New TextBlock() With {.HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center}
            Dim yValue As New TextBlock() With {.HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center}

            ' Using Me as binding source lets the text follow CurrentMouseX/Y through the property
            ' change notifications.
            Dim xBinding = New Binding() With {.Source = Me, .Path = New PropertyPath("CurrentMouseX")}
            Dim yBinding = New Binding() With {.Source = Me, .Path = New PropertyPath("CurrentMouseY")}

            xValue.SetBinding(TextBlock.TextProperty, xBinding)
            yValue.SetBinding(TextBlock.TextProperty, yBinding)

            ' Labels stay in column 0, and both Y elements move to row 1; xText keeps the default
            ' row and column 0.
            Grid.SetColumn(xValue, 1)
            Grid.SetColumn(yValue, 1)
            Grid.SetRow(yText, 1)
            Grid.SetRow(yValue, 1)

            .Children.Add(xText)
            .Children.Add(yText)
            .Children.Add(xValue)
            .Children.Add(yValue)
        End With

        MouseFollowerControl = mouseFollower
    End Sub

    ''' <summary>
    ''' Loaded can fire more than once in WPF, for example when the control is re-added to a visual
    ''' tree, so the dashboard is rebuilt from scratch each time. Handlers are removed before the
    ''' dictionary is cleared so old items no longer call back into this control.
    ''' </summary>
    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        ' Control initialization Event

        'reset all available items
        If _ItemCollection IsNot Nothing Then

            'first clear all Event handler
            For Each item In _ItemCollection
                Dim key = item.Key
                RemoveItemEvents(key)
            Next

            _ItemCollection.Clear()
        End If

        If ContentGrid IsNot Nothing Then
            ContentGrid.Children.Clear()
        End If

        'reload on loaded event
        InitSettingsDK()

        ' With an empty key or a cache miss no configuration is found and the dashboard stays
        ' empty.
        If _SettingsDK IsNot Nothing Then
            Dim value = _SettingsDK.LastValue
            InitFromConfigString(value)
        End If
    End Sub

    ''' <summary>
    ''' Closes and detaches the options window; any failure is only logged so unloading continues.
    ''' </summary>
    Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs)
        Try

            CloseSettingsWindow()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the configuration only once; later calls return immediately, so a changed key is
    ''' ignored. After a cache miss the field stays Nothing and the next call tries again.
    ''' </summary>
    Private Sub InitSettingsDK()
        If _SettingsDK IsNot Nothing Then Return

        Dim temp = SettingsDK

        If String.IsNullOrWhiteSpace(temp) Then Return

        Dim dataKonfig As clsDataKonfig = Nothing

        If CacheInstance.NewDKCacheDictionary.TryGetValue(temp, dataKonfig) Then
            _SettingsDK = dataKonfig
        End If
    End Sub

    ''' <summary>
    ''' Expects a JSON array of item settings. Malformed JSON is logged and treated like an empty
    ''' list. Items are created in ascending ZIndex, so later ones land on top. For example, stored
    ''' ZIndex values 2, 0, 1 are added in the order 0, 1, 2. Equal values keep their stored order
    ''' because OrderBy is stable.
    ''' </summary>
    Private Sub InitFromConfigString(value As String)
        If String.IsNullOrWhiteSpace(value) Then Return

        Dim dashboardItemList As List(Of clsDashboardItemSetting) = Nothing


        Try
            dashboardItemList = JsonConvert.DeserializeObject(Of List(Of clsDashboardItemSetting))(value)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        If dashboardItemList Is Nothing Then Return
        If dashboardItemList.Count = 0 Then Return

        For Each setting In dashboardItemList.OrderBy(Function(x) x.ZIndex)
            Dim colorString = setting.BackgroundColorString

            ' An empty or unparseable color string falls back to Transparent.
            Dim color = ColorParser.ParseStringColorToColor(colorString)
            setting.BackgroundColor = If(color.HasValue, color.GetValueOrDefault(), Colors.Transparent)

            Dim content = CreateDashboardItemContent(setting)
            Dim newItem = New simonDashboardItem(setting, content)

            ' Handlers are attached before the item enters the dictionary and grid, matching the
            ' order DashBoardItem_WantsToClose undoes.
            AddItemEvents(newItem)
            _ItemCollection.Add(newItem, setting)
            ContentGrid.Children.Add(newItem)
        Next
    End Sub

    ''' <summary>
    ''' Builds a new XAML-schema item, shows it at once and persists the whole layout. Failures are
    ''' logged and leave the dashboard as it was at the point of failure.
    ''' </summary>
    Private Sub AddDashboardItemFromXAMLSchema(xamlSchema As XAMLSchemaItem)
        Try

            If xamlSchema Is Nothing Then Return


            Dim newItem As New clsDashboardItemSetting
            newItem.ContentType = DashboardItemContentType.SimonXAML
            newItem.XAMLName = xamlSchema.SchemaName
            newItem.XAMLReplaces = xamlSchema.ReplaceTags
            newItem.ItemHeader = xamlSchema.Description

            ' Fixed default size at the top-left corner. ZIndex is left to StoreSettings, which
            ' gives the item the highest index because it is the last child added.
            newItem.Width = 120
            newItem.Height = 100
            newItem.PosX = 0
            newItem.PosY = 0

            Dim content = CreateDashboardItemContent(newItem)
            Dim newDashboardItem As New simonDashboardItem(newItem, content)

            AddItemEvents(newDashboardItem)
            _ItemCollection.Add(newDashboardItem, newItem)
            ContentGrid.Children.Add(newDashboardItem)

            StoreSettings()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Only the SimonXAML content type produces content; any other type returns Nothing and the
    ''' item is built without inner content.
    ''' </summary>
    Private Function CreateDashboardItemContent(settings As clsDashboardItemSetting) As Object

        If settings Is Nothing Then Return Nothing

        ' create specific content
        Select Case settings.ContentType
            Case DashboardItemContentType.SimonXAML
                Dim xamlName As String = settings.XAMLName
                Dim replaceTags() As String = Nothing
                If Not String.IsNullOrWhiteSpace(settings.XAMLReplaces) Then
                    ' Replace tags are a pipe-separated list, trimmed per entry. For example, "A |
                    ' B" becomes {"A", "B"}; a blank value passes Nothing.
                    replaceTags = settings.XAMLReplaces.Split("|"c).Select(Function(s) s.Trim()).ToArray()
                End If

                Return New SiMon_CommonControls.WPF.Views.XamlDisplay(CacheInstance, xamlName, replaceTags, True, False, Nothing, Nothing, False, False)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Must stay symmetric with RemoveItemEvents. An item without Settings gets no handlers and is
    ''' also skipped on removal.
    ''' </summary>
    Private Sub AddItemEvents(item As simonDashboardItem)
        If item Is Nothing Then Return
        If item.Settings Is Nothing Then Return


        AddHandler item.HeaderMouseDown, AddressOf DashBoardItemHeader_MouseDown
        AddHandler item.ResizerMouseDown, AddressOf DashBoardItemResizer_MouseDown
        AddHandler item.WantsToClose, AddressOf DashBoardItem_WantsToClose
        AddHandler item.Settings.PropertyChanged, AddressOf DashboardItemSettings_PropertyChanged
    End Sub

    Private Sub RemoveItemEvents(item As simonDashboardItem)
        If item Is Nothing Then Return
        If item.Settings Is Nothing Then Return

        RemoveHandler item.HeaderMouseDown, AddressOf DashBoardItemHeader_MouseDown
        RemoveHandler item.ResizerMouseDown, AddressOf DashBoardItemResizer_MouseDown
        RemoveHandler item.WantsToClose, AddressOf DashBoardItem_WantsToClose
        RemoveHandler item.Settings.PropertyChanged, AddressOf DashboardItemSettings_PropertyChanged
    End Sub

    ''' <summary>
    ''' Size, position and ZIndex changes are ignored here because the mouse handlers change them on
    ''' every move, and MouseUp stores once at the end. This also stops the ZIndex renumbering
    ''' inside StoreSettings from calling StoreSettings again. Any other setting change is stored
    ''' immediately.
    ''' </summary>
    Private Sub DashboardItemSettings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(clsDashboardItemSetting.Width), NameOf(clsDashboardItemSetting.Height),
                NameOf(clsDashboardItemSetting.PosX), NameOf(clsDashboardItemSetting.PosY),
                NameOf(clsDashboardItemSetting.ZIndex)

                Return
        End Select

        StoreSettings()
    End Sub

    ''' <summary>
    ''' Serializes every setting as a JSON array after refreshing ZIndex from the current stacking
    ''' order. The array is posted through the websocket sender only when a configuration was
    ''' resolved; the JSON is written to the console in both cases.
    ''' </summary>
    Private Sub StoreSettings()
        Dim changedItemsList = (From x In _ItemCollection Select x.Value).ToList()

        UpdateCurrentZIndices()

        Dim changedDataString = JsonConvert.SerializeObject(changedItemsList)

        ' Store Data
        If _SettingsDK IsNot Nothing Then
            CacheInstance.WebsocketSender.PostDKToWebsocket(_SettingsDK, changedDataString, "")
        End If

        Console.WriteLine(changedDataString)
    End Sub

    Private Sub OpenSettings_Button_Click(sender As Object, e As RoutedEventArgs)
        OpenSettingsWindow()
    End Sub

    ''' <summary>
    ''' The window and its handlers are created only on the first call; later calls re-show the same
    ''' instance that OptionWindowClosingHandler hid.
    ''' </summary>
    Private Sub OpenSettingsWindow()
        Try

            If _OptionWindow Is Nothing Then
                Dim content = New simonDashboardOptions(Me)
                content.CacheInstance = Me.CacheInstance

                _OptionWindow = New Window() With {
                    .Content = content,
                    .Title = SiMon_Languages.Resources.dashboard_settings,
                    .Height = 500,
                    .Width = 750
                }

                AddHandler content.AddXAMLSchema, AddressOf AddXAMLSchemaHandler
                AddHandler _OptionWindow.KeyDown, AddressOf OptionWindowKeyDownHandler
                AddHandler _OptionWindow.Closing, AddressOf OptionWindowClosingHandler
            End If

            'show window
            _OptionWindow.Show()
            _OptionWindow.Activate()
            _OptionWindow.BringIntoView()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The only path that really closes the window. The Closing handler must be removed before
    ''' Close, or the close would be canceled and turned into Hide. If the content is not the
    ''' options view, it returns early and the window reference stays set.
    ''' </summary>
    Private Sub CloseSettingsWindow()
        Try

            If _OptionWindow Is Nothing Then Return
            Dim content = _OptionWindow.Content

            If content Is Nothing OrElse Not TypeOf content Is simonDashboardOptions Then Return
            Dim dashboardOptions = DirectCast(content, simonDashboardOptions)

            RemoveHandler dashboardOptions.AddXAMLSchema, AddressOf AddXAMLSchemaHandler
            RemoveHandler _OptionWindow.KeyDown, AddressOf OptionWindowKeyDownHandler
            RemoveHandler _OptionWindow.Closing, AddressOf OptionWindowClosingHandler

            dashboardOptions.CleanUp()
            _OptionWindow.Close()

            _OptionWindow = Nothing

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Ctrl+Alt+Shift+D, checking only the left modifier keys, toggles developer mode. The
    ''' modifiers are read from the keyboard state at the moment D is pressed.
    ''' </summary>
    Private Sub OptionWindowKeyDownHandler(sender As Object, e As KeyEventArgs)
        Try

            If sender Is Nothing OrElse Not TypeOf sender Is Window Then Return
            Dim contentObject As Object = DirectCast(sender, Window).Content

            If contentObject Is Nothing OrElse Not TypeOf contentObject Is simonDashboardOptions Then Return
            Dim dashboardOptions = DirectCast(contentObject, simonDashboardOptions)

            ' get local cache
            Dim localCache = Me.CacheInstance

            ' check for control key combination
            If e.Key = Key.D Then
                If Keyboard.IsKeyDown(Key.LeftCtrl) AndAlso
                   Keyboard.IsKeyDown(Key.LeftAlt) AndAlso
                   Keyboard.IsKeyDown(Key.LeftShift) Then

                    Dim oldDeveloperMode = _DeveloperModeActive

                    ' Do password check, only if not currently activated
                    If oldDeveloperMode = False Then
                        ' The password dialog is shown modally and only when enabling; a False
                        ' result leaves the mode unchanged.
                        Dim m_passwordcheck = New winEnterPasswordDialog(localCache)
                        Dim passwordDialogResult = m_passwordcheck.ShowDialog

                        If Not passwordDialogResult Then
                            ' password check is not successfull , Exit function
                            Return
                        End If
                    End If


                    ' toggle developer mode
                    _DeveloperModeActive = Not oldDeveloperMode

                    ' Pushes the new state into the options view so it can change its display.
                    dashboardOptions.SetDeveloperMode(_DeveloperModeActive)
                    Console.WriteLine(String.Format(SiMon_Languages.Resources.developer_mode, _DeveloperModeActive))
                End If
            End If


        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Receives schemas chosen in the options view and turns them into dashboard items.
    ''' </summary>
    Private Sub AddXAMLSchemaHandler(sender As Object, schema As XAMLSchemaItem)
        Try

            If schema Is Nothing Then Return
            AddDashboardItemFromXAMLSchema(schema)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Canceling the close and hiding instead keeps the same window, its handlers and its view
    ''' state for the next OpenSettingsWindow.
    ''' </summary>
    Private Sub OptionWindowClosingHandler(sender As Object, e As CancelEventArgs)
        Try
            If sender Is Nothing OrElse Not TypeOf sender Is Window Then Return

            DirectCast(sender, Window).Hide()
            e.Cancel = True
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Reverses what InitFromConfigString and AddDashboardItemFromXAMLSchema set up, then persists
    ''' the layout so the stored list no longer contains the item.
    ''' </summary>
    Private Sub DashBoardItem_WantsToClose(sender As Object, e As EventArgs)
        If sender Is Nothing OrElse Not TypeOf sender Is simonDashboardItem Then Return

        Dim item = DirectCast(sender, simonDashboardItem)

        RemoveItemEvents(item)

        ' Prevent memory leak
        item.InnerContent = Nothing

        _ItemCollection.Remove(item)
        ContentGrid.Children.Remove(item)
        StoreSettings()
    End Sub

    ''' <summary>
    ''' Brings the item to the front first. A drag only starts if mouse capture succeeds, so later
    ''' moves and MouseUp reach this control even when the cursor leaves the item.
    ''' </summary>
    Private Sub DashBoardItemHeader_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If sender Is Nothing OrElse Not TypeOf sender Is simonDashboardItem Then Return

        Dim item = DirectCast(sender, simonDashboardItem)

        ' Tell parent container to change z-index of it's children
        PushItemToTop(item)

        If item.CaptureMouse Then
            _CurrentlyDraggingItem = True
            _MouseInteractionItem = item
            ' get start position relative to mouse control
            _DragItemAnchorPoint = e.GetPosition(item)
            ' get start position relative to ItemsPanel
            _CurrentMouseMovementPoint = e.GetPosition(ContentGrid)
        End If
    End Sub

    ''' <summary>
    ''' Like the header handler, but it records the grid-relative start point and the item's current
    ''' rendered size as the base for the resize delta.
    ''' </summary>
    Private Sub DashBoardItemResizer_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If sender Is Nothing OrElse Not TypeOf sender Is simonDashboardItem Then Return

        Dim item = DirectCast(sender, simonDashboardItem)

        ' Tell parent container to change z-index of it's children
        PushItemToTop(item)

        If item.CaptureMouse Then
            _CurrentlyResizingItem = True
            _MouseInteractionItem = item
            ' get start position relative to ItemsPanel
            _DragControlAnchorPoint = e.GetPosition(ContentGrid)
            ' get start position relative to ItemsPanel
            _CurrentMouseMovementPoint = e.GetPosition(ContentGrid)
            ' get resize content width and height start values
            _ResizeStartingHeight = _MouseInteractionItem.ActualHeight
            _ResizeStartingWidth = _MouseInteractionItem.ActualWidth

            Dim startingPointString = String.Format(SiMon_Languages.Resources.resize_starting_point, _DragControlAnchorPoint.X, _DragControlAnchorPoint.Y)
            Dim startingDimensionString = String.Format(SiMon_Languages.Resources.resize_starting_dimensions, _ResizeStartingHeight, _ResizeStartingWidth)

            Console.WriteLine(startingPointString)
            Console.WriteLine(startingDimensionString)
        End If
    End Sub

    ''' <summary>
    ''' Removing and re-adding moves the item to the end of Children, which draws it above its
    ''' siblings; UpdateCurrentZIndices later turns that order into the stored ZIndex.
    ''' </summary>
    Private Sub PushItemToTop(item As simonDashboardItem, Optional storeDataAfterwards As Boolean = False)
        If item Is Nothing Then Return

        ' Tell parent container to change z-index of it's children
        ContentGrid.Children.Remove(item)
        ContentGrid.Children.Add(item)

        If storeDataAfterwards Then StoreSettings()
    End Sub

    ''' <summary>
    ''' The mouse position is always tracked. Layout only changes while an item is captured and
    ''' still present in the dictionary.
    ''' </summary>
    Private Sub Dashboard_MouseMove(sender As Object, e As MouseEventArgs)
        Dim currentmouseposition = e.GetPosition(ContentGrid)
        ' update mouse move info
        SetNewMousePosition(currentmouseposition)

        Dim mouseItem = _MouseInteractionItem
        Dim itemSetting As clsDashboardItemSetting = Nothing

        If mouseItem IsNot Nothing AndAlso _ItemCollection.TryGetValue(_MouseInteractionItem, itemSetting) Then
            _CurrentMouseMovementPoint = currentmouseposition

            If _CurrentlyDraggingItem Then
                ' the new position is the current mouse position - the start click offset
                Dim newPosXValue = _CurrentMouseMovementPoint.X - _DragItemAnchorPoint.X
                Dim newPosYValue = _CurrentMouseMovementPoint.Y - _DragItemAnchorPoint.Y

                If newPosXValue < 0 Then newPosXValue = 0
                If newPosYValue < 0 Then newPosYValue = 0

                'check if the linked control is visible on right bottom corner
                Dim rightMostPosition As Double = ContentGrid.ActualWidth - mouseItem.ActualWidth
                Dim bottomMostPosition As Double = ContentGrid.ActualHeight - mouseItem.ActualHeight

                ' Example: the grid is 800 wide and the item 200 wide, so rightMostPosition is
                ' 600, and a computed x of 740 becomes 600. The upper clamp runs after the zero
                ' clamp, so it decides when the item is larger than the grid.
                If newPosXValue > rightMostPosition Then newPosXValue = rightMostPosition
                If newPosYValue > bottomMostPosition Then newPosYValue = bottomMostPosition

                ' The margin is moved directly for immediate feedback; the PosX and PosY changes
                ' are filtered from storage until MouseUp.
                mouseItem.Margin = New Thickness(newPosXValue, newPosYValue, 0, 0)

                ' set new position
                itemSetting.PosX = newPosXValue
                itemSetting.PosY = newPosYValue

                e.Handled = True
                Return
            End If

            If _CurrentlyResizingItem Then
                ' calculate the new size delta
                Dim newSizeDeltaXValue = _CurrentMouseMovementPoint.X - _DragControlAnchorPoint.X
                Dim newSizeDeltaYValue = _CurrentMouseMovementPoint.Y - _DragControlAnchorPoint.Y
                ' add delta to start values
                Dim newWidthValue = newSizeDeltaXValue + _ResizeStartingWidth
                Dim newHeightValue = newSizeDeltaYValue + _ResizeStartingHeight
                Const minimumSize = 100

                If newWidthValue < minimumSize Then newWidthValue = minimumSize
                If newHeightValue < minimumSize Then newHeightValue = minimumSize

                ' do not resize to left to avoid outside of bounds
                itemSetting.Width = newWidthValue
                itemSetting.Height = newHeightValue

                e.Handled = True
                Return
            End If
        End If
    End Sub


    ''' <summary>
    ''' Ends whichever interaction is running, resets the drag state and persists the layout once.
    ''' The resize anchor and start sizes are not reset; the next resize overwrites them.
    ''' </summary>
    Private Sub DashBoard_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If _MouseInteractionItem IsNot Nothing Then
            ' release mouse capture
            _MouseInteractionItem.ReleaseMouseCapture()
            _CurrentlyDraggingItem = False
            _CurrentlyResizingItem = False
            _MouseInteractionItem = Nothing
            _DragItemAnchorPoint = New Point()
            StoreSettings()
        End If
    End Sub

    ''' <summary>
    ''' The follower sits 20 pixels right and below the cursor so it does not cover the pointer.
    ''' </summary>
    Private Sub SetNewMousePosition(position As Point)
        CurrentMouseX = position.X
        CurrentMouseY = position.Y
        ' set new position of mouse follower, also add some offset to make nice
        MouseFollowerControl.Margin = New Thickness(position.X + 20, position.Y + 20, 0, 0)
    End Sub

    ''' <summary>
    ''' Fix possible problem that multiple simonDashboardItems have the same ZIndex
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateCurrentZIndices()
        ' Only item children are counted, so other children of ContentGrid do not shift the
        ' numbering; three items get 0, 1 and 2 in drawing order. Dictionary entries missing from
        ' the grid keep their old ZIndex.
        Dim itemList = ContentGrid.Children.OfType(Of simonDashboardItem)().ToList()

        ' the position in the children collection is the z-index of the item
        Dim zIndexDictionary = Enumerable.Range(0, itemList.Count).ToDictionary(Function(x) itemList(x), Function(x) x)

        If _ItemCollection IsNot Nothing Then
            For Each item In _ItemCollection
                Dim key = item.Key
                Dim setting = item.Value

                If zIndexDictionary.ContainsKey(key) Then
                    ' adjust ZIndex of Settings
                    Dim zIndex = zIndexDictionary(key)
                    setting.ZIndex = zIndex
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Each channel is random; alpha defaults to 255, fully opaque, when none is given.
    ''' </summary>
    Private Function GetRandomBrush(Optional alpha As Byte? = Nothing) As SolidColorBrush
        Dim red = GetRandomRGBValue()
        Dim green = GetRandomRGBValue()
        Dim blue = GetRandomRGBValue()

        Dim color = System.Windows.Media.Color.FromArgb(If(alpha.HasValue, alpha.GetValueOrDefault(), Byte.MaxValue), red, green, blue)

        Return New SolidColorBrush(color)
    End Function

    Private Function GetRandomRGBValue() As Byte
        ' The upper bound of Next is exclusive, so values span 0 to 255 and always fit in a Byte.
        Return CByte(_Random.Next(0, 256))
    End Function

    Private Function GetRandomSign() As Integer
        ' Returns +1 or -1 with equal probability.
        If _Random.Next(0, 2) = 1 Then Return +1
        Return -1
    End Function

#End Region

#Region "Dependency Properties"


    ''' <summary>
    ''' CLR wrapper for SettingsDKProperty; the value is read by InitSettingsDK during Loaded.
    ''' </summary>
    Public Property SettingsDK As String
        Get
            Return DirectCast(Me.GetValue(SettingsDKProperty), String)
        End Get
        Set(value As String)
            Me.SetValue(SettingsDKProperty, value)
        End Set
    End Property


    <Obsolete("Moved settings dk search and set to InitSettingsDK that is called during loaded event")>
    Private Shared Sub SettingsDKChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub


#End Region

End Class
