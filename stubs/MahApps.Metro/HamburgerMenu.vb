''' <summary>
''' Stand-in for MahApps.Metro.Controls.HamburgerMenu: a list of menu items (ItemsSource, drawn by the
''' template in Themes/Generic.xaml beside its Content) that raises ItemInvoked when an item is chosen.
''' </summary>
<TemplatePart(Name:="PART_Menu", Type:=GetType(Selector))>
Public Class HamburgerMenu
    Inherits ContentControl

    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register(NameOf(ItemsSource), GetType(IEnumerable), GetType(HamburgerMenu))

    Private _Menu As Selector

    ''' <summary>Raised with the chosen item as InvokedItem.</summary>
    Public Event ItemInvoked As EventHandler(Of HamburgerMenuItemInvokedEventArgs)

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(HamburgerMenu), New FrameworkPropertyMetadata(GetType(HamburgerMenu)))
    End Sub

    Public Property ItemsSource As IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Overrides Sub OnApplyTemplate()
        If _Menu IsNot Nothing Then RemoveHandler _Menu.SelectionChanged, AddressOf Menu_SelectionChanged
        MyBase.OnApplyTemplate()
        _Menu = TryCast(GetTemplateChild("PART_Menu"), Selector)
        If _Menu IsNot Nothing Then AddHandler _Menu.SelectionChanged, AddressOf Menu_SelectionChanged
    End Sub

    Private Sub Menu_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _Menu.SelectedItem IsNot Nothing Then
            RaiseEvent ItemInvoked(Me, New HamburgerMenuItemInvokedEventArgs With {.InvokedItem = _Menu.SelectedItem})
        End If
    End Sub
End Class

''' <summary>Stand-in for MahApps.Metro.Controls.HamburgerMenuItemInvokedEventArgs.</summary>
Public Class HamburgerMenuItemInvokedEventArgs
    Inherits EventArgs

    Public Property InvokedItem As Object
End Class
