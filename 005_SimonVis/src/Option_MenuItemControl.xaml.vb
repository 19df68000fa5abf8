' Menu entry for HamburgerMenuControl(Of T). Besides the icon item's display data, it carries a
' MenuTarget key, which is passed to MenuItemSelected when the item is invoked. It also carries an
' IsDevelopmentProperty flag, which SetDeveloperMode uses to decide whether the item is visible.
Imports MahApps.Metro
Imports System.Windows
Imports System.Windows.Controls
Imports MahApps.Metro.Controls

Public Class OptionMenuItem(Of T)
    Inherits HamburgerMenuIconItem

    ''' <summary>
    ''' Defaults to False, so an item counts as a normal entry unless it is marked in markup or
    ''' code.
    ''' </summary>
    Public Shared ReadOnly IsDevelopmentPropertyProperty As DependencyProperty =
                           DependencyProperty.Register("IsDevelopmentProperty", GetType(Boolean), GetType(OptionMenuItem(Of T)),
                                                       New FrameworkPropertyMetadata(False,
                                                                                     FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                     AddressOf IsDevelopmentPropertyChanged))

    ''' <summary>
    ''' Registered without metadata or a change callback. The typed getter converts the stored
    ''' Object back to T implicitly.
    ''' </summary>
    Public Shared ReadOnly MenuTargetProperty As DependencyProperty = DependencyProperty.Register("MenuTarget", GetType(T), GetType(OptionMenuItem(Of T)))

    Public Property IsDevelopmentProperty() As Boolean
        Get
            Return GetValue(OptionMenuItem(Of T).IsDevelopmentPropertyProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(OptionMenuItem(Of T).IsDevelopmentPropertyProperty, value)
        End Set
    End Property

    Private Shared Sub IsDevelopmentPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property MenuTarget As T
        Get
            Return GetValue(MenuTargetProperty)
        End Get
        Set(ByVal value As T)
            SetValue(MenuTargetProperty, value)
        End Set
    End Property

    Private Shared Sub MenuTargetChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub
End Class
