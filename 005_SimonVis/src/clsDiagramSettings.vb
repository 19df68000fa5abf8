' Holds one diagram's settings as a change-notifying object that can be stored as JSON. Each
' setter raises PropertyChanged through RaisePropertyChanged. The DiagramPropertySetting attribute
' on a property decides whether Clone copies it. Items in DatakonfigCollection are subscribed to
' individually, so a change inside any item appears as a change of DatakonfigCollection itself.
' CreateSettingsHash reduces a chosen subset of fields to one integer, which
' UpdateDiagramSettingsHash stores in SettingsHash. After filling the collection other than
' through AddDK (for example by deserialization), call InitDatakonfigs. Call CleanUp before
' dropping the object so its item handlers are detached.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports SiMon_CommonControls.WPF
Imports SiMon_CommonControls.WPF.Business

''' <summary>
''' With OptIn, only members marked JsonProperty are read or written. SettingsVersion, Filename,
''' SettingsHash, LastDataUpdate, RefreshTimerTimespan and the Color? wrappers are therefore never
''' persisted, and DisableRefreshTimer is excluded explicitly as well.
''' </summary>
<JsonObject(MemberSerialization:=MemberSerialization.OptIn)>
Public Class clsDiagramSettings
    Implements INotifyPropertyChanged


    Private _SettingsVersion As Integer

    ''' <summary>
    ''' Has no DiagramPropertySetting attribute, so Clone leaves it at 0 on the copy.
    ''' </summary>
    Public Property SettingsVersion As Integer
        Get
            Return _SettingsVersion
        End Get
        Set(value As Integer)
            _SettingsVersion = value
            Me.RaisePropertyChanged
        End Set
    End Property

    Private _Filename As String

    <DiagramPropertySetting(CloneProperty:=True)>
    Public Property Filename As String
        Get
            Return _Filename
        End Get
        Set(value As String)
            _Filename = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    Private _SettingsHash As Integer

    ''' <summary>
    ''' Written by UpdateDiagramSettingsHash and not cloned; a clone computes its own value at the
    ''' end of Clone.
    ''' </summary>
    Public Property SettingsHash As Integer
        Get
            Return _SettingsHash
        End Get
        Set(value As Integer)
            _SettingsHash = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    Private _MaxYAxisLimit As Double

    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property MaxYAxisLimit As Double
        Get
            Return _MaxYAxisLimit
        End Get
        Set(value As Double)
            _MaxYAxisLimit = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _MaxYAxisLimitSet As Boolean

    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property MaxYAxisLimitSet As Boolean
        Get
            Return _MaxYAxisLimitSet
        End Get
        Set(value As Boolean)
            _MaxYAxisLimitSet = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _MinYAxisLimit As Double

    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property MinYAxisLimit As Double
        Get
            Return _MinYAxisLimit
        End Get
        Set(value As Double)
            _MinYAxisLimit = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _MinYAxisLimitSet As Boolean

    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property MinYAxisLimitSet As Boolean
        Get
            Return _MinYAxisLimitSet
        End Get
        Set(value As Boolean)
            _MinYAxisLimitSet = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    Private _FromDateString As String

    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property FromDateString As String
        Get
            Return _FromDateString
        End Get
        Set(value As String)
            _FromDateString = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    Private _FromDateHasBeenSet As Boolean

    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property FromDateHasBeenSet As Boolean
        Get
            Return _FromDateHasBeenSet
        End Get
        Set(value As Boolean)

            _FromDateHasBeenSet = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Recomputed on every read. While the flag is False it returns Date.MinValue without touching
    ''' the string, which leaves the lower bound open. It has no attribute, so Clone never tries to
    ''' set this read-only property.
    ''' </summary>
    Public ReadOnly Property FromDate As DateTime
        Get
            If Not FromDateHasBeenSet Then Return Date.MinValue

            Return ValueParser.ParseDateStringToDate(FromDateString, DateIdentifier.FromDate)

        End Get
    End Property


    Private _ToDateString As String

    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property ToDateString As String
        Get
            Return _ToDateString
        End Get
        Set(value As String)
            _ToDateString = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    Private _ToDateHasBeenSet As Boolean

    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property ToDateHasBeenSet As Boolean
        Get
            Return _ToDateHasBeenSet
        End Get
        Set(value As Boolean)
            _ToDateHasBeenSet = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Mirror of FromDate: unset gives Date.MaxValue, which leaves the upper bound open.
    ''' </summary>
    Public ReadOnly Property ToDate As DateTime
        Get
            If Not ToDateHasBeenSet Then Return Date.MaxValue
            Return ValueParser.ParseDateStringToDate(ToDateString, DateIdentifier.ToDate)
        End Get
    End Property

    Private _OnlyLastValue As Boolean

    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.DataAndBehaviour, CloneProperty:=True)>
    Public Property OnlyLastValue As Boolean
        Get
            Return _OnlyLastValue
        End Get
        Set(value As Boolean)
            _OnlyLastValue = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    Private _MaxDataLimit As Integer
    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property MaxDataLimit As Integer
        Get
            Return _MaxDataLimit
        End Get
        Set(value As Integer)
            _MaxDataLimit = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    Private _MaxDataLimitHasBeenSet As Boolean


    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property MaxDataLimitHasBeenSet As Boolean
        Get
            Return _MaxDataLimitHasBeenSet
        End Get
        Set(value As Boolean)

            _MaxDataLimitHasBeenSet = value
            Me.RaisePropertyChanged()

        End Set
    End Property

    Private _LastDataUpdate As Date

    <DiagramPropertySetting(CloneProperty:=True)>
    Public Property LastDataUpdate As Date
        Get
            Return _LastDataUpdate
        End Get
        Set(value As Date)
            _LastDataUpdate = value
        End Set
    End Property

    Private _RefreshTimerValue As Integer
    ''' <summary>
    ''' A seconds-based view over RefreshTimerValue with no field of its own. A value of 30 reads
    ''' back as 00:00:30, while 0 or -5 both read back as TimeSpan.Zero.
    ''' </summary>
    Public Property RefreshTimerTimespan As TimeSpan
        Get
            If RefreshTimerValue > 0 Then
                Return TimeSpan.FromSeconds(RefreshTimerValue)
            Else
                Return TimeSpan.Zero
            End If

        End Get
        Set(value As TimeSpan)
            ' TotalSeconds is a Double and is converted to Integer on assignment, so 90.6 seconds
            ' is stored as 91. The change goes through RefreshTimerValue's setter, so listeners
            ' receive the name "RefreshTimerValue", not "RefreshTimerTimespan".
            RefreshTimerValue = value.TotalSeconds
        End Set
    End Property

    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property RefreshTimerValue As Integer
        Get
            Return _RefreshTimerValue
        End Get
        Set(value As Integer)

            _RefreshTimerValue = value
            Me.RaisePropertyChanged()

        End Set
    End Property

    Private _RefreshTimerBehaviour As RefreshBehaviour

    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property RefreshTimerBehaviour As RefreshBehaviour
        Get
            Return _RefreshTimerBehaviour
        End Get
        Set(value As RefreshBehaviour)

            _RefreshTimerBehaviour = value
            Me.RaisePropertyChanged()


        End Set
    End Property

    Private _RefreshTimerHasBeenSet As Boolean

    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property RefreshTimerHasBeenSet As Boolean
        Get
            Return _RefreshTimerHasBeenSet
        End Get
        Set(value As Boolean)
            _RefreshTimerHasBeenSet = value
            Me.RaisePropertyChanged()

        End Set
    End Property
    ''' <summary>
    ''' Disable the automatic refresh for this diagram
    ''' </summary>
    Private _DisableRefreshTimer As Boolean
    ''' <summary>
    ''' JsonIgnore keeps this out of saved files, but CloneProperty still copies it into clones
    ''' within the same session.
    ''' </summary>
    <JsonIgnore>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property DisableRefreshTimer As Boolean
        Get
            Return _DisableRefreshTimer
        End Get
        Set(value As Boolean)
            _DisableRefreshTimer = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _ShowLiveChanges As Boolean

    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property ShowLiveChanges As Boolean
        Get
            Return _ShowLiveChanges
        End Get
        Set(value As Boolean)
            _ShowLiveChanges = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    Private _ShowXAxis As Boolean
    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property ShowXAxis As Boolean
        Get
            Return _ShowXAxis
        End Get
        Set(value As Boolean)
            _ShowXAxis = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _ShowYAxis As Boolean
    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property ShowYAxis As Boolean
        Get
            Return _ShowYAxis
        End Get
        Set(value As Boolean)
            _ShowYAxis = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    Private _FontColorString As String

    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property FontColorString As String
        Get
            Return _FontColorString
        End Get
        Set(value As String)
            _FontColorString = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Parses FontColorString on every read and returns Black whenever the parser yields no value.
    ''' The setter stores the hex form through FontColorString, so the notification names that
    ''' string property. Assigning Nothing leaves the stored string untouched.
    ''' </summary>
    Public Property FontColor As Color?
        Get
            Dim column As Color? = ColorParser.ParseStringColorToColor(Me.FontColorString)
            If Not column.HasValue Then Return Colors.Black
            Return column
        End Get
        Set(value As Color?)
            If value.HasValue Then
                Me.FontColorString = ColorParser.ParseColorToHex(value.Value)
            End If
        End Set
    End Property

    Private _AxisLineColorString As String

    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property AxisLineColorString As String
        Get
            Return _AxisLineColorString
        End Get
        Set(value As String)
            _AxisLineColorString = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Same parse-on-read pattern as FontColor, applied to AxisLineColorString.
    ''' </summary>
    Public Property AxisLineColor As Color?
        Get
            Dim column As Color? = ColorParser.ParseStringColorToColor(Me.AxisLineColorString)
            If Not column.HasValue Then Return Colors.Black
            Return column
        End Get
        Set(value As Color?)
            If value.HasValue Then
                Me.AxisLineColorString = ColorParser.ParseColorToHex(value.Value)
            End If
        End Set
    End Property
    Private _ShowZoomBar As Boolean
    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property ShowZoomBar As Boolean
        Get
            Return _ShowZoomBar
        End Get
        Set(value As Boolean)
            _ShowZoomBar = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _LegendFontColorString As String

    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property LegendFontColorString As String
        Get
            Return _LegendFontColorString
        End Get
        Set(value As String)
            _LegendFontColorString = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Same pattern as FontColor, applied to LegendFontColorString.
    ''' </summary>
    Public Property LegendFontColor As Color?
        Get
            Dim column As Color? = ColorParser.ParseStringColorToColor(Me.LegendFontColorString)
            If Not column.HasValue Then Return Colors.Black
            Return column
        End Get
        Set(value As Color?)
            If value.HasValue Then
                Me.LegendFontColorString = ColorParser.ParseColorToHex(value.Value)
            End If
        End Set
    End Property
    Private _LegendBackgroundColorString As String

    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property LegendBackgroundColorString As String
        Get
            Return _LegendBackgroundColorString
        End Get
        Set(value As String)
            _LegendBackgroundColorString = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Same pattern as FontColor; the fallback here is also Black, even though this is a background
    ''' colour.
    ''' </summary>
    Public Property LegendBackgroundColor As Color?
        Get
            Dim column As Color? = ColorParser.ParseStringColorToColor(Me.LegendBackgroundColorString)
            If Not column.HasValue Then Return Colors.Black
            Return column
        End Get
        Set(value As Color?)
            If value.HasValue Then
                Me.LegendBackgroundColorString = ColorParser.ParseColorToHex(value.Value)
            End If
        End Set
    End Property
    Private _ShowLegend As Boolean
    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property ShowLegend As Boolean
        Get
            Return _ShowLegend
        End Get
        Set(value As Boolean)
            _ShowLegend = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _LegendPlacement As LegendPlacement
    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property LegendPlacement As LegendPlacement
        Get
            Return _LegendPlacement
        End Get
        Set(value As LegendPlacement)
            _LegendPlacement = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    Private _LegendWidth As Double

    <JsonProperty>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property LegendWidth As Double
        Get
            Return _LegendWidth
        End Get
        Set(value As Double)
            _LegendWidth = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Created eagerly so that AddDK, ClearDKs and CreateSettingsHash work on a fresh instance.
    ''' Replacing the collection through the setter does not subscribe to the new items, so
    ''' InitDatakonfigs must follow such an assignment.
    ''' </summary>
    Private _DatakonfigCollection As New ObjectModel.ObservableCollection(Of clsDiagramDataKonfig)

    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.DataAndBehaviour, CloneProperty:=False)>
    Public Property DatakonfigCollection As ObjectModel.ObservableCollection(Of clsDiagramDataKonfig)
        Get
            Return _DatakonfigCollection
        End Get
        Set(value As ObjectModel.ObservableCollection(Of clsDiagramDataKonfig))
            _DatakonfigCollection = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    Private _SelectedDiagramType As DiagramType
    <JsonProperty>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.DataAndBehaviour, CloneProperty:=True)>
    Public Property SelectedDiagramType As DiagramType
        Get
            Return _SelectedDiagramType
        End Get
        Set(value As DiagramType)
            _SelectedDiagramType = value
            Me.RaisePropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so setters can call this without an
    ''' argument. The event is raised synchronously on the caller's thread.
    ''' </summary>
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Skips any item whose DK equals one already present, so a duplicate is neither added nor
    ''' subscribed twice. Items added straight to DatakonfigCollection bypass both the check and the
    ''' subscription.
    ''' </summary>
    Public Sub AddDK(diagdk As clsDiagramDataKonfig)
        If Not DatakonfigCollection.Any(Function(x) x.DK.Equals(diagdk.DK)) Then
            Me.DatakonfigCollection.Add(diagdk)

            AddHandler diagdk.PropertyChanged, AddressOf DiagDKPropertyChangedHandler

        End If
    End Sub

    ''' <summary>
    ''' Handlers are removed before Clear, because after clearing the items are no longer reachable
    ''' here and would keep this object attached to their events.
    ''' </summary>
    Public Sub ClearDKs()
        For Each DK In DatakonfigCollection
            RemoveHandler DK.PropertyChanged, AddressOf DiagDKPropertyChangedHandler
        Next

        DatakonfigCollection.Clear()
    End Sub

    ''' <summary>
    ''' Computes a new hash and writes the old and new values through a localized format string,
    ''' printing them only when printInfo is True. It then stores the hash through the setter, which
    ''' raises PropertyChanged for SettingsHash, and returns it.
    ''' </summary>
    Public Function UpdateDiagramSettingsHash(Optional printInfo As Boolean = True) As Integer
        Dim new_hash As Integer = CreateSettingsHash()
        Dim output As String = String.Format(SiMon_Languages.Resources.update_old_hash, Me.SettingsHash, new_hash)
        If printInfo Then
            Console.WriteLine(output)
        End If
        Me.SettingsHash = new_hash
        Return Me.SettingsHash
    End Function

    ''' <summary>
    ''' Intended for collections filled without AddDK, such as one assigned by the deserializer
    ''' through the property setter. Each call subscribes every item again, so calling it twice
    ''' makes each item change raise the notification twice.
    ''' </summary>
    Public Sub InitDatakonfigs()
        For Each dk In DatakonfigCollection
            AddHandler dk.PropertyChanged, AddressOf DiagDKPropertyChangedHandler
        Next

        UpdateDiagramSettingsHash()
    End Sub
    ''' <summary>
    ''' Only detaches this object from its items; subscribers to this object's own PropertyChanged
    ''' are left as they are.
    ''' </summary>
    Public Sub CleanUp()

        'Cleanup Eventhandlers
        ClearDKs()

    End Sub


    ''' <summary>
    ''' Copies, by reflection, every public property whose attribute has CloneProperty True, calling
    ''' each setter on the new instance. Reference values such as the strings are shared, not
    ''' duplicated. Computed read-only properties and the Color? wrappers carry no attribute, so
    ''' they are skipped and rebuilt from the copied strings.
    ''' </summary>
    Public Function Clone() As clsDiagramSettings
        Dim newDiagSet As New clsDiagramSettings

        For Each prop In Me.GetType.GetProperties

            Dim diagattr As DiagramPropertySettingAttribute = DiagramSettingAttributeHelper.GetDiagramPropertySetting(Me.GetType, prop.Name)

            If diagattr IsNot Nothing AndAlso diagattr.CloneProperty Then
                Dim value = prop.GetValue(Me)
                newDiagSet.GetType.InvokeMember(prop.Name, BindingFlags.SetProperty, Nothing, newDiagSet, {value})
            End If


        Next

        ' The copy holds the same clsDiagramDataKonfig instances as the original, and both
        ' subscribe to them. A change in one shared item therefore raises DatakonfigCollection on
        ' both objects.
        For Each dk As clsDiagramDataKonfig In DatakonfigCollection
            newDiagSet.AddDK(dk)
        Next

        ' Needed because SettingsHash itself is not copied; this also prints the old and new hash
        ' to the console.
        newDiagSet.UpdateDiagramSettingsHash

        Return newDiagSet

    End Function

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Ignores which item property changed and always reports it as a change of the whole
    ''' collection.
    ''' </summary>
    Private Sub DiagDKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        Me.RaisePropertyChanged("DatakonfigCollection")
    End Sub
    ''' <summary>
    ''' Only the item names, both date strings, RefreshTimerValue, ShowLiveChanges, Filename and
    ''' SelectedDiagramType feed the hash. Toggling ShowXAxis or a colour leaves it unchanged, while
    ''' changing RefreshTimerValue from 30 to 60 normally changes it. The anonymous type's Key
    ''' fields combine their own hash codes, so equal values give equal hashes within one process.
    ''' </summary>
    Private Function CreateSettingsHash() As Integer

        Dim separator As Char = Microsoft.VisualBasic.ChrW(&H7C)

        ' Names are sorted first, so the collection's order does not affect the hash. The
        ' separator keeps ["ab","c"] and ["a","bc"] apart, as long as no name contains that
        ' character.
        Dim allDks As String = String.Join(separator, (From x In Me.DatakonfigCollection
                                              Order By x.DKSName
                                              Select x.DKSName))

        Dim data = New With {Key .dkHash = allDks,
            Key .vonHash = Me.FromDateString,
            Key .bisHash = Me.ToDateString,
            Key .refreshTimerHash = Me.RefreshTimerValue,
            Key .liveChangeHash = Me.ShowLiveChanges,
            Key .diagramname = Me.Filename,
            Key .diagramType = Me.SelectedDiagramType
            }

        Return data.GetHashCode
    End Function

End Class
