' Lets the user pick data configurations from the cache in a filterable list of check boxes, then
' publish the chosen names. The constructor wraps every cached configuration in a DKSearchItem and
' puts a filtered view over them. Each search-related property setter updates the regex state
' where needed and refreshes that view, which runs DataKonfigFilter again for every item. On load,
' the TargetDK name is looked up in the cache. The button then gathers the checked items, joins
' their names, posts them to that target over the websocket sender and raises DataKonfigsSelected.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports CustomWPFControlLibrary.Classes
Imports MahApps.Metro.Controls
Imports MahApps.Metro.IconPacks
Imports PelnoVia
Imports SiMon_Languages

Partial Public Class simonDKSearcher
    Inherits SimonControlBase

    ''' <summary>
    ''' Configuration found for TargetDK when the control loads; it stays Nothing when the name is
    ''' blank or missing, and then no websocket post is made.
    ''' </summary>
    Private _TargetDK As clsDataKonfig = Nothing

    Private _Regex As Regex = Nothing
    ''' <summary>
    ''' True only after a pattern compiled while EnableRegex was on and the expression was
    ''' non-blank.
    ''' </summary>
    Private _RegexHasBeenInitialised As Boolean = False
    ''' <summary>
    ''' Rebuilds _Regex from the current expression. Turning regex off or blanking the text clears
    ''' both fields. If a pattern throws while compiling, for example "a(", both fields keep the
    ''' values they had before the call.
    ''' </summary>
    Private Sub UpdateRegexStatus()
        Dim mySearchExpression = SearchExpression
        If Not EnableRegex Then
            _RegexHasBeenInitialised = False
            _Regex = Nothing
            Exit Sub
        End If


        If (String.IsNullOrWhiteSpace(mySearchExpression)) Then
            _RegexHasBeenInitialised = False
            _Regex = Nothing
            Exit Sub
        End If

        Try
            Dim newRegex = New Regex(mySearchExpression)
            If Not newRegex Is Nothing Then
                _RegexHasBeenInitialised = True
                _Regex = newRegex
            End If
        Catch ex As System.Exception

        End Try
    End Sub

    Private _SearchExpression As String
    Public Property SearchExpression As String
        Get
            Return _SearchExpression
        End Get
        Set(value As String)
            _SearchExpression = value
            ' The regex is rebuilt before the refresh so that the filter runs with the new
            ' pattern.
            UpdateRegexStatus()
            UpdateFilter()
            RaisePropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Both include flags default to True; if both are False, any non-blank search hides every
    ''' item.
    ''' </summary>
    Private _IncludeDKSName As Boolean = True
    Public Property IncludeDKSName As Boolean
        Get
            Return _IncludeDKSName
        End Get
        Set(value As Boolean)
            _IncludeDKSName = value
            UpdateFilter()
            RaisePropertyChanged()
        End Set
    End Property
    Private _IncludeDKBez As Boolean = True
    Public Property IncludeDKBez As Boolean
        Get
            Return _IncludeDKBez
        End Get
        Set(value As Boolean)
            _IncludeDKBez = value
            UpdateFilter()
            RaisePropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False, so system configurations start hidden.
    ''' </summary>
    Private _ShowSystemDKs As Boolean
    Public Property ShowSystemDKs As Boolean
        Get
            Return _ShowSystemDKs
        End Get
        Set(value As Boolean)
            _ShowSystemDKs = value
            UpdateFilter()
            RaisePropertyChanged()
        End Set
    End Property

    Private _EnableRegex As Boolean
    Public Property EnableRegex As Boolean
        Get
            Return _EnableRegex
        End Get
        Set(value As Boolean)
            _EnableRegex = value
            ' Switching regex on has to compile the expression already typed, so the regex state
            ' is rebuilt here as well.
            UpdateRegexStatus()
            UpdateFilter()
            RaisePropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' A list entry that pairs one configuration with its check state; IsSelected raises
    ''' PropertyChanged so that bindings see changes made from code.
    ''' </summary>
    Public Class DKSearchItem
        Implements INotifyPropertyChanged

        Public Sub New(dK As clsDataKonfig)
            Me.DK = dK
        End Sub

        Private _IsSelected As Boolean
        Private _DK As clsDataKonfig
        Public Property DK As clsDataKonfig
            Get
                Return _DK
            End Get
            Private Set(value As clsDataKonfig)
                _DK = value
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return _IsSelected
            End Get
            Set(value As Boolean)
                _IsSelected = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private Sub RaisePropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    Private _SelectableDataKonfigs As ObservableCollection(Of DKSearchItem)
    Public Property SelectableDataKonfigs As ObservableCollection(Of DKSearchItem)
        Get
            Return _SelectableDataKonfigs
        End Get
        Set(value As ObservableCollection(Of DKSearchItem))
            _SelectableDataKonfigs = value
            RaisePropertyChanged()
        End Set
    End Property

    Private _SelectableDataKonfigsView As ICollectionView
    Public Property SelectableDataKonfigsView As ICollectionView
        Get
            Return _SelectableDataKonfigsView
        End Get
        Set(value As ICollectionView)
            _SelectableDataKonfigsView = value
            RaisePropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Items checked at the last button click; Nothing until the button is first clicked.
    ''' </summary>
    Private _SelectedDataKonfigs As List(Of clsDataKonfig)

    Public Property SelectedDataKonfigs As List(Of clsDataKonfig)
        Get
            Return _SelectedDataKonfigs
        End Get
        Private Set(value As List(Of clsDataKonfig))
            _SelectedDataKonfigs = value
            RaisePropertyChanged()
        End Set
    End Property


    Public Sub New()
        Me.InitializeComponent()

        ' Items are built once from the cache values present at construction; no code here
        ' rebuilds the list afterwards.
        SelectableDataKonfigs = New ObservableCollection(Of DKSearchItem)(CacheInstance.NewDKCacheDictionary.Select(Function(x) x.Value).Select(Function(x) New DKSearchItem(x)))
        SelectableDataKonfigsView = CollectionViewSource.GetDefaultView(SelectableDataKonfigs)
        ' Each refresh of this view calls DataKonfigFilter once per item.
        SelectableDataKonfigsView.Filter = AddressOf DataKonfigFilter

    End Sub

    ''' <summary>
    ''' The target is resolved only here, and TargetDKChanged is empty, so a TargetDK set after
    ''' loading is not looked up.
    ''' </summary>
    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        Dim tmpSimonCache = CacheInstance
        If (tmpSimonCache Is Nothing) Then
            Exit Sub
        End If

        FindAndSetTargetDK(tmpSimonCache)
    End Sub

    Private Sub FindAndSetTargetDK(cache As clsCache)
        Dim tmpTargetDK_Value = TargetDK
        If (String.IsNullOrWhiteSpace(tmpTargetDK_Value)) Then
            Exit Sub
        End If

        Dim tmpTargetDK As clsDataKonfig = Nothing
        ' If the dictionary is Nothing, the result is Nothing; the test below is then not True, so
        ' _TargetDK is set to Nothing.
        Dim tmpFound As Boolean? = cache.NewDKCacheDictionary?.TryGetValue(tmpTargetDK_Value, tmpTargetDK)
        If (tmpFound = False) Then
            Exit Sub
        End If

        _TargetDK = tmpTargetDK
    End Sub

    ''' <summary>
    ''' Returns True to show an item. Unless ShowSystemDKs is set, system configurations are hidden:
    ''' an ID such as -2, or a name starting with "@" or "xNet". Then a blank search shows the item;
    ''' otherwise the item shows only if an enabled field matches.
    ''' </summary>
    Private Function DataKonfigFilter(item As Object) As Boolean
        If (item Is Nothing) Then
            Return False
        End If

        If (Not TypeOf item Is DKSearchItem) Then
            Return False
        End If

        Dim aDK As clsDataKonfig = CType(item, DKSearchItem).DK

        If Not ShowSystemDKs Then
            If aDK.sName.StartsWith("@") OrElse aDK.ID < 0 OrElse aDK.sName.StartsWith("xNet") Then
                Return False
            End If
        End If


        If (String.IsNullOrWhiteSpace(SearchExpression)) Then
            Return True
        End If

        Dim mySearchPredicate As Func(Of String, Boolean) = Nothing
        ' Uses the stored regex while the flag is set, and a plain substring test otherwise.
        If (EnableRegex AndAlso _RegexHasBeenInitialised) Then
            mySearchPredicate = Function(input As String)
                                    Return _Regex.IsMatch(input)
                                End Function

        Else
            mySearchPredicate = Function(input As String)
                                    ' IndexOf without options is case-sensitive, so "abc" does not
                                    ' match a name "ABC".
                                    Return (System.Globalization.CultureInfo.InvariantCulture.CompareInfo.IndexOf(input, SearchExpression) >= 0)
                                End Function
        End If

        If mySearchPredicate Is Nothing Then
            Return True
        End If


        ' Short-circuits: the name is tested first, and bez only when the name is excluded or does
        ' not match.
        Dim allowThis As Boolean = (IncludeDKSName AndAlso mySearchPredicate.Invoke(aDK.sName)) OrElse
                    (IncludeDKBez AndAlso mySearchPredicate.Invoke(aDK.bez))

        Return allowThis

    End Function

    Private Sub UpdateFilter()
        SelectableDataKonfigsView.Refresh()
    End Sub

    Private Function GetSelectedDataKonfigs() As List(Of clsDataKonfig)
        ' Reads the whole collection, not the filtered view, so checked items hidden by the
        ' current filter are still returned, in collection order.
        Return SelectableDataKonfigs.Where(Function(x) x.IsSelected = True).Select(Function(x) x.DK).ToList()
    End Function


    Public Property TargetDK As String
        Get
            Return DirectCast(GetValue(TargetDKProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDKProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The empty-string default is treated by FindAndSetTargetDK as no target.
    ''' </summary>
    Public Shared ReadOnly TargetDKProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(TargetDK), GetType(String), GetType(simonDKSearcher),
                                    New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDKChanged))

    Private Shared Sub TargetDKChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Private Sub SetSelectedDataKonfigs_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim tmpSelectedDataKonfigs = GetSelectedDataKonfigs()

            SelectedDataKonfigs = tmpSelectedDataKonfigs


            ' For example, checked names A and B give "A|B". With nothing checked the string is
            ' empty, yet it is still printed and the event is still raised.
            Dim tmpAsString As String = String.Join("|", tmpSelectedDataKonfigs.Select(Function(x) x.sName))
            Console.WriteLine(String.Format(SiMon_Languages.Resources.result, tmpAsString))

            If Not _TargetDK Is Nothing Then
                ' Posted only when a target was found at load.
                CacheInstance.WebsocketSender.PostDKToWebsocket(_TargetDK, tmpAsString, "")
            End If

            RaiseDataKonfigsSelected(tmpSelectedDataKonfigs)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handlers receive the same list instance that was stored in SelectedDataKonfigs.
    ''' </summary>
    Public Event DataKonfigsSelected As EventHandler(Of List(Of clsDataKonfig))

    Private Sub RaiseDataKonfigsSelected(ByVal dks As List(Of clsDataKonfig))
        RaiseEvent DataKonfigsSelected(Me, dks)
    End Sub


End Class
