' Presents a pipe-separated list of values in a drop-down and, when the user picks one, sends that
' value for a configured data entry through the websocket sender held in CacheInstance. Setting
' ValueList rebuilds the items. TargetDataKonfig names the cache entry that receives the choice,
' and a DoActivityLog of 1 records the change before it is posted. cb_SelectionChanged reads both
' properties at the moment of selection, so they only need to be set before the user chooses.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Newtonsoft.Json
Imports PelnoVia

Public Class simonComboBox
    Inherits SimonControlBase

    ''' <summary>
    ''' Backing list for the drop-down. Every ValueList change replaces it with a new instance
    ''' rather than clearing it.
    ''' </summary>
    Private _myItems As Collection

    Private m_DoActivityLog As Integer

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Key into CacheInstance.NewDKCacheDictionary. It is read only when a selection is made, so
    ''' changing it affects the next pick and leaves the current one alone.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty =
                               DependencyProperty.Register(
                               NameOf(TargetDataKonfig),
                               GetType(String),
                               GetType(simonComboBox),
                               New FrameworkPropertyMetadata(String.Empty _
                                                             , FrameworkPropertyMetadataOptions.BindsTwoWayByDefault _
                                                             , New PropertyChangedCallback(AddressOf TargetDataKonfigChanged) _
                                            ))
    Public Property TargetDataKonfig() As String
        Get
            Return CType(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub


    ''' <summary>
    ''' Items as one string separated by "|". For example, "Off|Auto|On" gives three entries in that
    ''' order.
    ''' </summary>
    Public Shared ReadOnly ValueListProperty As DependencyProperty =
                               DependencyProperty.Register(
                               NameOf(ValueList),
                               GetType(String),
                               GetType(simonComboBox),
                               New FrameworkPropertyMetadata(String.Empty _
                                                             , FrameworkPropertyMetadataOptions.BindsTwoWayByDefault _
                                                             , New PropertyChangedCallback(AddressOf ValueListChanged) _
                                            ))
    Public Property ValueList() As String
        Get
            Return CType(GetValue(ValueListProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(ValueListProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Splits the new value on "|" and binds the resulting list as ItemsSource. An empty string
    ''' yields a single empty item, and duplicate entries are kept as separate items.
    ''' </summary>
    Private Shared Sub ValueListChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        With DirectCast(d, simonComboBox)
            ._myItems = New Collection()
            For Each t As String In Split(CStr(e.NewValue), "|")
                ._myItems.Add(t)
            Next
            .cb.ItemsSource = ._myItems
        End With
    End Sub

    ''' <summary>
    ''' Only the value 1 turns on activity logging of selections. Any other number, including the
    ''' default 0, posts without logging.
    ''' </summary>
    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty =
                               DependencyProperty.Register(
                               NameOf(DoActivityLog),
                               GetType(Integer),
                               GetType(simonComboBox),
                               New FrameworkPropertyMetadata(0 _
                                                             , FrameworkPropertyMetadataOptions.BindsTwoWayByDefault _
                                                             , New PropertyChangedCallback(AddressOf DoActivityLogChanged) _
                                            ))
    Public Property DoActivityLog() As Integer
        Get
            Return CType(GetValue(DoActivityLogProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property

    Private Shared Sub DoActivityLogChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub


    Private Sub simonComboBox_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

    End Sub

    Private Sub cb_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cb.SelectionChanged

        Try

            ' No item is selected, for example after the selection is cleared, so there is nothing
            ' to send.
            If IsNothing(Me.cb.SelectedItem) Then
                Return
            End If

            Dim writer As IViewerWebsocketSender = CacheInstance.WebsocketSender
            Dim target As clsDataKonfig = Nothing
            ' If the named entry is not in the cache, the pick is ignored and nothing is posted.
            If CacheInstance.NewDKCacheDictionary.TryGetValue(Me.TargetDataKonfig, target) Then

#Disable Warning BC42016 ' Konvertierung von "Object" in "String".
                Dim s As String = Me.cb.SelectedItem.ToString
                ' Logs the entry's previous LastValue together with the new text, before the value
                ' is posted.
                If DoActivityLog = 1 Then
                    CacheInstance.DoActivityLogDKChange(target.sName, target.LastValue, s, "")
                End If
#Enable Warning BC42016 ' Konvertierung von "Object" in "String".
                writer.PostDKToWebsocket(target, s, "")
            End If

        Catch ex As Exception
            ' A failure in lookup, logging or posting is only logged, and the drop-down keeps the
            ' item the user chose.
            Logging.LogError(ex)
        End Try

    End Sub

End Class
