' Hosts one line, bar or pie chart and keeps its configuration in a clsDiagramSettings object. On
' load the settings are built from this control's own properties, and a JSON file named after
' Filename replaces them when one exists. CreateAndReplaceDiagram then builds the chart, fills the
' sorted legend, subscribes to the cache's DiagramDataStorage and raises UpdateDataRangeRequest so
' the data for the chart is requested. Later edits to the settings object come through
' PropertyChanged: they rewrite the JSON file and may raise another data request. The options
' window is created lazily and hidden instead of closed, while the date pickers and refresh
' buttons raise data requests directly.
Imports SiMon_CommonControls.WPF.Business
Imports MahApps.Metro.Controls
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.IO
Imports OxyPlot
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Data

Partial Public Class simonDiagramm2
    Inherits SimonControlBase
    ''' <summary>
    ''' Root folder shared by all instances. CheckDiagramSettingsLocation creates a
    ''' "diagramsettings" subfolder here, and it holds one JSON settings file per diagram Filename.
    ''' </summary>
    Private Shared ReadOnly _SiMonAppDataLocation As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "simon")
#Region "Ctor"
    ''' <summary>
    ''' The legend view is taken from this collection instance, so CreateAndReplaceDiagram clears
    ''' and refills the same collection rather than assigning a new one. Replacing LegendItems would
    ''' leave LegendItemView sorting a collection the chart no longer fills.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        LegendItems = New ObjectModel.ObservableCollection(Of clsDiagramLegendEntry)
        LegendItemView = CollectionViewSource.GetDefaultView(LegendItems)
        ' Entries are ordered by IsCurrentlyHidden first and EntryTitle second, so the view's
        ' order differs from insertion order. LegendRequestRefreshHandler refreshes the view so
        ' entries are re-sorted after one of them changes.
        LegendItemView.SortDescriptions.Add(New SortDescription("IsCurrentlyHidden", ListSortDirection.Ascending))
        LegendItemView.SortDescriptions.Add(New SortDescription("EntryTitle", ListSortDirection.Ascending))
    End Sub
#End Region

#Region "Fields"
    ''' <summary>
    ''' Placeholder shown in PlotGrid while a chart is being replaced, and whenever
    ''' CreateDiagramControl returns Nothing. It is also the initial value of CurrentDiagramView.
    ''' </summary>
    Private ReadOnly _LoadingControl As New ChartCurrentlyLoadingControl
    ''' <summary>
    ''' Set once in Control_Loaded from Filename. While False, UpdateSettingsFile and the settings
    ''' PropertyChanged handler never touch the disk.
    ''' </summary>
    Private _FilenameHasBeenSet As Boolean = False
    ''' <summary>
    ''' Created on the first OpenSettingsWindow call and reused afterwards, because closing only
    ''' hides it. CloseOptionControl is the one place that disposes it and sets it back to Nothing.
    ''' </summary>
    Private _OptionWindow As Window
    ''' <summary>
    ''' Per-control flag that the Ctrl+Alt+Shift+D key handler toggles and forwards to the options
    ''' control.
    ''' </summary>
    Private _DeveloperModeActive As Boolean = False
    Private _HashHasBeenCalculated As Boolean = False
    Private _ParameterDataKonfigHash As Integer
    ''' <summary>
    ''' Backing flag for GetDiagramHash. Once it is True, the stored hash is returned without being
    ''' recomputed.
    ''' </summary>
    Private _DiagramHashHasBeenCalculated As Boolean
    Private _ToastMessage As String
    Private _IsToastVisible As Boolean
    Private _CurrentDiagramControl As DiagramBase
    Private _CurrentDiagramView As UserControl = _LoadingControl
    Private _DiagramSettings As clsDiagramSettings
    Private _LegendItemView As ICollectionView
    Private _LegendItems As ObjectModel.ObservableCollection(Of clsDiagramLegendEntry)
    Private _CurrentLegendBackgroundColor As SolidColorBrush
    Private _IsMiniMenuOpen As Boolean
    Private _IsDatePickerMenuOpen As Boolean
    Private _ManualSelectionIsActive As Boolean
    Private _DatePickerFromDate As DateTime?
    Private _DatePickerToDate As DateTime?
    Private _DiagramHash As Integer
    Private _Guid As Guid
#End Region

#Region "Public/Private Properties"
    Public ReadOnly UpdateLock As New Object()
    Private _DataUpdateCancellationTokenSource As Threading.CancellationTokenSource
    Private _DataUpdateActive As Boolean
    Public Property DiagramHashHasBeenCalculated As Boolean
        Private Set(value As Boolean)
            _DiagramHashHasBeenCalculated = value
        End Set
        Get
            Return _DiagramHashHasBeenCalculated
        End Get
    End Property

    Public Property ToastMessage As String
        Set(value As String)
            _ToastMessage = value
            RaisePropertyChanged(NameOf(ToastMessage))
        End Set
        Get
            Return _ToastMessage
        End Get
    End Property

    Public Property IsToastVisible As Boolean
        Set(value As Boolean)
            _IsToastVisible = value
            RaisePropertyChanged(NameOf(IsToastVisible))
        End Set
        Get
            Return _IsToastVisible
        End Get
    End Property

    ''' <summary>
    ''' eindeutige Interne Guid
    ''' </summary>
    Public Property Guid As Guid
        Private Set(value As Guid)
            _Guid = value
        End Set
        Get
            Return _Guid
        End Get
    End Property

    ''' <summary>
    ''' Hash aus allen Parametern (Filename/...). Nur am Server!!
    ''' </summary>
    Public Property DiagramHash As Integer
        Private Set(value As Integer)
            _DiagramHash = value
        End Set
        Get
            Return _DiagramHash
        End Get
    End Property

    ''' <summary>
    ''' Computes the hash lazily, once. Control_Loaded also stores it, so later changes to Von, Bis,
    ''' Filename and the other hashed inputs do not change the value this returns.
    ''' </summary>
    Public Function GetDiagramHash() As Integer
        If Not DiagramHashHasBeenCalculated Then
            DiagramHash = CalculateDiagramHash()
            DiagramHashHasBeenCalculated = True
        End If
        Return DiagramHash
    End Function

    Public Property CurrentDiagramControl As DiagramBase
        Set(value As DiagramBase)
            _CurrentDiagramControl = value
            RaisePropertyChanged(NameOf(CurrentDiagramControl))
        End Set
        Get
            Return _CurrentDiagramControl
        End Get
    End Property

    Public Property CurrentDiagramView As UserControl
        Set(value As UserControl)
            _CurrentDiagramView = value
            RaisePropertyChanged(NameOf(CurrentDiagramView))
        End Set
        Get
            Return _CurrentDiagramView
        End Get
    End Property

    ''' <summary>
    ''' Moves the PropertyChanged subscription from the old settings object to the new one, so only
    ''' the current settings drive file writes and data requests. Assigning a non-null value also
    ''' writes the settings file immediately; that write happens only when a filename was set.
    ''' Assigning Nothing just detaches, which CreateAndReplaceDiagram relies on while it rebuilds.
    ''' </summary>
    Public Property DiagramSettings As clsDiagramSettings
        Set(value As clsDiagramSettings)
            If _DiagramSettings IsNot Nothing Then
                RemoveHandler _DiagramSettings.PropertyChanged, AddressOf DiagramSettings_PropertyChangedHandler
            End If
            _DiagramSettings = value
            If _DiagramSettings IsNot Nothing Then
                AddHandler _DiagramSettings.PropertyChanged, AddressOf DiagramSettings_PropertyChangedHandler
                UpdateSettingsFile(value)
            End If
            RaisePropertyChanged(NameOf(DiagramSettings))
        End Set
        Get
            Return _DiagramSettings
        End Get
    End Property

    Public Property LegendItemView As ICollectionView
        Set(value As ICollectionView)
            _LegendItemView = value
            RaisePropertyChanged(NameOf(LegendItemView))
        End Set
        Get
            Return _LegendItemView
        End Get
    End Property

    Public Property LegendItems As ObjectModel.ObservableCollection(Of clsDiagramLegendEntry)
        Set(value As ObjectModel.ObservableCollection(Of clsDiagramLegendEntry))
            _LegendItems = value
            RaisePropertyChanged(NameOf(LegendItems))
        End Set
        Get
            Return _LegendItems
        End Get
    End Property

    Public Property CurrentLegendBackgroundColor As SolidColorBrush
        Set(value As SolidColorBrush)
            _CurrentLegendBackgroundColor = value
            RaisePropertyChanged(NameOf(CurrentLegendBackgroundColor))
        End Set
        Get
            Return _CurrentLegendBackgroundColor
        End Get
    End Property

    Public Property IsMiniMenuOpen As Boolean
        Set(value As Boolean)
            _IsMiniMenuOpen = value
            RaisePropertyChanged(NameOf(IsMiniMenuOpen))
        End Set
        Get
            Return _IsMiniMenuOpen
        End Get
    End Property

    Public Property IsDatePickerMenuOpen As Boolean
        Set(value As Boolean)
            _IsDatePickerMenuOpen = value
            RaisePropertyChanged(NameOf(IsDatePickerMenuOpen))
        End Set
        Get
            Return _IsDatePickerMenuOpen
        End Get
    End Property

    Public Property ManualSelectionIsActive As Boolean
        Set(value As Boolean)
            _ManualSelectionIsActive = value
            RaisePropertyChanged(NameOf(ManualSelectionIsActive))
        End Set
        Get
            Return _ManualSelectionIsActive
        End Get
    End Property

    Public Property DatePickerFromDate As Date?
        Set(value As Date?)
            _DatePickerFromDate = value
            RaisePropertyChanged(NameOf(DatePickerFromDate))
        End Set
        Get
            Return _DatePickerFromDate
        End Get
    End Property

    Public Property DatePickerToDate As Date?
        Set(value As Date?)
            _DatePickerToDate = value
            RaisePropertyChanged(NameOf(DatePickerToDate))
        End Set
        Get
            Return _DatePickerToDate
        End Get
    End Property

    Public Property DataUpdateCancellationTokenSource As Threading.CancellationTokenSource
        Set(value As Threading.CancellationTokenSource)
            _DataUpdateCancellationTokenSource = value
        End Set
        Get
            Return _DataUpdateCancellationTokenSource
        End Get
    End Property

    Public Property DataUpdateActive As Boolean
        Set(value As Boolean)
            _DataUpdateActive = value
            RaisePropertyChanged(NameOf(DataUpdateActive))
        End Set
        Get
            Return _DataUpdateActive
        End Get
    End Property

#End Region


#Region "Init"
    ''' <summary>
    ''' Runs on every Loaded event and assigns a fresh Guid each time. Parameter settings are always
    ''' built first, and if building them fails (Nothing) no chart is created. A settings file found
    ''' for Filename takes precedence over the parameters.
    ''' </summary>
    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            If IsPreviewView Then
                'Do not do anything if the view is only a preview view where the controlsettings are hardcoded (modern tiles files in editor)
                Exit Sub
            End If

            Guid = Guid.NewGuid
            Trace.WriteLine(String.Format(SiMon_Languages.Resources.loading_diagram, Guid))

            Dim fileSettings As clsDiagramSettings = Nothing 'Read from file

            Dim parameterSettings As clsDiagramSettings = EvaluateParameterSettings()
            If parameterSettings Is Nothing Then Exit Sub

            ' Captured here and reused by every later save, so Filename must be set before the
            ' control loads for its settings to be persisted.
            _FilenameHasBeenSet = Not String.IsNullOrWhiteSpace(Filename)
            Dim diagramFilename = Filename
            If _FilenameHasBeenSet Then
                TryReadingSettingsFromFile(diagramFilename, fileSettings)
            End If
            ' TryReadingSettingsFromFile leaves fileSettings as Nothing when there is no file, no
            ' filename, or the JSON cannot be read; in those cases the parameter-built settings
            ' are used.
            If fileSettings Is Nothing Then 'No settings file found or no filesetting was read
                fileSettings = parameterSettings
            Else
                ' The file version won, so the unused parameter-built object gets its CleanUp
                ' call.
                parameterSettings.CleanUp()
            End If

            ' Stores the hash directly and marks it as calculated, so GetDiagramHash returns this
            ' load-time value from then on.
            DiagramHash = CalculateDiagramHash()
            DiagramHashHasBeenCalculated = True

            ' Called with updateHashcode False, cleanUpOldChart True and cleanUpOldSettings True:
            ' a reload discards any previous chart and settings object.
            CreateAndReplaceDiagram(fileSettings, False, True, True)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends the storage subscription. It is only re-established when CreateAndReplaceDiagram runs
    ''' again, which happens on the next Loaded.
    ''' </summary>
    Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs)
        Try
            CacheInstance.DiagramDataStorage.UnsubscribeWithDiagram(Me)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The anonymous type's Key fields make GetHashCode combine all seven values. Equal DK names,
    ''' Von, Bis, RefreshTimer, ShowLiveChanges, Filename and ChartType give equal hashes within one
    ''' run. DK names are joined in collection order, so DKs A then B produce "A|B", while B then A
    ''' produce a different string and usually a different hash. A Nothing collection contributes
    ''' "".
    ''' </summary>
    Private Function CalculateDiagramHash() As Integer
        Dim hash = (New With {Key .dkHash = If(TargetDataKonfigs Is Nothing, "", String.Join("|", TargetDataKonfigs.Select(Function(x) x.DKSName))), Key .vonHash = Von, Key .bisHash = Bis, Key .refreshTimerHash = RefreshTimer, Key .liveChangeHash = ShowLiveChanges, Key .diagramname = Filename, Key .diagramType = ChartType}).GetHashCode
        Return hash
    End Function

    ''' <summary>
    ''' Fixed order: optionally clean up the old chart and old settings, unsubscribe, clear the
    ''' references, show the loading control, empty the legend, build the new chart, assign the
    ''' settings, sync the date pickers, optionally rehash, resubscribe, and request data. If the
    ''' new chart cannot be created, the loading control stays visible with an empty legend, but the
    ''' settings are still assigned and data is still requested.
    ''' </summary>
    Private Sub CreateAndReplaceDiagram(settings As clsDiagramSettings, Optional updateHashcode As Boolean = False, Optional cleanUpOldChart As Boolean = True, Optional cleanUpOldSettings As Boolean = False)
        Try
            Trace.WriteLine(String.Format(SiMon_Languages.Resources.create_replace_diagram, Guid))

            'Hide current chart (if there is one) and stop subscription
            Dim currentChart = CurrentDiagramControl
            If currentChart IsNot Nothing Then
                ' ChangeDiagramTypeHandler passes cleanUpOldSettings False because it hands in the
                ' same settings object that is currently assigned; cleaning it up would affect the
                ' settings the new chart is about to use.
                If cleanUpOldChart Then
                    currentChart.CleanUp()
                End If
            End If
            Dim currentSettings = Me.DiagramSettings
            If currentSettings IsNot Nothing Then
                Dim oldHash = currentSettings.SettingsHash
                If cleanUpOldSettings Then currentSettings.CleanUp()
            End If
            ' The control is unsubscribed before DiagramSettings is cleared; SubscribeWithDiagram
            ' at the end re-registers it once the new settings are in place.
            CacheInstance.DiagramDataStorage.UnsubscribeWithDiagram(Me)

            CurrentDiagramControl = Nothing
            ' Clearing the settings removes the PropertyChanged handler, so property changes made
            ' while the chart is rebuilt neither write the file nor raise data requests.
            DiagramSettings = Nothing
            ChangeDiagramView(_LoadingControl)

            ' Handlers are removed before Clear so that entries belonging to the discarded chart
            ' can no longer trigger view refreshes on this control.
            For Each legEntry In LegendItems
                RemoveHandler legEntry.LegendRefreshRequest, AddressOf LegendRequestRefreshHandler
            Next
            LegendItems.Clear()

            Dim newDiagramControl = CreateDiagramControl(settings)
            If newDiagramControl Is Nothing Then
            Else
                CurrentDiagramControl = newDiagramControl
                ChangeDiagramView(newDiagramControl)

                ' Each value in the new chart's DiagramSeries dictionary supplies one legend
                ' entry. Entries are added in dictionary order, and the sorted view reorders them
                ' for display.
                Dim legendItemsToAdd = newDiagramControl.DiagramSeries.Select(Function(keyVal) keyVal.Value).Select(Function(wrapper) wrapper.LegendEntry)
                For Each itemToAdd In legendItemsToAdd
                    LegendItems.Add(itemToAdd)
                    AddHandler itemToAdd.LegendRefreshRequest, AddressOf LegendRequestRefreshHandler
                Next
            End If

            ' Reattaches the PropertyChanged handler and, when a filename is set, rewrites the
            ' JSON file with these settings.
            DiagramSettings = settings

            ' Any manually chosen range shown in the date pickers is replaced by the settings'
            ' range on every rebuild.
            DatePickerFromDate = settings.FromDate
            DatePickerToDate = settings.ToDate

            ' Only the type-change and reset paths pass True. The initial load keeps whatever hash
            ' the settings already carry.
            If updateHashcode Then
                DiagramSettings.UpdateDiagramSettingsHash(True)
            End If

            CacheInstance.DiagramDataStorage.SubscribeWithDiagram(Me)
            ' DataAndBehaviour is requested because the chart is new. The refresh and manual-range
            ' paths request only Data.
            RaiseUpdateDataRangeRequest(settings, DiagramDataUpdateBehaviour.DataAndBehaviour)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' PlotGrid holds exactly one child at a time: either the loading control or the current chart.
    ''' </summary>
    Private Sub ChangeDiagramView(diagramItem As FrameworkElement)
        PlotGrid.Children.Clear()
        PlotGrid.Children.Add(diagramItem)
    End Sub

    Private Sub OpenSettings_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            OpenSettingsWindow()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing until settings exist. The options control receives this control and the
    ''' settings object that is current when the window is first built, and it keeps them until
    ''' CloseOptionControl discards the window. Later calls only show and focus the hidden window.
    ''' </summary>
    Private Sub OpenSettingsWindow()
        Try
            If DiagramSettings Is Nothing Then Exit Sub
            If _OptionWindow Is Nothing Then
                Dim optionControl As New simonDiagramOptions(Me, DiagramSettings)
                optionControl.CacheInstance = CacheInstance
                _OptionWindow = New Window With {
                    .Content = optionControl,
                    .Title = SiMon_Languages.Resources.diagram_settings,
                    .Height = 500,
                    .Width = 750
                }
                ' These handlers let the options dialog switch the chart type, trigger a refresh
                ' or reset to parameter defaults. CloseOptionControl removes exactly this set.
                AddHandler optionControl.ChangeDiagramType, AddressOf ChangeDiagramTypeHandler
                AddHandler optionControl.RequestDataUpdate, AddressOf RequestDataUpdateHandler
                AddHandler optionControl.RequestReset, AddressOf RequestResetHandler
                AddHandler _OptionWindow.KeyDown, AddressOf OptionWindowKeyDownHandler
                AddHandler _OptionWindow.Closing, AddressOf OptionWindowClosingHandler
            End If
            _OptionWindow.Show()
            _OptionWindow.Activate()
            _OptionWindow.BringIntoView()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The only path that really closes the window. The Closing handler must be removed before
    ''' Close is called, otherwise OptionWindowClosingHandler would cancel the close and merely hide
    ''' the window. Setting the field to Nothing makes the next OpenSettingsWindow build a fresh
    ''' dialog around the then-current settings.
    ''' </summary>
    Private Sub CloseOptionControl()
        Try
            Dim optionWindow = _OptionWindow
            If optionWindow Is Nothing Then Exit Sub
            Dim optionControl = optionWindow.Content
            If optionControl Is Nothing Then Exit Sub
            If Not TypeOf optionControl Is simonDiagramOptions Then Exit Sub
            Dim diagOptControl = CType(optionControl, simonDiagramOptions)
            RemoveHandler diagOptControl.ChangeDiagramType, AddressOf ChangeDiagramTypeHandler
            RemoveHandler diagOptControl.RequestDataUpdate, AddressOf RequestDataUpdateHandler
            RemoveHandler diagOptControl.RequestReset, AddressOf RequestResetHandler
            RemoveHandler optionWindow.KeyDown, AddressOf OptionWindowKeyDownHandler
            RemoveHandler optionWindow.Closing, AddressOf OptionWindowClosingHandler
            diagOptControl.CleanUp()
            optionWindow.Close()
            _OptionWindow = Nothing
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the left Ctrl, Alt and Shift keys together with D toggle developer mode. Switching it
    ''' on requires the password dialog, and any result other than True leaves it off. Switching it
    ''' off needs no password.
    ''' </summary>
    Private Sub OptionWindowKeyDownHandler(sender As Object, e As KeyEventArgs)
        Try
            If sender Is Nothing OrElse Not TypeOf sender Is Window Then Exit Sub
            Dim optWindow = CType(sender, Window)
            Dim optionControl = optWindow.Content
            If optionControl Is Nothing OrElse Not TypeOf optionControl Is simonDiagramOptions Then Exit Sub
            Dim diagOptControl = CType(optionControl, simonDiagramOptions)
            Dim cache = CacheInstance
            'Developer Mode handler
            If e.Key = Key.D Then
                If Keyboard.IsKeyDown(Key.LeftCtrl) Then
                    If Keyboard.IsKeyDown(Key.LeftAlt) Then
                        If Keyboard.IsKeyDown(Key.LeftShift) Then
                            Dim tmpDevModesActive = _DeveloperModeActive
                            If Not tmpDevModesActive Then
                                If Not New winEnterPasswordDialog(cache).ShowDialog() Then Exit Sub
                            End If
                            ' The flag is toggled from the value read before the dialog, and the
                            ' new state is then pushed to the options control.
                            _DeveloperModeActive = Not tmpDevModesActive
                            diagOptControl.SetDeveloperMode(_DeveloperModeActive)
                            Console.WriteLine(String.Format(SiMon_Languages.Resources.developer_mode_active, _DeveloperModeActive))
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub ManualRefresh_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            RefreshData()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the refresh timer back on, undoing the pause set by a manual range request. It then
    ''' raises a Data request without explicit dates. With no settings loaded, nothing happens.
    ''' </summary>
    Private Sub RefreshData()
        Try
            Dim settings = DiagramSettings
            If settings Is Nothing Then Exit Sub
            settings.DisableRefreshTimer = False
            RaiseUpdateDataRangeRequest(settings, DiagramDataUpdateBehaviour.Data)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Bar and Pie show only the latest value; Line and any other type use the full series.
    ''' Example: Pie gives True, so OnlyLastValue is set on the settings.
    ''' </summary>
    Private Function DiagramTypeUsesOnlyLastValue(diagramType As DiagramType) As Boolean
        Select Case diagramType
            Case DiagramType.Line : Return False
            Case DiagramType.Bar,
                 DiagramType.Pie : Return True
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' The existing settings object is mutated in place, so each assignment goes through the
    ''' PropertyChanged handler and may save the file before the rebuild. The chart is then rebuilt
    ''' with updateHashcode True and without cleaning up the settings it is reusing.
    ''' </summary>
    Private Sub ChangeDiagramTypeHandler(sender As Object, newType As DiagramType)
        Try
            If DiagramSettings Is Nothing Then Exit Sub
            DiagramSettings.SelectedDiagramType = newType
            DiagramSettings.OnlyLastValue = DiagramTypeUsesOnlyLastValue(newType)
            CreateAndReplaceDiagram(DiagramSettings, True, True, False)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub RequestDataUpdateHandler(sender As Object, e As EventArgs)
        Try
            RefreshData()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The options window is closed first because it still holds the settings being discarded.
    ''' Deleting the JSON file makes the parameter values win. If the new parameter settings are
    ''' built, assigning them during the rebuild writes a fresh file when a filename is set. With no
    ''' filename the location is Nothing and File.Exists returns False, so nothing is deleted.
    ''' </summary>
    Private Sub RequestResetHandler(sender As Object, e As EventArgs)
        Try
            If _OptionWindow IsNot Nothing Then CloseOptionControl()

            Dim diagramFileSettings = GetSettingsFileLocation(Filename)
            If System.IO.File.Exists(diagramFileSettings) Then System.IO.File.Delete(diagramFileSettings)
            Dim evaluatedSettings = EvaluateParameterSettings()
            If evaluatedSettings IsNot Nothing Then
                CreateAndReplaceDiagram(evaluatedSettings, True, True, True)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling the close and hiding the window keeps the same window instance and its handlers
    ''' for the next OpenSettingsWindow call.
    ''' </summary>
    Private Sub OptionWindowClosingHandler(sender As Object, e As CancelEventArgs)
        Try
            If sender Is Nothing OrElse Not TypeOf sender Is Window Then Exit Sub
            Dim senderWindow = CType(sender, Window)
            senderWindow.Hide()
            e.Cancel = True
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
#End Region

#Region "Parameterhandling"
    ''' <summary>
    ''' Copies this control's bound properties into a new settings object. Colors are normalised to
    ''' hex with "#000000" as the fallback, and only DKs present in the cache are added. Any
    ''' exception is logged and Nothing is returned, which makes Control_Loaded stop and makes a
    ''' reset skip the rebuild.
    ''' </summary>
    Private Function EvaluateParameterSettings() As clsDiagramSettings
        Try
            '#Charttype
            Dim paramDiagramType = ParseDiagramType(ChartType)

            '#refreshtimer
            Dim paramRefreshTimer = ParseRefreshTimer()

            Dim paramOnlyLastValue = DiagramTypeUsesOnlyLastValue(paramDiagramType)

            '#Von
            Dim paramVon = Von
            ' A blank Von still gets stored as FromDateString; FromDateHasBeenSet records whether
            ' a non-blank value was supplied.
            Dim vonHasBeenSet = Not String.IsNullOrWhiteSpace(paramVon)

            '#Bis
            Dim paramBis = Bis
            Dim bisHasBeenSet = Not String.IsNullOrWhiteSpace(paramBis)

            Dim paramFontColor = EvaluateParameterColor(FontColor)
            Dim paramAxisColor = EvaluateParameterColor(AxisBorderColor)

            Dim paramLegendFontColor = EvaluateParameterColor(LegendFontColor)
            Dim paramLegendBackgroundColor = EvaluateParameterColor(LegendBackgroundColor)

            Dim settings As New clsDiagramSettings()
            Dim paramDataKonfigs = InitParameterDKs()
            If paramDataKonfigs IsNot Nothing Then
                For Each dk In paramDataKonfigs
                    settings.AddDK(dk)
                Next
            End If
            settings.SelectedDiagramType = paramDiagramType
            settings.ShowZoomBar = ShowZoomBar
            settings.MaxDataLimit = MaxDataCount
            ' Refresh-timer values are copied only when RefreshTimer is positive. Otherwise the
            ' new settings keep their own timer defaults and RefreshTimerHasBeenSet stays
            ' untouched.
            If paramRefreshTimer.HasValue Then
                settings.RefreshTimerTimespan = paramRefreshTimer.Value
                settings.RefreshTimerValue = RefreshTimer
                settings.RefreshTimerBehaviour = RefreshBehaviour
                settings.RefreshTimerHasBeenSet = True
            End If
            settings.ShowLiveChanges = ShowLiveChanges
            settings.OnlyLastValue = paramOnlyLastValue
            settings.FromDateString = paramVon
            settings.FromDateHasBeenSet = vonHasBeenSet
            settings.ToDateString = paramBis
            settings.ToDateHasBeenSet = bisHasBeenSet
            settings.ShowXAxis = ShowXAxis
            settings.ShowYAxis = ShowYAxis
            ' Double.MinValue and Double.MaxValue are the property defaults and mean "no fixed
            ' limit". Example: StaticYAxis_Min = 0 sets MinYAxisLimit to 0 and MinYAxisLimitSet to
            ' True, while an untouched Max leaves the upper limit unset.
            If StaticYAxis_Min <> Double.MinValue Then
                settings.MinYAxisLimit = StaticYAxis_Min
                settings.MinYAxisLimitSet = True
            End If
            If StaticYAxis_Max <> Double.MaxValue Then
                settings.MaxYAxisLimit = StaticYAxis_Max
                settings.MaxYAxisLimitSet = True
            End If
            settings.ShowLegend = ShowLegend
            settings.LegendPlacement = LegendPlacement
            settings.LegendWidth = LegendWidth
            settings.FontColorString = paramFontColor
            settings.AxisLineColorString = paramAxisColor
            settings.LegendFontColorString = paramLegendFontColor
            settings.LegendBackgroundColorString = paramLegendBackgroundColor
            ' Called with False after all fields are filled, so the hash covers the final values.
            ' The reload and reset paths only pass True later, inside CreateAndReplaceDiagram.
            settings.UpdateDiagramSettingsHash(False)
            Return settings
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True with settings assigned only when the file exists and deserialises to a non-null
    ''' object. In every other case settings is set to Nothing and False is returned. Malformed
    ''' JSON, IO errors and a missing DatakonfigCollection all end in the Catch, so the caller falls
    ''' back to the parameter settings.
    ''' </summary>
    Private Function TryReadingSettingsFromFile(diagramFilename As String, ByRef settings As clsDiagramSettings) As Boolean
        Try
            If Not String.IsNullOrWhiteSpace(diagramFilename) Then
                Dim settingsFileLocation = GetSettingsFileLocation(diagramFilename)
                If String.IsNullOrWhiteSpace(settingsFileLocation) Then Return False
                If Not IO.File.Exists(settingsFileLocation) Then Return False
                Dim readsettings = JsonConvert.DeserializeObject(Of clsDiagramSettings)(IO.File.ReadAllText(settingsFileLocation))
                If readsettings IsNot Nothing Then
                    'Reintegrate Datakonfigs to circumvent object duplication with other diagrams. Get DK from Cache
                    For Each dkConfig In readsettings.DatakonfigCollection
                        Dim dataKonfig As PelnoVia.clsDataKonfig = Nothing
                        dataKonfig = CacheInstance.GetDKFromCacheBySname(dkConfig.DKSName)
                        If dataKonfig IsNot Nothing Then
                            dkConfig.DK = dataKonfig
                        Else
                            Logging.LogInfo($"DK '{dkConfig.DKSName}' not found.")
                        End If
                    Next
                    ' The file's stored filename is overwritten with the name used for the lookup.
                    ' InitDatakonfigs runs only after the cached DK objects have been attached.
                    readsettings.Filename = diagramFilename
                    readsettings.InitDatakonfigs()
                    settings = readsettings

                    Return True
                End If
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        settings = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Every property change on the current settings rewrites the whole JSON file when a filename
    ''' is set. Three legend properties are applied to this control directly. After that, a
    ''' property's DiagramSetting attribute decides whether data is requested: properties without
    ''' the attribute, or marked OnlyUIChange, raise no request.
    ''' </summary>
    Private Sub DiagramSettings_PropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        Try
            If sender Is Nothing OrElse Not TypeOf sender Is clsDiagramSettings Then Exit Sub
            Dim configuration = CType(sender, clsDiagramSettings)
            If _FilenameHasBeenSet Then
                UpdateSettingsFile(configuration)
            End If

            Select Case e.PropertyName
                Case NameOf(clsDiagramSettings.LegendBackgroundColorString)
                    ' An unparsable color string gives the parser's Nothing fallback, and that
                    ' brush is assigned as is.
                    Dim legendBackgroundBrush = ColorParser.ParseStringColorToBrush(configuration.LegendBackgroundColorString, Nothing)
                    CurrentLegendBackgroundColor = legendBackgroundBrush
                Case NameOf(clsDiagramSettings.LegendFontColorString)
                    Dim legendFontBrushColor = ColorParser.ParseStringColorToBrush(configuration.LegendFontColorString, Nothing)
                    ' Only the entries currently in the legend are recoloured. Entries created by
                    ' a later rebuild get their color from the new chart.
                    For Each legEntry In LegendItems
                        legEntry.EntryTextColorBrush = legendFontBrushColor
                    Next
                Case NameOf(clsDiagramSettings.ShowLegend)
                    Dim legendVis = configuration.ShowLegend
                    ' Mirrors the settings value into the ShowLegend dependency property, so
                    ' bindings to that property follow changes made in the options dialog.
                    ShowLegend = legendVis
            End Select

            Dim diagramPropertySetting = DiagramSettingAttributeHelper.GetDiagramPropertySetting(GetType(clsDiagramSettings), e.PropertyName)
            If Not diagramPropertySetting Is Nothing AndAlso Not diagramPropertySetting.OnlyUIChange Then
                RaiseUpdateDataRangeRequest(configuration, diagramPropertySetting.DataUpdateBehaviour)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Always writes to the location derived from this control's Filename, not from
    ''' settings.Filename. The old file is deleted first, and the new one is written only when
    ''' nothing remains at that path. The content is the full settings object as indented JSON.
    ''' </summary>
    Private Sub UpdateSettingsFile(settings As clsDiagramSettings)
        Try
            If settings Is Nothing Then Exit Sub
            If Not _FilenameHasBeenSet Then
                'settingsfile gets not written if no filename is set
                Exit Sub
            End If

            Dim diagramFilename = Me.Filename
            Dim settingsFileLocation = GetSettingsFileLocation(diagramFilename)
            If String.IsNullOrWhiteSpace(settingsFileLocation) Then Exit Sub
            If System.IO.File.Exists(settingsFileLocation) Then
                System.IO.File.Delete(settingsFileLocation)
            End If

            If System.IO.File.Exists(settingsFileLocation) Then Exit Sub
            Dim contentToWrite = JsonConvert.SerializeObject(settings, Formatting.Indented)
            System.IO.File.WriteAllText(settingsFileLocation, contentToWrite)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Directory.CreateDirectory creates the folder when it is missing and returns the existing
    ''' folder otherwise. Nothing is returned when creation fails, which disables both reading and
    ''' writing of settings files.
    ''' </summary>
    Private Function CheckDiagramSettingsLocation() As DirectoryInfo
        Try
            Return Directory.CreateDirectory(Path.Combine(_SiMonAppDataLocation, "diagramsettings"))
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Filename must be a plain file name. Any invalid file-name character, including path
    ''' separators, gives Nothing. ChangeExtension replaces only the last extension: "Plant1"
    ''' becomes "Plant1.json", "Plant1.diag" becomes "Plant1.json", and "Line.A.B" becomes
    ''' "Line.A.json". Two filenames that differ only in their last extension therefore share one
    ''' settings file.
    ''' </summary>
    Private Function GetSettingsFileLocation(diagramFilename As String) As String
        'Qualified filename pls!
        If String.IsNullOrWhiteSpace(diagramFilename) Then Return Nothing
        If diagramFilename.IndexOfAny(System.IO.Path.GetInvalidFileNameChars) >= 0 Then Return Nothing
        Dim diagramSettingDir = CheckDiagramSettingsLocation()
        If diagramSettingDir Is Nothing Then Return Nothing
        Return System.IO.Path.ChangeExtension(System.IO.Path.Combine(diagramSettingDir.FullName, diagramFilename), ".json")
    End Function

    ''' <summary>
    ''' With no colors, the result is "#000000". A single color applies to every DK index. Otherwise
    ''' colors are matched by index, and an index past the end gets the default. Example:
    ''' {"Red","Blue"} at index 2 gives "#000000", while {"Red"} at index 5 gives the parsed "Red".
    ''' </summary>
    Private Function EvaluateDKColor(parameterColors As String(), currentDKIndex As Integer) As String
        Dim defaultColor = "#000000"
        If parameterColors Is Nothing OrElse parameterColors.Length = 0 Then
            Return defaultColor
        ElseIf parameterColors.Length = 1 Then
            Return EvaluateParameterColor(parameterColors(0))
        ElseIf currentDKIndex < parameterColors.Length Then
            Return EvaluateParameterColor(parameterColors(currentDKIndex))
        Else
            Return defaultColor
        End If
    End Function

    ''' <summary>
    ''' Anything the parser cannot turn into a hex string becomes "#000000".
    ''' </summary>
    Private Function EvaluateParameterColor(colorValue As String) As String
        Dim colorString = ColorParser.ParseStringColorToHex(colorValue)
        If colorString Is Nothing Then
            Return "#000000"
        Else
            Return colorString
        End If
    End Function

    ''' <summary>
    ''' Each target DK whose DKSName is a key in the cache dictionary with a non-null value gets the
    ''' cached DK assigned in place and is kept. Other entries are dropped without logging. If
    ''' anything throws, for example when TargetDataKonfigs is Nothing, an empty list is returned
    ''' and any partial result is discarded.
    ''' </summary>
    Private Function InitParameterDKs() As List(Of clsDiagramDataKonfig)
        Try
            Dim cache = CacheInstance
            Dim usedDataKonfigs = New List(Of clsDiagramDataKonfig)
            For Each dataKonfig In TargetDataKonfigs
                If cache.NewDKCacheDictionary.ContainsKey(dataKonfig.DKSName) Then
                    Dim foundDK = cache.NewDKCacheDictionary(dataKonfig.DKSName)
                    If foundDK IsNot Nothing Then
                        dataKonfig.DK = foundDK
                        usedDataKonfigs.Add(dataKonfig)
                    End If
                End If
            Next
            Return usedDataKonfigs
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return New List(Of clsDiagramDataKonfig)
    End Function
#End Region

#Region "Factory"
    ''' <summary>
    ''' Only Line, Bar and Pie produce a chart; any other type, or an exception in Init or
    ''' InvalidateModel, gives Nothing. Init must receive the settings before the model is
    ''' invalidated.
    ''' </summary>
    Private Function CreateDiagramControl(settings As clsDiagramSettings) As DiagramBase
        Try
            Dim DiagramControl As DiagramBase = Nothing
            Select Case settings.SelectedDiagramType
                Case DiagramType.Line : DiagramControl = New LineChart()
                Case DiagramType.Bar : DiagramControl = New BarChart()
                Case DiagramType.Pie : DiagramControl = New PieChart()
            End Select

            If DiagramControl IsNot Nothing Then
                DiagramControl.Init(settings)
                DiagramControl.InvalidateModel(True)
                Return DiagramControl
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing
    End Function
#End Region

#Region "Events (Diagram to cache)"
    ''' <summary>
    ''' Request to cache for new diagramdata
    ''' </summary>
    Public Event UpdateDataRangeRequest As EventHandler(Of DiagramUpdateRequestEventArgs)
    ''' <summary>
    ''' No explicit range is passed (both dates are Nothing). This overload is used by loading,
    ''' refreshing, settings changes and the manual-range reset.
    ''' </summary>
    Private Sub RaiseUpdateDataRangeRequest(settings As clsDiagramSettings, behaviour As DiagramDataUpdateBehaviour)
        RaiseEvent UpdateDataRangeRequest(Me, New DiagramUpdateRequestEventArgs(settings, behaviour, Nothing, Nothing))
    End Sub
    ''' <summary>
    ''' Carries an explicit range and is used only by the manual date selection. Raising the event
    ''' does nothing when no handler is attached.
    ''' </summary>
    Private Sub RaiseUpdateDataRangeRequest(settings As clsDiagramSettings, behaviour As DiagramDataUpdateBehaviour, fromDate As Date, toDate As Date)
        RaiseEvent UpdateDataRangeRequest(Me, New DiagramUpdateRequestEventArgs(settings, behaviour, fromDate, toDate))
    End Sub

    ''' <summary>
    ''' RefreshTimer is in seconds. Example: 30 gives 00:00:30, while 0 or a negative value gives
    ''' Nothing and no timer settings are copied.
    ''' </summary>
    Private Function ParseRefreshTimer() As TimeSpan?
        Try
            If RefreshTimer > 0 Then
                Return TimeSpan.FromSeconds(RefreshTimer)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The input is lower-cased and compared with the localized resource strings, so it matches
    ''' only where those resources are lower case. Blank or unmatched values fall back to Line.
    ''' </summary>
    Private Function ParseDiagramType(valueString As String) As DiagramType
        If String.IsNullOrWhiteSpace(valueString) Then Return DiagramType.Line
        Select Case valueString.ToLower
            Case SiMon_Languages.Resources.line : Return DiagramType.Line
            Case SiMon_Languages.Resources.bar : Return DiagramType.Bar
            Case SiMon_Languages.Resources.pie : Return DiagramType.Pie
            Case Else
                Return DiagramType.Line
        End Select
    End Function
#End Region

#Region "UI Interaction"
    ''' <summary>
    ''' Setting the flag to False before True means notifications for both values fire, even when a
    ''' toast is already visible, so bindings see a fresh show for each new message.
    ''' </summary>
    Private Sub ShowToastMessage(message As String)
        IsToastVisible = False
        ToastMessage = message
        IsToastVisible = True
    End Sub

    ''' <summary>
    ''' If the from-date is cleared, it is restored from the settings. If both dates are set and the
    ''' to-date lies before the new from-date, the to-date becomes from plus five minutes. Example:
    ''' from 10:00 and to 09:30 change the to-date to 10:05. The picker closes only once both dates
    ''' are set.
    ''' </summary>
    Private Sub DatePicker_SelectedFromDateChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of DateTime?))
        Dim fromDate = DatePickerFromDate
        Dim toDate = DatePickerToDate
        Dim settings = Me.DiagramSettings
        If Not fromDate.HasValue Then
            Dim setFromDate = settings?.FromDate
            If setFromDate.HasValue Then
                DatePickerFromDate = setFromDate.Value
                Exit Sub
            End If
        Else
            If toDate.HasValue Then
                If toDate.Value < fromDate.Value Then
                    DatePickerToDate = fromDate.Value.AddMinutes(5)
                    ShowToastMessage("To-date has been adjusted")
                End If
                CloseDateTimePicker(sender)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the from-date handler. A cleared to-date is restored from the settings, and a
    ''' to-date before the from-date moves the from-date to five minutes before it. Example: from
    ''' 10:00 and to 09:30 change the from-date to 09:25.
    ''' </summary>
    Private Sub DatePicker_SelectedToDateChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of DateTime?))
        Dim fromDate = DatePickerFromDate
        Dim toDate = DatePickerToDate
        Dim settings = Me.DiagramSettings
        If Not toDate.HasValue Then
            Dim setToDate = settings?.ToDate
            If setToDate.HasValue Then
                DatePickerToDate = setToDate.Value
                Exit Sub
            End If
        Else
            If fromDate.HasValue Then
                If toDate.Value < fromDate.Value Then
                    DatePickerFromDate = toDate.Value.AddMinutes(-5)
                    ShowToastMessage("From-date has been adjusted")
                End If
                CloseDateTimePicker(sender)
            End If
        End If
    End Sub

    Private Sub CloseDateTimePicker(sender As Object)
        If sender Is Nothing Then Exit Sub
        If TypeOf sender Is DateTimePicker Then
            CType(sender, DateTimePicker).IsDropDownOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Both dates are required, otherwise nothing happens. A from-date later than the to-date only
    ''' shows a toast, while equal dates are accepted. The refresh timer is disabled so automatic
    ''' refreshes do not replace the chosen range. The request is raised even when no settings are
    ''' loaded.
    ''' </summary>
    Private Sub ManualValueRequest_Button_Click(sender As Object, e As RoutedEventArgs)
        Dim fromDate = DatePickerFromDate
        Dim toDate = DatePickerToDate
        Dim settings = DiagramSettings
        If Not (fromDate Is Nothing OrElse toDate Is Nothing) Then
            Dim fromDateValue = fromDate.Value
            Dim toDateValue = toDate.Value
            If fromDateValue > toDateValue Then
                'Show warning
                ShowToastMessage("From-date greater than to-date")
                Exit Sub
            End If
            If Not settings Is Nothing Then settings.DisableRefreshTimer = True
            ManualSelectionIsActive = True
            IsDatePickerMenuOpen = False
            RaiseUpdateDataRangeRequest(settings, DiagramDataUpdateBehaviour.Data, fromDateValue, toDateValue)
        End If
    End Sub

    ''' <summary>
    ''' The from-date is set to Date.MinValue before the to-date is restored, so the
    ''' to-date-before-from-date check cannot trigger an adjustment should the picker report that
    ''' change. The settings' from-date is then restored. The timer is re-enabled and a Data request
    ''' without explicit dates replaces the manual range.
    ''' </summary>
    Private Sub ManualValueReset_Button_Click(sender As Object, e As RoutedEventArgs)
        Dim settings = DiagramSettings
        If Not settings Is Nothing Then
            DatePickerFromDate = Date.MinValue
            DatePickerToDate = settings.ToDate
            DatePickerFromDate = (settings.FromDate)
            settings.DisableRefreshTimer = False
        End If
        ManualSelectionIsActive = False
        RaiseUpdateDataRangeRequest(settings, DiagramDataUpdateBehaviour.Data)
        IsDatePickerMenuOpen = False
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Plain CLR property. InitParameterDKs reads it and also assigns cached DK objects into its
    ''' entries, and CalculateDiagramHash joins its DKSName values.
    ''' </summary>
    Private _TargetDataKonfigs As New ObjectModel.ObservableCollection(Of clsDiagramDataKonfig)
    Public Property TargetDataKonfigs As ObjectModel.ObservableCollection(Of clsDiagramDataKonfig)
        Set(value As ObjectModel.ObservableCollection(Of clsDiagramDataKonfig))
            _TargetDataKonfigs = value
            RaisePropertyChanged("TargetDataKonfigs")
        End Set
        Get
            Return _TargetDataKonfigs
        End Get
    End Property

    ''' <summary>
    ''' Seconds between automatic refreshes; only positive values are copied into the settings.
    ''' </summary>
    Private _RefreshTimer As Integer
    Public Property RefreshTimer As Integer
        Set(value As Integer)
            _RefreshTimer = value
            RaisePropertyChanged("RefreshTimer")
        End Set
        Get
            Return _RefreshTimer
        End Get
    End Property

    Private _RefreshBehaviour As RefreshBehaviour = RefreshBehaviour.All
    Public Property RefreshBehaviour As RefreshBehaviour
        Set(value As RefreshBehaviour)
            _RefreshBehaviour = value
            RaisePropertyChanged(NameOf(RefreshBehaviour))
        End Set
        Get
            Return _RefreshBehaviour
        End Get
    End Property

    Private _ShowLiveChanges As Boolean
    Public Property ShowLiveChanges As Boolean
        Set(value As Boolean)
            _ShowLiveChanges = value
            RaisePropertyChanged("ShowLiveChanges")
        End Set
        Get
            Return _ShowLiveChanges
        End Get
    End Property

    ''' <summary>
    ''' Passed unchanged to the settings as FromDateString; a blank value clears FromDateHasBeenSet.
    ''' </summary>
    Private _Von As String = "jetzt|-3|minutes"
    Public Property Von As String
        Set(value As String)
            _Von = value
            RaisePropertyChanged("Von")
        End Set
        Get
            Return _Von
        End Get
    End Property

    Private _Bis As String = "jetzt"
    Public Property Bis As String
        Set(value As String)
            _Bis = value
            RaisePropertyChanged("Bis")
        End Set
        Get
            Return _Bis
        End Get
    End Property

    ''' <summary>
    ''' Used both as the key of the JSON settings file and as a hash input. It must be a valid file
    ''' name for settings to persist.
    ''' </summary>
    Private _Filename As String
    Public Property Filename As String
        Set(value As String)
            _Filename = value
            RaisePropertyChanged("Filename")
        End Set
        Get
            Return _Filename
        End Get
    End Property

    ''' <summary>
    ''' Matched against the localized type names by ParseDiagramType; anything unmatched gives a
    ''' line chart.
    ''' </summary>
    Private _ChartType As String
    Public Property ChartType As String
        Set(value As String)
            _ChartType = value
            RaisePropertyChanged("ChartType")
        End Set
        Get
            Return _ChartType
        End Get
    End Property

    Private m_FontColor As String
    ''' <summary>
    ''' Copied to the settings as MaxDataLimit, default -1. Like the other dependency properties
    ''' below, it is read only by EvaluateParameterSettings, so changing it after load does not
    ''' affect the current settings until a reset rebuilds them.
    ''' </summary>
    Public Property MaxDataCount As Integer
        Get
            Return CInt(GetValue(MaxDataCountProperty))
        End Get
        Set(value As Integer)
            SetValue(MaxDataCountProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for MaxDataCount.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly MaxDataCountProperty As DependencyProperty = DependencyProperty.Register("MaxDataCount", GetType(Integer), GetType(simonDiagramm2),
                                                                                                    New FrameworkPropertyMetadata(-1, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MaxDataCountChanged))

    Private Shared Sub MaxDataCountChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property ShowXAxis As Boolean
        Get
            Return CBool(GetValue(ShowXAxisProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowXAxisProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for ShowXAxis.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly ShowXAxisProperty As DependencyProperty = DependencyProperty.Register("ShowXAxis", GetType(Boolean), GetType(simonDiagramm2),
                                                                                                    New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ShowXAxisChanged))

    Private Shared Sub ShowXAxisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property ShowYAxis As Boolean
        Get
            Return CBool(GetValue(ShowYAxisProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowYAxisProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for ShowYAxis.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly ShowYAxisProperty As DependencyProperty = DependencyProperty.Register("ShowYAxis", GetType(Boolean), GetType(simonDiagramm2),
                                                                                                    New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ShowYAxisChanged))

    Private Shared Sub ShowYAxisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' The default Double.MinValue is the sentinel for "no fixed lower limit" in
    ''' EvaluateParameterSettings.
    ''' </summary>
    Public Property StaticYAxis_Min As Double
        Get
            Return DirectCast(GetValue(StaticYAxis_MinProperty), Double)
        End Get
        Set(value As Double)
            SetValue(StaticYAxis_MinProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for StaticYAxis_Min.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly StaticYAxis_MinProperty As DependencyProperty = DependencyProperty.Register("StaticYAxis_Min", GetType(Double), GetType(simonDiagramm2), New FrameworkPropertyMetadata(Double.MinValue, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf StaticYAxis_MinChanged)))

    Private Shared Sub StaticYAxis_MinChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' The default Double.MaxValue is the sentinel for "no fixed upper limit" in
    ''' EvaluateParameterSettings.
    ''' </summary>
    Public Property StaticYAxis_Max As Double
        Get
            Return DirectCast(GetValue(StaticYAxis_MaxProperty), Double)
        End Get
        Set(value As Double)
            SetValue(StaticYAxis_MaxProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for StaticYAxis_Max.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly StaticYAxis_MaxProperty As DependencyProperty = DependencyProperty.Register("StaticYAxis_Max", GetType(Double), GetType(simonDiagramm2), New FrameworkPropertyMetadata(Double.MaxValue, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf StaticYAxis_MaxChanged)))

    Private Shared Sub StaticYAxis_MaxChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property ShowMiniMenu As Boolean
        Get
            Return DirectCast(GetValue(ShowMiniMenuProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(ShowMiniMenuProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for ShowMiniMenu.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly ShowMiniMenuProperty As DependencyProperty = DependencyProperty.Register("ShowMiniMenu", GetType(Boolean), GetType(simonDiagramm2), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ShowMiniMenuChanged)))

    Private Shared Sub ShowMiniMenuChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property ShowZoomBar As Boolean
        Get
            Return CBool(GetValue(ShowZoomBarProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowZoomBarProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for ShowZoomBar.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly ShowZoomBarProperty As DependencyProperty = DependencyProperty.Register("ShowZoomBar", GetType(Boolean), GetType(simonDiagramm2),
                                                                                                    New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ShowZoomBarChanged))

    Private Shared Sub ShowZoomBarChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' The default "Black" goes through EvaluateParameterColor, so the settings receive the
    ''' parser's hex form, or "#000000" when parsing fails.
    ''' </summary>
    Public Property FontColor As String
        Get
            Return DirectCast(GetValue(FontColorProperty), String)
        End Get
        Set(value As String)
            SetValue(FontColorProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for FontColor.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly FontColorProperty As DependencyProperty = DependencyProperty.Register("FontColor", GetType(String), GetType(simonDiagramm2),
                                                                                                    New FrameworkPropertyMetadata("Black", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf FontColorChanged))

    Private Shared Sub FontColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property AxisBorderColor As String
        Get
            Return DirectCast(GetValue(AxisBorderColorProperty), String)
        End Get
        Set(value As String)
            SetValue(AxisBorderColorProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for AxisBorderColor.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly AxisBorderColorProperty As DependencyProperty = DependencyProperty.Register("AxisBorderColor", GetType(String), GetType(simonDiagramm2),
                                                                                                       New FrameworkPropertyMetadata("Black", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf AxisBorderColorChanged))

    Private Shared Sub AxisBorderColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property LegendFontColor As String
        Get
            Return DirectCast(GetValue(LegendFontColorProperty), String)
        End Get
        Set(value As String)
            SetValue(LegendFontColorProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for LegendFontColor.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly LegendFontColorProperty As DependencyProperty = DependencyProperty.Register("LegendFontColor", GetType(String), GetType(simonDiagramm2),
                                                                                                       New FrameworkPropertyMetadata("Black", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf LegendFontColorChanged))

    Private Shared Sub LegendFontColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' The default "Transparent" is normalised to hex in the same way as the other colors.
    ''' </summary>
    Public Property LegendBackgroundColor As String
        Get
            Return DirectCast(GetValue(LegendBackgroundColorProperty), String)
        End Get
        Set(value As String)
            SetValue(LegendBackgroundColorProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for LegendBackgroundColor.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly LegendBackgroundColorProperty As DependencyProperty = DependencyProperty.Register("LegendBackgroundColor", GetType(String), GetType(simonDiagramm2),
                                                                                                             New FrameworkPropertyMetadata("Transparent", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf LegendBackgroundColorChanged))

    Private Shared Sub LegendBackgroundColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Set from outside at design time, and also written back by the settings PropertyChanged
    ''' handler when ShowLegend changes in the options dialog.
    ''' </summary>
    Public Property ShowLegend As Boolean
        Get
            Return CBool(GetValue(ShowLegendProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowLegendProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for ShowLegend.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly ShowLegendProperty As DependencyProperty = DependencyProperty.Register("ShowLegend", GetType(Boolean), GetType(simonDiagramm2),
                                                                                                  New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ShowLegVisChanged))

    Private Shared Sub ShowLegVisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property LegendPlacement As LegendPlacement
        Get
            Return DirectCast(GetValue(LegendPlacementProperty), LegendPlacement)
        End Get
        Set(value As LegendPlacement)
            SetValue(LegendPlacementProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for LegendPlacement.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly LegendPlacementProperty As DependencyProperty = DependencyProperty.Register("LegendPlacement", GetType(LegendPlacement), GetType(simonDiagramm2),
                                                                                                       New FrameworkPropertyMetadata(LegendPlacement.Right, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf LegendPlacementChanged))

    Private Shared Sub LegendPlacementChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property LegendWidth As Double
        Get
            Return DirectCast(GetValue(LegendWidthProperty), Double)
        End Get
        Set(value As Double)
            SetValue(LegendWidthProperty, value)
        End Set
    End Property

    ' Using a DependencyProperty as the backing store for LegendWidth.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly LegendWidthProperty As DependencyProperty = DependencyProperty.Register("LegendWidth", GetType(Double), GetType(simonDiagramm2),
                                                                                                  New FrameworkPropertyMetadata(150.0R, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf LegendWidthChanged))


    Private Shared Sub LegendWidthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub


    ''' <summary>
    ''' Collects the names of all public static DependencyProperty fields on the runtime type and
    ''' strips "Property" from each, giving "LegendWidthProperty" as "LegendWidth". The LINQ query
    ''' is deferred, so it is only evaluated when printConsole is True.
    ''' </summary>
    Private Sub GetDependencyPropertyCollection(Optional printConsole As Boolean = False)
        Dim dps = Me.GetType().GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public). _
            Where(Function(x) x.FieldType.Equals(GetType(DependencyProperty))). _
            Select(Function(x) x.Name). _
            Select(Function(x) x.Replace("Property", "")). _
            OrderBy(Function(x) x)

        If printConsole = True Then
            Console.WriteLine(String.Join(Environment.NewLine, dps))
            Console.WriteLine()
        End If
    End Sub
#End Region

#Region "Handlers"
    Private Sub Splitview_PaneClosing(sender As Object, e As SplitViewPaneClosingEventArgs)
    End Sub

    ''' <summary>
    ''' The legend entry comes from the clicked element's Tag. The picker's Color is bound two-way
    ''' to the DK's DiagramColor with the PropertyChanged trigger, so colors apply live while the
    ''' modal dialog is open. Clearing the value afterwards removes the binding, so the closed
    ''' picker no longer writes back.
    ''' </summary>
    Private Sub OpenColorPicker(sender As Object, e As MouseButtonEventArgs)
        Try
            If sender Is Nothing OrElse Not TypeOf sender Is FrameworkElement Then Exit Sub
            Dim legEntry As clsDiagramLegendEntry = CType(sender, FrameworkElement).GetTag(Of clsDiagramLegendEntry)
            If legEntry Is Nothing Then Exit Sub
            Dim dataKonfig = legEntry.DiagramDK
            Dim colorPicker As New winColorPicker()
            Dim colorBinding As New Binding()
            colorBinding.Source = dataKonfig
            colorBinding.Path = New PropertyPath("DiagramColor")
            colorBinding.Mode = BindingMode.TwoWay
            colorBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            colorPicker.SetBinding(winColorPicker.ColorProperty, colorBinding)
            colorPicker.ShowDialog()
            colorPicker.ClearValue(winColorPicker.ColorProperty)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


#End Region

#Region "Legend"
    ''' <summary>
    ''' Async Sub awaiting the dispatcher operation, so the refresh runs as a separate dispatcher
    ''' item after the current work. The refresh re-applies the view's sort. Exceptions from the
    ''' refresh are swallowed here.
    ''' </summary>
    Private Async Sub LegendRequestRefreshHandler(sender As Object, e As EventArgs)
        'wait for completion -> Fix problems with property bindings getting updated
        Try
            Await Dispatcher.BeginInvoke(Sub() LegendItemView?.Refresh())
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
