' Hosts a menu of OptionMenuItem entries and shows one OptionBase page at a time, keyed by each
' item's MenuTarget value of type T. An invoked item hands its target to MenuItemSelected. That
' method builds the page once through the overridable InitControl, binds it to this control's
' DeveloperModeActive and caches it. SetDeveloperMode shows or hides development-only items, and
' CleanUp releases all cached pages.
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.ComponentModel

Public Class HamburgerMenuControl(Of T)
    Inherits SimonControlBase

    Public Sub New()

    End Sub

    ''' <summary>
    ''' One page per target. An entry is added on first selection, even when InitControl returned
    ''' Nothing, and is removed only by CleanUp.
    ''' </summary>
    Protected ReadOnly _StoredControls As New Dictionary(Of T, OptionBase)
    Private _SelectedControl As UserControl
    Public Property SelectedControl() As UserControl
        Get
            Return Me._SelectedControl
        End Get
        Set(ByVal value As UserControl)
            Me._SelectedControl = value
            MyBase.RaisePropertyChanged("SelectedControl")
        End Set
    End Property

    Private _HamburgerMenuItems As New ObservableCollection(Of OptionMenuItem(Of T))
    Public Property HamburgerMenuItems() As ObservableCollection(Of OptionMenuItem(Of T))
        Get
            Return Me._HamburgerMenuItems
        End Get
        Set(ByVal value As ObservableCollection(Of OptionMenuItem(Of T)))
            Me._HamburgerMenuItems = value
            MyBase.RaisePropertyChanged("HamburgerMenuItems")
        End Set
    End Property

    ''' <summary>
    ''' Page creation runs inside this Try, so a failing InitControl is logged instead of escaping
    ''' the menu event. Invoked objects that are not OptionMenuItem(Of T) are ignored.
    ''' </summary>
    Protected Sub HamburgerMenu_ItemInvoked(sender As Object, e As HamburgerMenuItemInvokedEventArgs)
        Try
            Dim selectedItem As Object = e.InvokedItem

            If selectedItem IsNot Nothing AndAlso TypeOf selectedItem Is OptionMenuItem(Of T) Then
                Dim menuItem As OptionMenuItem(Of T) = selectedItem

                Dim target As T = menuItem.MenuTarget

                MenuItemSelected(target)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Protected Sub MenuItemSelected(target As T)
        Dim newControl As OptionBase = Nothing

        Dim cache As clsCache = CacheInstance

        ' A cache hit returns the same page instance with its state intact. For example, selecting
        ' one enum value twice calls InitControl only once.
        If _StoredControls.ContainsKey(target) Then
            newControl = _StoredControls(target)
        Else
            newControl = InitControl(target, cache)

            CreateDeveloperModeBinding(newControl)

            _StoredControls.Add(target, newControl)
        End If


        ' A Nothing page leaves the current SelectedControl in place.
        If newControl IsNot Nothing Then
            Me.SelectedControl = newControl
        End If
    End Sub

    Protected Overridable Function InitControl(target As T, cache As clsCache) As OptionBase
        Return Nothing
    End Function

    ''' <summary>
    ''' Called when development mode is switched off. The result must be a non-Nothing key, because
    ''' Dictionary lookups throw on Nothing. For an enum T, the base returns the zero value.
    ''' </summary>
    Protected Overridable Function GetDefaultMenuOption() As T
        Return Nothing
    End Function

    Public Sub CleanUp()
        ' The binding is cleared before the subclass cleanup. Emptying the dictionary afterwards
        ' makes the next selection call InitControl again.
        For Each item In _StoredControls
            ClearDeveloperModeBinding(item.Value)
            CleanUpControl(item.Key, item.Value)
        Next
        Me._StoredControls.Clear()
    End Sub

    Protected Overridable Sub CleanUpControl(itemType As T, item As OptionBase)

    End Sub

    Protected Sub CreateDeveloperModeBinding(item As OptionBase)
        If item IsNot Nothing Then
            ' A later SetDeveloperMode reaches every cached page through the notification raised
            ' in this control's setter.
            Dim devModeBinding As New Binding()
            devModeBinding.Source = Me
            devModeBinding.Path = New PropertyPath("DeveloperModeActive")
            item.SetBinding(OptionBase.DeveloperModeActiveProperty, devModeBinding)
        End If
    End Sub

    Protected Sub ClearDeveloperModeBinding(item As OptionBase)
        If item IsNot Nothing Then
            item.ClearValue(OptionBase.DeveloperModeActiveProperty)
        End If
    End Sub

    Private _DeveloperModeActive As Boolean = False
    Public Property DeveloperModeActive() As Boolean
        Get
            Return Me._DeveloperModeActive
        End Get
        Set(ByVal value As Boolean)
            Me._DeveloperModeActive = value
            MyBase.RaisePropertyChanged("DeveloperModeActive")
        End Set
    End Property

    Public Sub SetDeveloperMode(isActive As Boolean)
        Me.DeveloperModeActive = isActive

        For Each item In Me.HamburgerMenuItems.Where(Function(x) x.IsDevelopmentProperty).ToList
            item.IsVisible = isActive
        Next

        ' Leaving development mode falls back to the default option, so a page whose menu item was
        ' just hidden does not stay selected.
        If Not isActive Then
            Me.MenuItemSelected(Me.GetDefaultMenuOption)
        End If
    End Sub

End Class
