Imports System.Reflection

''' <summary>
''' Stand-in for MahApps.Metro.Controls.ColorPicker: a drop-down of the named WPF colours; choosing one
''' sets SelectedColor and raises SelectedColorChanged.
''' </summary>
Public Class ColorPicker
    Inherits ComboBox

    Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register(NameOf(SelectedColor), GetType(Color?), GetType(ColorPicker),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedColorChanged))
    Public Shared ReadOnly SelectedColorChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent(NameOf(SelectedColorChanged), RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Color?)), GetType(ColorPicker))

    Public Custom Event SelectedColorChanged As RoutedPropertyChangedEventHandler(Of Color?)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of Color?))
            [AddHandler](SelectedColorChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Color?))
            [RemoveHandler](SelectedColorChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Color?))
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    Public Sub New()
        ' Items are only the names of the public static Colors properties; unlike MahApps'
        ' ColorPicker, there is no colour canvas, so a colour outside those names cannot be picked
        ' here.
        ItemsSource = GetType(Colors).GetProperties(BindingFlags.Public Or BindingFlags.Static).Select(Function(p) p.Name).ToList()
    End Sub

    Public Property SelectedColor As Color?
        Get
            Return GetValue(SelectedColorProperty)
        End Get
        Set(value As Color?)
            SetValue(SelectedColorProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
        MyBase.OnSelectionChanged(e)
        If SelectedItem IsNot Nothing Then SetCurrentValue(SelectedColorProperty, CType(ColorConverter.ConvertFromString(SelectedItem), Color?))
    End Sub

    Private Shared Sub OnSelectedColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, ColorPicker).RaiseEvent(New RoutedPropertyChangedEventArgs(Of Color?)(e.OldValue, e.NewValue, SelectedColorChangedEvent))
    End Sub
End Class
