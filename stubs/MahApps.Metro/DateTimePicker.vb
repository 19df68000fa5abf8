''' <summary>
''' Stand-in for MahApps.Metro.Controls.DateTimePicker: WPF's DatePicker (which already brings
''' SelectedDateFormat and IsDropDownOpen) with a date-and-time value. Picking a day keeps the time
''' of day the value had; the time itself is set through SelectedDateTime.
''' </summary>
Public Class DateTimePicker
    Inherits DatePicker

    Public Shared ReadOnly SelectedDateTimeProperty As DependencyProperty = DependencyProperty.Register(NameOf(SelectedDateTime), GetType(Date?), GetType(DateTimePicker),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedDateTimeChanged))
    Public Shared ReadOnly KindProperty As DependencyProperty = DependencyProperty.Register(NameOf(Kind), GetType(DateTimeKind), GetType(DateTimePicker), New FrameworkPropertyMetadata(DateTimeKind.Unspecified))
    Public Shared ReadOnly SelectedDateTimeChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent(NameOf(SelectedDateTimeChanged), RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Date?)), GetType(DateTimePicker))

    Public Custom Event SelectedDateTimeChanged As RoutedPropertyChangedEventHandler(Of Date?)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of Date?))
            [AddHandler](SelectedDateTimeChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Date?))
            [RemoveHandler](SelectedDateTimeChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Date?))
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    Public Property SelectedDateTime As Date?
        Get
            Return GetValue(SelectedDateTimeProperty)
        End Get
        Set(value As Date?)
            SetValue(SelectedDateTimeProperty, value)
        End Set
    End Property

    ''' <summary>The DateTimeKind given to a value picked in the calendar.</summary>
    Public Property Kind As DateTimeKind
        Get
            Return GetValue(KindProperty)
        End Get
        Set(value As DateTimeKind)
            SetValue(KindProperty, value)
        End Set
    End Property

    Private Shared Sub OnSelectedDateTimeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim p As DateTimePicker = d
        Dim newValue As Date? = e.NewValue
        ' The inherited DatePicker box shows only the day part, so the time in SelectedDateTime is
        ' never displayed, unlike MahApps' DateTimePicker, which shows and edits the time too.
        p.SetCurrentValue(SelectedDateProperty, If(newValue.HasValue, CType(newValue.Value.Date, Date?), Nothing))
        p.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Date?)(e.OldValue, newValue, SelectedDateTimeChangedEvent))
    End Sub

    Protected Overrides Sub OnSelectedDateChanged(e As SelectionChangedEventArgs)
        MyBase.OnSelectedDateChanged(e)
        Dim newValue As Date? = Nothing
        If SelectedDate.HasValue Then
            Dim timeOfDay As TimeSpan = If(SelectedDateTime.HasValue, SelectedDateTime.Value.TimeOfDay, TimeSpan.Zero)
            newValue = Date.SpecifyKind(SelectedDate.Value.Date + timeOfDay, Kind)
        End If
        If Not Nullable.Equals(newValue, SelectedDateTime) Then SetCurrentValue(SelectedDateTimeProperty, newValue)
    End Sub
End Class
