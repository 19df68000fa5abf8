' Keeps one shared data cache per datakonfig name for every subscribed diagram, fills it from
' websocket requests and live value changes, and pushes the results into each diagram's current
' control. SubscribeWithDiagram registers a diagram under its settings hash and under each of its
' datakonfig names, then either reuses cached data or requests the diagram's date range from the
' host. UnsubscribeWithDiagram reverses that registration and, once the last diagram with a
' settings hash leaves, queues the hash for cleanup. Two DispatcherTimers drive the periodic work:
' a one-second check that starts due refreshes, and a ten-second cleanup that drops cached data of
' hashes unsubscribed for more than five minutes. Subscriber maps are guarded by _SubscriberLock,
' the cache by _DKLock and the refresh list by _RefreshingDiagramsLock; code that holds both of
' the first two takes _SubscriberLock first.
Imports PelnoVia
Imports PelnoVia.clsDataKonfig
Imports SiMon_CommonControls.WPF
Imports SimonVis.clsDiagramSettings
Imports SimonVis.DiagramBase

''' <summary>
''' Class representing a diagram data storage. To automatically synchronize diagram data retrieval and storage between diagrams, each
''' datakonfig is stored within an exclusive diagram data cache. If a diagram subscribes to the data storage, the datakonfig linked
''' to the diagram will be added to the cache. If the same datakonfig is contained in multiple diagrams, the common data cache entry
''' allows for all diagrams to use the same data pool for displaying data. Entries get removed, if no diagram is subscribed to the
''' datakonfig anymore.
''' Diagrams also inform the data storage, when a certain visiblity range is needed. Asynchronous requests can update the cache data
''' and automatically refresh and update all subscrbed diagrams with the newly fetched data. Caching allows for faster response times
''' between diagram reloads such as simply switching to a previously viewed diagram.
''' Live data changes of datakonfigs will automatically update all diagrams connected to the datakonfig with the cached data, if the 
''' settings demand it.
''' </summary>
Public Class clsDiagramDataStorage
    ''' <summary>
    ''' When noDiagramDataStorageTimers is True, both timers are created and wired but left stopped,
    ''' and nothing in this class starts them later, so periodic refreshes and cache cleanup do not
    ''' run.
    ''' </summary>
    Public Sub New(cache As clsCache, Optional noDiagramDataStorageTimers As Boolean = False)
        _Cache = cache
        _DKDataDictionary = New Dictionary(Of String, clsDKDiagramData)
        _RefreshTimer = New System.Windows.Threading.DispatcherTimer
        ' Refresh due times are checked once per second, so a refresh starts up to about one
        ' second after LastDataUpdate plus RefreshTimerTimespan has passed.
        _RefreshTimer.Interval = TimeSpan.FromSeconds(1)
        AddHandler _RefreshTimer.Tick, AddressOf RefreshTimerTickHandler

        _CleanUpTimer = New System.Windows.Threading.DispatcherTimer
        ' Cleanup runs every ten seconds. With the five-minute _DeleteDataTimespan, a hash's
        ' cached data is cleared between five minutes and roughly five minutes ten seconds after
        ' its last diagram unsubscribed.
        _CleanUpTimer.Interval = TimeSpan.FromSeconds(10)
        AddHandler _CleanUpTimer.Tick, AddressOf CleanUpTimerTickHandler

        If Not noDiagramDataStorageTimers Then
            _RefreshTimer.Start()
            _CleanUpTimer.Start()
        End If
    End Sub
    ''' <summary>
    ''' Guards _SubscribedDiagrams, _SubscribedSettingsHashesDiagramDict,
    ''' _SubscribedDKToDiagramDictionary and _UnsubscribedDiagramHashes.
    ''' </summary>
    Private ReadOnly _SubscriberLock As New Object
    ''' <summary>
    ''' Every currently subscribed diagram. SubscribeWithDiagram ignores a diagram already in this
    ''' list, so each diagram is registered once.
    ''' </summary>
    ReadOnly _SubscribedDiagrams As New List(Of simonDiagramm2)
    ''' <summary>
    ''' Maps a settings hash to the diagrams subscribed with it. Lists are emptied on unsubscribe
    ''' but their keys stay, so a later subscription with the same hash appends to the old list.
    ''' </summary>
    ReadOnly _SubscribedSettingsHashesDiagramDict As New Dictionary(Of Integer, List(Of simonDiagramm2))
    ''' <summary>
    ''' Maps a datakonfig name to the diagrams showing it. DKPropertyChangedHandler uses it to find
    ''' which diagrams receive a live value.
    ''' </summary>
    ReadOnly _SubscribedDKToDiagramDictionary As New Dictionary(Of String, List(Of simonDiagramm2))
    ''' <summary>
    ''' Settings hashes whose last diagram unsubscribed, each with the time that happened. The
    ''' cleanup tick clears a hash's cache data once this time plus _DeleteDataTimespan has passed;
    ''' a resubscription with the hash removes it first.
    ''' </summary>
    ReadOnly _UnsubscribedDiagramHashes As New Dictionary(Of Integer, DateTime)
    ''' <summary>
    ''' Grace period before an unsubscribed hash's data is cleared; GetUnsubscriberDump also uses it
    ''' to show the next cleanup time.
    ''' </summary>
    ReadOnly _DeleteDataTimespan As TimeSpan = TimeSpan.FromMinutes(5)
    ''' <summary>
    ''' Diagrams whose settings have a refresh timer set; the refresh tick inspects only these.
    ''' </summary>
    ReadOnly _RefreshingDiagrams As New List(Of simonDiagramm2)
    ReadOnly _RefreshingDiagramsLock As New Object
    ''' <summary>
    ''' Cache entries keyed by the datakonfig's sName, each holding data per diagram through
    ''' clsDKDiagramData.
    ''' </summary>
    ReadOnly _DKDataDictionary As Dictionary(Of String, clsDKDiagramData)
    ''' <summary>
    ''' Guards _DKDataDictionary. Monitor locks are reentrant, so methods that hold this lock can
    ''' still call DataCacheContainsDK and GetDataCacheData, which take it again.
    ''' </summary>
    ReadOnly _DKLock As New Object
    ReadOnly _Cache As clsCache
    ReadOnly _RefreshTimer As System.Windows.Threading.DispatcherTimer
    ReadOnly _CleanUpTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' The list is copied under the lock and iterated outside it, so StartUpdateTaskAsync does not
    ''' run while _RefreshingDiagramsLock is held. Example: with LastDataUpdate 10:00:00 and
    ''' RefreshTimerTimespan 30 s, a tick at 10:00:30 does nothing because the sum must be strictly
    ''' earlier; the tick at 10:00:31 starts an update. LastDataUpdate only moves forward when a
    ''' request completes, so until then each following tick starts another attempt.
    ''' </summary>
    Private Sub RefreshTimerTickHandler(sender As Object, e As EventArgs)
        Dim tickTime As DateTime = DateTime.Now
        Dim diagramList As List(Of simonDiagramm2) = Nothing
        SyncLock (_RefreshingDiagramsLock)
            If _RefreshingDiagrams Is Nothing OrElse _RefreshingDiagrams.Count = 0 Then
                Exit Sub
            End If
            diagramList = New List(Of simonDiagramm2)(_RefreshingDiagrams)
        End SyncLock
        If diagramList IsNot Nothing Then
            'Start an update for all refreshing diagrams, if necessary
            For Each diag In diagramList
                Dim diagramSettings = diag.DiagramSettings
                If diagramSettings Is Nothing Then
                    Continue For
                End If
                ' Diagrams stay in the refresh list while DisableRefreshTimer is set and are only
                ' skipped here, so clearing the flag resumes refreshes without resubscribing.
                If Not diagramSettings.RefreshTimerHasBeenSet OrElse diagramSettings.DisableRefreshTimer Then
                    Continue For
                End If
                If diagramSettings.LastDataUpdate + diagramSettings.RefreshTimerTimespan < tickTime Then
                    Dim refreshBehaviour = diagramSettings.RefreshTimerBehaviour
                    ' The behaviour is read from the settings at tick time and passed along, so
                    ' the background task acts on that value.
                    StartUpdateTaskAsync(diag, diagramSettings, refreshBehaviour)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' _SubscriberLock and then _DKLock are held, so no diagram can resubscribe with a hash, and no
    ''' cache entry can change, while that hash's data is cleared. Example: a hash unsubscribed at
    ''' 10:00:00 is cleared by the first tick after 10:05:00.
    ''' </summary>
    Private Sub CleanUpTimerTickHandler(sender As Object, e As EventArgs)
        Dim tickTime As DateTime = DateTime.Now
        DumpCurrentStorageInformation()
        Console.WriteLine(SiMon_Languages.Resources.cleanup_old_data)
        SyncLock (_SubscriberLock)
            SyncLock (_DKLock)
                ' Expired hashes are collected first and removed after the loop, because a
                ' Dictionary cannot be modified while it is being enumerated.
                Dim removeList As New List(Of Integer)
                For Each entry In _UnsubscribedDiagramHashes
                    Dim settingsHash = entry.Key
                    Dim cleanupTime = entry.Value
                    If cleanupTime + _DeleteDataTimespan < tickTime Then
                        Dim hash = entry.Key
                        ' Every cache entry is asked to drop its data for the expired hash,
                        ' whichever datakonfig it belongs to.
                        For Each dkdata In _DKDataDictionary
                            dkdata.Value.ClearDataForHash(hash)
                        Next
                        removeList.Add(hash)
                    End If
                Next
                For Each hash In removeList
                    _UnsubscribedDiagramHashes.Remove(hash)
                    Console.WriteLine(String.Format(SiMon_Languages.Resources.cleanup_hash_finished, hash))
                Next
            End SyncLock
        End SyncLock
        Console.WriteLine(SiMon_Languages.Resources.cleanup_old_data_finished)
    End Sub
    ''' <summary>
    ''' Takes _DKLock itself so it can be called on its own; callers that already hold the lock
    ''' re-enter it.
    ''' </summary>
    Public Function DataCacheContainsDK(dksname As String) As Boolean
        SyncLock (_DKLock)
            Return _DKDataDictionary.ContainsKey(dksname)
        End SyncLock
    End Function
    ''' <summary>
    ''' An entry is added only for a name not yet cached. The PropertyChanged handler is therefore
    ''' attached once per cached datakonfig name, and later calls with the same name do nothing.
    ''' </summary>
    Public Sub AddDKToDataCache(dk As clsDataKonfig)
        SyncLock _DKLock
            If Not DataCacheContainsDK(dk.sName) Then
                Dim dkData As New clsDKDiagramData(dk)
                _DKDataDictionary.Add(dk.sName, dkData)
                AddHandler dk.PropertyChanged, AddressOf DKPropertyChangedHandler
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Detaches the handler that AddDKToDataCache attached; a name that is not cached is ignored.
    ''' </summary>
    Public Sub RemoveDKFromDataCache(dk As clsDataKonfig)
        SyncLock _DKLock
            Dim dkName As String = dk.sName
            If DataCacheContainsDK(dkName) Then
                Dim dkData = _DKDataDictionary(dkName)
                _DKDataDictionary.Remove(dkName)
                RemoveHandler dk.PropertyChanged, AddressOf DKPropertyChangedHandler
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Empties every cache entry's data but keeps the entries and their PropertyChanged handlers,
    ''' so live changes keep arriving afterwards.
    ''' </summary>
    Public Sub ClearDiagramData()
        SyncLock _DKLock
            For Each dkData In _DKDataDictionary
                dkData.Value.ClearAllData()
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' With onlyVisible, hidden datakonfigs are left out. A name without a cache entry yields an
    ''' empty list instead of failing, unlike TryGetDiagramData. Each name may appear only once in
    ''' the collection, since Dictionary.Add throws on a repeated key. Returns Nothing when the
    ''' diagram or its settings are missing.
    ''' </summary>
    Public Function GetDiagramData(diagram As simonDiagramm2, Optional onlyVisible As Boolean = False) As Dictionary(Of String, List(Of clsValueDate))
        If diagram Is Nothing OrElse diagram.DiagramSettings Is Nothing Then
            Return Nothing
        End If
        Dim retData As New Dictionary(Of String, List(Of clsValueDate))
        Dim diagramSettings As clsDiagramSettings = diagram.DiagramSettings
        SyncLock _DKLock
            For Each diagDK In diagramSettings.DatakonfigCollection
                If onlyVisible AndAlso diagDK.IsHidden Then
                    Continue For
                End If
                Dim sName As String = diagDK.DKSname()
                Dim dkData As List(Of clsValueDate) = GetDataCacheData(sName, diagram)
                retData.Add(sName, dkData)
            Next
        End SyncLock
        Return retData
    End Function
    ''' <summary>
    ''' Works like GetDiagramData, but the result is keyed by the clsDiagramDataKonfig objects
    ''' rather than by their names.
    ''' </summary>
    Public Function GetAdvancedDiagramData(diagram As simonDiagramm2, Optional onlyVisible As Boolean = False) As Dictionary(Of clsDiagramDataKonfig, List(Of clsValueDate))
        If diagram Is Nothing OrElse diagram.DiagramSettings Is Nothing Then
            Return Nothing
        End If
        Dim retData As New Dictionary(Of clsDiagramDataKonfig, List(Of clsValueDate))
        Dim diagramSettings As clsDiagramSettings = diagram.DiagramSettings
        SyncLock _DKLock
            For Each diagDK In diagramSettings.DatakonfigCollection
                If onlyVisible AndAlso diagDK.IsHidden Then
                    Continue For
                End If
                Dim sName As String = diagDK.DKSname()
                Dim dkData As List(Of clsValueDate) = GetDataCacheData(sName, diagram)
                retData.Add(diagDK, dkData)
            Next
        End SyncLock
        Return retData
    End Function
    ''' <summary>
    ''' A missing name gives a new empty list, which callers cannot tell apart from a cached but
    ''' empty series.
    ''' </summary>
    Public Function GetDataCacheData(dksname As String, diagram As simonDiagramm2) As List(Of clsValueDate)
        SyncLock (_DKLock)
            If _DKDataDictionary.ContainsKey(dksname) Then
                Return _DKDataDictionary(dksname).GetData(diagram)
            Else
                Return New List(Of clsValueDate)
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' All-or-nothing: the search stops at the first datakonfig name without a cache entry and
    ''' returns False with diagramData set to Nothing. Hidden datakonfigs are included. A diagram
    ''' with an empty DatakonfigCollection succeeds with an empty dictionary.
    ''' </summary>
    Public Function TryGetDiagramData(diagram As simonDiagramm2, ByRef diagramData As Dictionary(Of String, List(Of clsValueDate))) As Boolean
        If diagram Is Nothing OrElse diagram.DiagramSettings Is Nothing Then
            Return False
        End If
        Dim retData As New Dictionary(Of String, List(Of clsValueDate))
        Dim diagramSettings As clsDiagramSettings = diagram.DiagramSettings
        Dim missingDKData As Boolean = False
        SyncLock _DKLock
            For Each diagDK In diagramSettings.DatakonfigCollection
                Dim sName As String = diagDK.DKSName
                Dim dkData As List(Of clsValueDate) = Nothing
                If TryGetDataCacheData(sName, diagram, dkData) Then
                    retData.Add(sName, dkData)
                Else
                    missingDKData = True
                    Exit For
                End If
            Next
        End SyncLock
        If missingDKData Then
            diagramData = Nothing
            Return False
        Else
            diagramData = retData
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns the entry's data for this diagram; when the name is not cached, data is set to
    ''' Nothing and the result is False.
    ''' </summary>
    Public Function TryGetDataCacheData(dksname As String, diagram As simonDiagramm2, ByRef data As List(Of clsValueDate)) As Boolean
        SyncLock (_DKLock)
            If _DKDataDictionary.ContainsKey(dksname) Then
                Dim entry = _DKDataDictionary(dksname)
                data = entry.GetData(diagram)
                Return True
            Else
                data = Nothing
                Return False
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' Reverses SubscribeWithDiagram by detaching the range request handler and removing the
    ''' diagram from the refresh list, from the per-name lists and from its settings-hash list.
    ''' Cache entries are kept. When no other diagram has the same settings hash, the hash is queued
    ''' with the current time so the cleanup tick drops its data five minutes later. For a diagram
    ''' that was never subscribed, only the handler removal happens.
    ''' </summary>
    Public Sub UnsubscribeWithDiagram(diagram As simonDiagramm2)
        SyncLock _SubscriberLock
            If diagram Is Nothing Then
                Exit Sub
            End If
            Dim diagramSettings = diagram.DiagramSettings
            If diagramSettings Is Nothing Then 'Exit, if diagramSettings are NULL
                Exit Sub
            End If
            Console.WriteLine(String.Format(SiMon_Languages.Resources.unsubscribe_diagram_settings_hash, diagramSettings.SettingsHash))
            RemoveHandler diagram.UpdateDataRangeRequest, AddressOf DiagramUpdateRequestHandler
            Dim settingsHash = diagramSettings.SettingsHash
            If _SubscribedDiagrams.Contains(diagram) Then
                _SubscribedDiagrams.Remove(diagram)
                ' Nested inside _SubscriberLock, which gives the order _SubscriberLock, then
                ' _RefreshingDiagramsLock.
                SyncLock _RefreshingDiagramsLock
                    _RefreshingDiagrams.Remove(diagram)
                End SyncLock
                'Remove the diagram from the DK dictionary
                For Each diagramDK In diagramSettings.DatakonfigCollection
                    Dim dksName = diagramDK.DKSName
                    If _SubscribedDKToDiagramDictionary.ContainsKey(dksName) Then
                        _SubscribedDKToDiagramDictionary(dksName).Remove(diagram)
                        Dim subCount = _SubscribedDKToDiagramDictionary(dksName).Count
                    End If
                Next
                If _SubscribedSettingsHashesDiagramDict.ContainsKey(settingsHash) Then
                    _SubscribedSettingsHashesDiagramDict(settingsHash).Remove(diagram)
                    '_SubscribedSettingsHashesDiagramDict overall will contain more entries of diagrams, making the dictionary the better alternative for storing at least the
                    'settings hash. The entry only gets removed, if no further diagram has subscribed with the same settings.
                    If _SubscribedSettingsHashesDiagramDict(settingsHash).Count = 0 Then
                        ' Example: two diagrams share hash 42. The first unsubscribe leaves one
                        ' diagram in the list; the second empties it and queues 42 with the
                        ' current time.
                        _UnsubscribedDiagramHashes.Add(settingsHash, DateTime.Now)
                    End If
                End If
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs for any property change of a cached datakonfig, whatever the property name, and builds
    ''' one value item from the datakonfig's last value fields and ID. The subscriber list is copied
    ''' under _SubscriberLock and released before UpdateNewLastValue takes _DKLock, so this path
    ''' never holds both locks at once. Only diagrams that show live changes or only the last value
    ''' receive the item. Exceptions are logged and not passed back to the raiser of the event.
    ''' </summary>
    Private Sub DKPropertyChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            If sender IsNot Nothing AndAlso TypeOf sender Is clsDataKonfig Then
                Dim dk As clsDataKonfig = sender
                Dim dkName As String = dk.sName
                'Update data
                Dim dbItem = New clsValueDate() With {
                    .Datum = dk.lastvalueupdate,
                    .WertBool = dk.lastvaluebool,
                    .WertInt = dk.lastvalueint,
                    .WertNumeric = dk.lastvaluenumeric,
                    .refID = dk.ID
                }
                Dim diagramList As New List(Of simonDiagramm2)
                SyncLock _SubscriberLock
                    If _SubscribedDKToDiagramDictionary.ContainsKey(dkName) Then
                        diagramList.AddRange(_SubscribedDKToDiagramDictionary(dkName))
                    End If
                End SyncLock
                For Each diag In diagramList
                    Dim diagSettings = diag.DiagramSettings
                    If diagSettings IsNot Nothing Then
                        If diagSettings.ShowLiveChanges OrElse diagSettings.OnlyLastValue Then
                            UpdateNewLastValue(diag, dk, dbItem)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Of the behaviour settings, only refresh timer membership is acted on here.
    ''' </summary>
    Private Sub HandleDiagramBehaviourChanges(diagram As simonDiagramm2, settings As clsDiagramSettings)
        If settings IsNot Nothing AndAlso diagram IsNot Nothing Then
            HandleDiagramRefreshTimerSetting(diagram, settings)
        End If
    End Sub
    ''' <summary>
    ''' Keeps _RefreshingDiagrams in step with RefreshTimerHasBeenSet: the diagram is added once
    ''' when the timer is set and removed when it is not, so repeated calls create no duplicates.
    ''' </summary>
    Private Sub HandleDiagramRefreshTimerSetting(diagram As simonDiagramm2, settings As clsDiagramSettings)
        If settings IsNot Nothing AndAlso diagram IsNot Nothing Then
            SyncLock _RefreshingDiagramsLock
                If settings.RefreshTimerHasBeenSet Then
                    If Not _RefreshingDiagrams.Contains(diagram) Then
                        _RefreshingDiagrams.Add(diagram)
                    End If
                Else
                    If _RefreshingDiagrams.Contains(diagram) Then
                        _RefreshingDiagrams.Remove(diagram)
                    End If
                End If
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' Adds the item to this diagram's data in the cache entry, then reads the diagram's full data
    ''' back and sends that whole series, not just the new item, to the control. Both steps run
    ''' under _DKLock, so the control update happens while the cache is locked. A name without a
    ''' cache entry is ignored.
    ''' </summary>
    Private Sub UpdateNewLastValue(diagram As simonDiagramm2, dk As clsDataKonfig, dataItem As clsValueDate)
        If diagram Is Nothing OrElse dk Is Nothing OrElse dataItem Is Nothing Then
            Exit Sub
        End If
        Dim dkName As String = dk.sName
        SyncLock _DKLock
            If _DKDataDictionary.ContainsKey(dkName) Then
                Dim dkData = _DKDataDictionary(dkName)
                If dkData IsNot Nothing Then
                    dkData.AddSingleDataItem(diagram, dataItem)
                    Dim newData As List(Of clsValueDate) = dkData.GetData(diagram)
                    UpdateDiagramControl(diagram, dkName, newData)
                End If
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Updates a single series of the control, always passing False as the last argument. When data
    ''' is Nothing, the limit is skipped and Nothing is passed through. Exits quietly if the
    ''' diagram, its current control or its settings are missing.
    ''' </summary>
    Private Sub UpdateDiagramControl(diagram As simonDiagramm2, Optional dksname As String = Nothing, Optional data As List(Of clsValueDate) = Nothing)
        If diagram Is Nothing Then
            Exit Sub
        End If
        Dim control As DiagramBase = diagram.CurrentDiagramControl
        If control Is Nothing Then
            Exit Sub
        End If
        Dim settings As clsDiagramSettings = diagram.DiagramSettings
        If settings Is Nothing Then
            Exit Sub
        End If
        If data IsNot Nothing AndAlso
            settings.MaxDataLimitHasBeenSet Then
            Dim maxDataLimit As Integer = settings.MaxDataLimit
            Dim adjustedData As List(Of clsValueDate) = AdjustMaxDataCount(data, settings)
            control.UpdateData(dksname, adjustedData, False)
        Else
            control.UpdateData(dksname, data, False)
        End If
    End Sub
    ''' <summary>
    ''' Updates all series at once. When a limit is set, each list is trimmed separately and the
    ''' keys stay the same.
    ''' </summary>
    Private Sub UpdateDiagramControl(diagram As simonDiagramm2, values As Dictionary(Of String, List(Of clsValueDate)))
        If diagram Is Nothing Then
            Exit Sub
        End If
        Dim control As DiagramBase = diagram.CurrentDiagramControl
        If control Is Nothing Then
            Exit Sub
        End If
        Dim settings As clsDiagramSettings = diagram.DiagramSettings
        If settings Is Nothing Then
            Exit Sub
        End If
        If settings.MaxDataLimitHasBeenSet Then
            Dim maxDataLimit As Integer = settings.MaxDataLimit
            Dim adjustedData As Dictionary(Of String, List(Of clsValueDate)) =
                values.ToDictionary(Function(x) x.Key, Function(x) AdjustMaxDataCount(x.Value, settings))
            control.UpdateData(adjustedData)
        Else
            control.UpdateData(values)
        End If
    End Sub
    ''' <summary>
    ''' Keeps the last MaxDataLimit items in their original order by reversing the list, taking the
    ''' first MaxDataLimit items and reversing back. Example: values a,b,c,d,e with MaxDataLimit 3
    ''' give c,d,e. An unset limit or one below 1 returns the input list itself, not a copy.
    ''' </summary>
    Private Function AdjustMaxDataCount(values As List(Of clsValueDate), settings As clsDiagramSettings) As List(Of clsValueDate)
        If settings Is Nothing OrElse Not settings.MaxDataLimitHasBeenSet OrElse settings.MaxDataLimit < 1 Then
            Return values
        Else
            Return values.AsEnumerable.Reverse.Take(settings.MaxDataLimit).Reverse.ToList
        End If
    End Function
    ''' <summary>
    ''' Writes fetched host data into the cache for this diagram, replacing its items for each
    ''' datakonfig name. Names missing from the result or from the cache are skipped. The datakonfig
    ''' collection is copied with ToList before the lock is taken.
    ''' </summary>
    Private Sub UpdateLastDiagramData(diagram As simonDiagramm2, data As Dictionary(Of String, List(Of clsValueDate)))
        If diagram Is Nothing OrElse data Is Nothing Then
            Exit Sub
        End If
        Dim dkList As List(Of clsDiagramDataKonfig) = diagram.DiagramSettings.DatakonfigCollection.ToList
        SyncLock _DKLock
            For Each dk In dkList
                Dim dkName As String = dk.DKSName
                If data.ContainsKey(dkName) AndAlso _DKDataDictionary.ContainsKey(dkName) Then
                    'The replacement in the DK dictionary will automatically handle the update of all diagrams which are also linked to the DK
                    Dim dataList = data(dkName)
                    Dim dkData = _DKDataDictionary(dkName)
                    If dkData IsNot Nothing Then
                        dkData.ReplaceDataItems(diagram, dataList)
                    End If
                End If
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Assembles a localized title followed by the refresh, stored-hash and unsubscribed-hash
    ''' sections, in that order, into one StringBuilder.
    ''' </summary>
    Private Sub DumpCurrentStorageInformation()
        Dim dumpBuilder As New Text.StringBuilder
        Dim lineChar As Char = "-"
        Dim lineLength As Integer = 50
        Dim line As New String(lineChar, lineLength)
        dumpBuilder.AppendLine(SiMon_Languages.Resources.dump_current_diagram_storage)
        dumpBuilder.AppendLine()
        dumpBuilder.Append(GetRefreshingDiagramDump())
        dumpBuilder.Append(GetStoredDiagramSettingHashesDump())
        dumpBuilder.Append(GetUnsubscriberDump())
    End Sub
    ''' <summary>
    ''' Each refreshing diagram is listed once per diagram hash with its next due time,
    ''' LastDataUpdate plus RefreshTimerTimespan. The first dictionary entry holds the column
    ''' titles, which DictionaryAsTable renders as the header row. The list is copied under the lock
    ''' so settings are read outside it. With no refreshing diagrams, only a notice is returned.
    ''' </summary>
    Private Function GetRefreshingDiagramDump() As Text.StringBuilder
        Dim diagramHashDump As New Text.StringBuilder
        diagramHashDump.AppendLine(SiMon_Languages.Resources.diagram_refresh)
        Dim refreshingDiagramList As List(Of simonDiagramm2) = Nothing
        SyncLock (_RefreshingDiagramsLock)
            If _RefreshingDiagrams Is Nothing OrElse _RefreshingDiagrams.Count = 0 Then
                diagramHashDump.AppendLine(SiMon_Languages.Resources.has_no_refreshing_diagrams)
                diagramHashDump.AppendLine()
                Return diagramHashDump
            End If
            refreshingDiagramList = New List(Of simonDiagramm2)(_RefreshingDiagrams)
        End SyncLock
        Dim diagramNextRefreshDict As New Dictionary(Of String, String)
        diagramNextRefreshDict.Add(SiMon_Languages.Resources.diagram_hash, SiMon_Languages.Resources.next_refresh)
        For Each entry In refreshingDiagramList
            Dim diagramSettings = entry.DiagramSettings
            If diagramSettings IsNot Nothing Then
                Dim timeSpan = diagramSettings.RefreshTimerTimespan
                Dim nextRefresh As DateTime = diagramSettings.LastDataUpdate + timeSpan
                Dim hashAsString As String = entry.GetDiagramHash.ToString
                If Not diagramNextRefreshDict.ContainsKey(hashAsString) Then
                    diagramNextRefreshDict.Add(hashAsString, nextRefresh.ToString)
                End If
            End If
        Next
        diagramHashDump.Append(DictionaryAsTable(diagramNextRefreshDict))
        Return diagramHashDump
    End Function
    ''' <summary>
    ''' Produces one row per settings hash with the number of subscribed diagrams and their Guids in
    ''' brackets. Example: hash 42 with two diagrams gives "2 [guid1] [guid2]". A hash whose
    ''' diagrams have all unsubscribed still appears with count 0, because its empty list is kept.
    ''' </summary>
    Private Function GetStoredDiagramSettingHashesDump() As Text.StringBuilder
        Dim diagramHashDump As New Text.StringBuilder
        diagramHashDump.AppendLine(SiMon_Languages.Resources.stored_diagram_hashes)
        Dim diagramHashSubscriberDict As New Dictionary(Of String, String)
        diagramHashSubscriberDict.Add(SiMon_Languages.Resources.settings_hash, SiMon_Languages.Resources.no_subscribed_diagram_count)
        SyncLock _SubscriberLock
            If _SubscribedSettingsHashesDiagramDict.Count = 0 Then
                diagramHashDump.AppendLine(SiMon_Languages.Resources.no_stored_hashes)
                diagramHashDump.AppendLine()
                Return diagramHashDump
            End If
            For Each entry In _SubscribedSettingsHashesDiagramDict
                Dim settingsHash = entry.Key
                Dim diagramList = entry.Value
                Dim subscribedDiagramIDsAsString As String
                If diagramList.Count = 0 Then
                    subscribedDiagramIDsAsString = String.Empty
                Else
                    subscribedDiagramIDsAsString = String.Join(" ", diagramList.Select(Function(x) String.Format("[{0}]", x.Guid)))
                End If
                diagramHashSubscriberDict.Add(settingsHash.ToString, String.Format("{0} {1}", diagramList.Count, subscribedDiagramIDsAsString))
            Next
        End SyncLock
        diagramHashDump.Append(DictionaryAsTable(diagramHashSubscriberDict))
        Return diagramHashDump
    End Function
    ''' <summary>
    ''' Lists each hash waiting for cleanup with the earliest time the cleanup tick will clear it:
    ''' its unsubscribe time plus five minutes. Both locks are taken in the same order as in the
    ''' cleanup tick.
    ''' </summary>
    Private Function GetUnsubscriberDump() As Text.StringBuilder
        Dim diagramHashDump As New Text.StringBuilder
        diagramHashDump.AppendLine(SiMon_Languages.Resources.unsubscribed_diagram_hashes)
        Dim diagramUnsubscriberDict As New Dictionary(Of String, String)
        diagramUnsubscriberDict.Add(SiMon_Languages.Resources.diagram_hash, SiMon_Languages.Resources.next_cleanup)
        SyncLock _SubscriberLock
            SyncLock (_DKLock)
                If _UnsubscribedDiagramHashes.Count = 0 Then
                    diagramHashDump.AppendLine(SiMon_Languages.Resources.no_unsubscribed_diagrams)
                    diagramHashDump.AppendLine()
                    Return diagramHashDump
                End If
                For Each entry In _UnsubscribedDiagramHashes
                    Dim hash = entry.Key
                    Dim nextCleanUp = entry.Value + _DeleteDataTimespan
                    diagramUnsubscriberDict.Add(hash.ToString, nextCleanUp.ToString)
                Next
            End SyncLock
        End SyncLock
        diagramHashDump.Append(DictionaryAsTable(diagramUnsubscriberDict))
        Return diagramHashDump
    End Function
    ''' <summary>
    ''' The first dictionary entry becomes the header row, followed by a separator of columnSize1 +
    ''' 2 dashes, a pipe and columnSize2 + 5 dashes; later entries become plain rows. Example: a
    ''' widest key of 10 characters gives 12 dashes before the pipe.
    ''' </summary>
    Private Function DictionaryAsTable(infoDict As Dictionary(Of String, String)) As Text.StringBuilder
        Dim builder As New Text.StringBuilder
        Dim suggestedColumnSize As (Integer, Integer) = GetSuggestedDumpColumnSize(infoDict)
        Dim columnSize1 As Integer = suggestedColumnSize.Item1
        Dim columnSize2 As Integer = suggestedColumnSize.Item2
        Dim headerIncluded As Boolean = False
        For Each entry In infoDict
            Dim entry1 As String = entry.Key.SizeStringToLength(columnSize1)
            Dim entry2 As String = entry.Value.SizeStringToLength(columnSize2)
            If Not headerIncluded Then
                builder.AppendLine($" {entry1} | {entry2}")
                builder.AppendLine($"{New String("-", columnSize1 + 2)}| {New String("-", columnSize2 + 5)}")
                headerIncluded = True
            Else
                builder.AppendLine($" {entry1} | {entry2}")
            End If

        Next
        builder.AppendLine()
        Return builder
    End Function
    ''' <summary>
    ''' Widths are the lengths of the longest key and the longest value. Max throws on an empty
    ''' sequence, but each caller's dictionary always holds its header entry.
    ''' </summary>
    Private Function GetSuggestedDumpColumnSize(valueDictionary As Dictionary(Of String, String)) As (Integer, Integer)
        Dim size1 As Integer = valueDictionary.Select(Function(x) x.Key).Max(Function(x) x.Length)
        Dim size2 As Integer = valueDictionary.Select(Function(x) x.Value).Max(Function(x) x.Length)
        Return (size1, size2)
    End Function
    ''' <summary>
    ''' Task.Run moves the update onto the thread pool. Because RefreshUpdateAsync is an Async Sub,
    ''' the awaited task completes once that method first yields, not when the update finishes; its
    ''' errors are caught and logged inside it.
    ''' </summary>
    Private Async Sub StartUpdateTaskAsync(diagram As simonDiagramm2, settings As clsDiagramSettings, refreshBehaviour As RefreshBehaviour)
        Await Task.Run(Sub() RefreshUpdateAsync(diagram, settings, refreshBehaviour))
    End Sub
    ''' <summary>
    ''' Only RefreshBehaviour.All triggers work, fetching the settings' FromDate to ToDate range.
    ''' Missing returns at once, and other values pass through the Select without action.
    ''' </summary>
    Private Async Sub RefreshUpdateAsync(diagram As simonDiagramm2, settings As clsDiagramSettings, refreshBehaviour As RefreshBehaviour)
        If diagram Is Nothing Then
            Exit Sub
        ElseIf refreshBehaviour = RefreshBehaviour.Missing Then
            Exit Sub
        End If
        Try
            Select Case refreshBehaviour
                Case RefreshBehaviour.All
                    Await UpdateAllDiagramValuesAsync(diagram, settings)
            End Select
        Catch ex As Exception
            LogError(ex)
        End Try
        Exit Sub
    End Sub
    ''' <summary>
    ''' Registers the diagram under its settings hash and under each datakonfig name, creating a
    ''' cache entry the first time a name is seen. It then fills the diagram either from cache or
    ''' from the host, and finally adds it to the refresh list if a refresh timer is set. As an
    ''' Async Sub, it does not tell the caller when host data arrives, and request failures are only
    ''' logged.
    ''' </summary>
    Public Async Sub SubscribeWithDiagram(diagram As simonDiagramm2)
        If diagram Is Nothing Then
            Exit Sub
        End If
        Dim diagramSettings = diagram.DiagramSettings
        If diagramSettings Is Nothing Then 'Exit, if diagramSettings are NULL
            Exit Sub
        End If
        Dim settingsHash As Integer = diagramSettings.SettingsHash
        Console.WriteLine(String.Format(SiMon_Languages.Resources.subscribe_diagram_settings_hash, settingsHash))
        Dim isNewSettingsHash As Boolean = False
        Dim alreadySubscribed As Boolean = False
        SyncLock _SubscriberLock
            If _SubscribedDiagrams.Contains(diagram) Then
                Exit Sub
            End If
            ' A hash still waiting for cleanup still has its cached data, so taking it out of the
            ' queue here stops the cleanup tick from clearing data this diagram may reuse.
            If _UnsubscribedDiagramHashes.ContainsKey(settingsHash) Then
                Console.WriteLine(SiMon_Languages.Resources.diagram_already_subscribed)
                alreadySubscribed = True
                _UnsubscribedDiagramHashes.Remove(settingsHash)
            End If
            _SubscribedDiagrams.Add(diagram)
            If _SubscribedSettingsHashesDiagramDict.ContainsKey(settingsHash) Then
                _SubscribedSettingsHashesDiagramDict(settingsHash).Add(diagram)
                ' Example: the first diagram with hash 42 creates the list and leaves the flag
                ' False, so its data is requested from the host. A second diagram with hash 42
                ' raises the count to 2, sets the flag and tries the cache. Once all diagrams of
                ' 42 have unsubscribed, a new one appends to the kept empty list (count 1), and
                ' alreadySubscribed covers that case instead.
                If _SubscribedSettingsHashesDiagramDict(settingsHash).Count > 1 Then
                    isNewSettingsHash = True
                End If
            Else
                _SubscribedSettingsHashesDiagramDict.Add(settingsHash, New List(Of simonDiagramm2) From {diagram})
            End If
            ' Range requests raised by the diagram are routed to DiagramUpdateRequestHandler until
            ' UnsubscribeWithDiagram detaches it.
            AddHandler diagram.UpdateDataRangeRequest, AddressOf DiagramUpdateRequestHandler
            For Each diagramDK In diagramSettings.DatakonfigCollection
                Dim dksName = diagramDK.DKSName
                Dim dk = diagramDK.DK
                If _SubscribedDKToDiagramDictionary.ContainsKey(dksName) Then
                    _SubscribedDKToDiagramDictionary(dksName).Add(diagram)
                Else
                    'New DK
                    _SubscribedDKToDiagramDictionary.Add(dksName, New List(Of simonDiagramm2) From {diagram})
                    ' The cache entry is keyed by the datakonfig's own sName; adding it takes
                    ' _DKLock while _SubscriberLock is held.
                    AddDKToDataCache(dk)
                End If
            Next
        End SyncLock
        'If diagram settings had already been added, first update the diagrams with the cache data.
        'Afterwards, try updating the cache through a host data request to load the newest data.
        'If the ability to copy / instantiate copies of diagrams with the same settings is added,
        'it might be better to copy the data in the diagram instead of accessing the 
        Dim requestHostData As Boolean = True
        Dim diagramData As Dictionary(Of String, List(Of clsValueDate)) = Nothing
        ' The cache is read only when another diagram already uses the same settings hash or the
        ' hash was waiting for cleanup; a fresh hash always goes to the host. If any datakonfig
        ' name has no cache entry, TryGetDiagramData fails and the host is asked as well.
        If isNewSettingsHash OrElse alreadySubscribed Then
            'Try to load the diagram data from cache
            If TryGetDiagramData(diagram, diagramData) Then
                requestHostData = False
            End If
        End If
        'Only request data again, if the data could not be loaded from cache
        If requestHostData Then
            Console.WriteLine(SiMon_Languages.Resources.request_host_data)
            Try
                Await UpdateAllDiagramValuesAsync(diagram, diagramSettings)
            Catch ex As Exception
                LogError(ex)
            End Try
        Else 'Load data already from cache, if possible and present
            Console.WriteLine(SiMon_Languages.Resources.reuse_existing_data)
            UpdateDiagramControl(diagram, diagramData)
        End If
        ' Refresh list membership is set only after the initial load has completed, whether from
        ' the host or from cache.
        HandleDiagramRefreshTimerSetting(diagram, diagramSettings)
    End Sub
    ''' <summary>
    ''' Behaviour requests re-evaluate refresh timer membership. Data requests fetch the event's own
    ''' FromDate to ToDate range instead of the settings' range, and their errors are logged.
    ''' </summary>
    Private Async Sub DiagramUpdateRequestHandler(sender As Object, e As DiagramUpdateRequestEventArgs)
        Dim diagramSettings As clsDiagramSettings = e.DiagramSettings
        If diagramSettings Is Nothing OrElse sender Is Nothing OrElse Not TypeOf sender Is simonDiagramm2 Then
            Exit Sub
        End If
        Dim diagram As simonDiagramm2 = sender
        Dim updateBehaviour As DiagramDataUpdateBehaviour = e.UpdateBehaviour
        Select Case updateBehaviour
            Case DiagramDataUpdateBehaviour.Behaviour
                HandleDiagramBehaviourChanges(diagram, diagramSettings)
            Case DiagramDataUpdateBehaviour.Data
                Dim fromDate As DateTime = e.UpdateFromDate
                Dim toDate As DateTime = e.UpdateToDate
                Try
                    Await UpdateAllDiagramValuesAsync(diagram, diagramSettings, fromDate, toDate)
                Catch ex As Exception
                    LogError(ex)
                End Try
            Case DiagramDataUpdateBehaviour.DataAndBehaviour
        End Select
    End Sub
    ''' <summary>
    ''' Diagrams that show only the last value get no range request and report success; their data
    ''' arrives through DKPropertyChangedHandler. All other diagrams request the settings' FromDate
    ''' to ToDate.
    ''' </summary>
    Private Async Function UpdateAllDiagramValuesAsync(diagram As simonDiagramm2, settings As clsDiagramSettings) As Task(Of Boolean)
        If settings Is Nothing OrElse diagram Is Nothing Then
            Return False
        ElseIf settings.OnlyLastValue Then
            Return True
        End If
        Dim fromDate As DateTime = settings.FromDate
        Dim toDate As DateTime = settings.ToDate
        Return Await RequestDiagramValuesAsync(diagram, fromDate, toDate)
    End Function
    ''' <summary>
    ''' Same as the other overload, but with a caller-supplied range; used for range requests raised
    ''' by the diagram.
    ''' </summary>
    Private Async Function UpdateAllDiagramValuesAsync(diagram As simonDiagramm2, settings As clsDiagramSettings, fromDate As DateTime, toDate As DateTime) As Task(Of Boolean)
        If settings Is Nothing OrElse diagram Is Nothing Then
            Return False
        ElseIf settings.OnlyLastValue Then
            Return True
        End If
        Return Await RequestDiagramValuesAsync(diagram, fromDate, toDate)
    End Function
    ''' <summary>
    ''' Returns False when there is no control, no websocket sender, or another update for the same
    ''' diagram is still active. Otherwise it requests every datakonfig name in parallel, waits for
    ''' all of them, writes the results into the cache and the control, and stamps LastDataUpdate.
    ''' If any request faults, the Await rethrows, nothing is written, LastDataUpdate is left
    ''' unchanged, and the Finally still releases the active flag.
    ''' </summary>
    Private Async Function RequestDiagramValuesAsync(diagram As simonDiagramm2, fromDate As DateTime, toDate As DateTime) As Task(Of Boolean)
        If diagram Is Nothing OrElse diagram.DiagramSettings Is Nothing Then Return False
        Dim diagramSettings As clsDiagramSettings = diagram.DiagramSettings
        Dim control As DiagramBase = diagram.CurrentDiagramControl
        If diagramSettings Is Nothing OrElse control Is Nothing Then Return False

        'Create a new cancellation token source
        Dim tokenSource As Threading.CancellationTokenSource = New Threading.CancellationTokenSource
        Dim cancellationToken As Threading.CancellationToken = tokenSource.Token
        Dim websocket As IViewerWebsocketSender = _Cache.WebsocketSender
        If websocket Is Nothing Then
            LogInfo($"{NameOf(clsDiagramDataStorage.RequestDiagramValuesAsync)}: Websocket sender was null")
            Return False
        End If
        'Lock down the update task (cancel and overwrite potential running updates)
        SyncLock (diagram.UpdateLock)
            ' An update still marked active takes precedence: the new request is dropped rather
            ' than cancelling it.
            If diagram.DataUpdateActive Then Return False
            If diagram.DataUpdateCancellationTokenSource IsNot Nothing Then
                diagram.DataUpdateCancellationTokenSource.Cancel()
            End If
            diagram.DataUpdateCancellationTokenSource = tokenSource
            diagram.DataUpdateActive = True
        End SyncLock
        Try
            Dim taskDict = New Dictionary(Of String, Threading.Tasks.Task(Of List(Of clsValueDate)))

            'Start tasks to retrieve values
            For Each diagramDK In diagramSettings.DatakonfigCollection
                Dim dksName As String = diagramDK.DKSName
                ' dksName is declared inside the loop, so each lambda captures its own name. All
                ' tasks share one token, so cancelling this request's source signals every one of
                ' its datakonfig requests.
                Dim task = Threading.Tasks.Task.Run(Function() websocket.RequestDiagramDataAndWaitForResult(dksName, fromDate, toDate, cancellationToken, 60), cancellationToken)
                taskDict.Add(dksName, task)
            Next
            'Wait for all tasks to finish
            Await Threading.Tasks.Task.WhenAll(taskDict.Select(Function(x) x.Value))
            ' Reading Result does not block here: WhenAll has completed, so every task has already
            ' finished successfully.
            Dim resultDict = taskDict.ToDictionary(Function(x) x.Key, Function(x) x.Value.Result)
            ' The cache is written before the control is updated, and LastDataUpdate is set last,
            ' so the refresh tick sees a new update time only after both steps have succeeded.
            UpdateLastDiagramData(diagram, resultDict)
            UpdateDiagramControl(diagram, resultDict)
            diagramSettings.LastDataUpdate = DateTime.Now 'Update the time the diagram was refreshed
            Return True
        Finally
            SyncLock (diagram.UpdateLock)
                ' Only the request that still owns the diagram's token source clears the active
                ' flag; if another source has replaced it, the flag is left for that request.
                If diagram.DataUpdateCancellationTokenSource Is tokenSource Then
                    diagram.DataUpdateActive = False
                End If
            End SyncLock
        End Try
    End Function
End Class
