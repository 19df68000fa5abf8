Imports System.Windows.Threading

Namespace Controls

    ''' <summary>
    ''' Shows ToastMessage while IsToastVisible is True and hides itself again after
    ''' DisplayDuration. Setting IsToastVisible to False and back to True shows a new toast with a
    ''' fresh duration.
    ''' </summary>
    Public Class ToastControl
        Inherits ContentControl

        ''' <summary>
        ''' Shared, so every toast stays the same four seconds; the timer below takes it as its
        ''' interval when the control is built.
        ''' </summary>
        Private Shared ReadOnly DisplayDuration As TimeSpan = TimeSpan.FromSeconds(4)

        ''' <summary>
        ''' A DispatcherTimer ticks on the thread that created the control, so its Tick handler may
        ''' set the dependency property without marshalling.
        ''' </summary>
        Private ReadOnly _HideTimer As New DispatcherTimer With {.Interval = DisplayDuration}
        ''' <summary>
        ''' The border built in New holds this block as its only child, and ToastMessageChanged
        ''' writes into it, so the message never replaces Content.
        ''' </summary>
        Private ReadOnly _Text As New TextBlock With {.Foreground = Brushes.White, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(10, 6, 10, 6)}

        Public Sub New()
            ' Starts collapsed to match the default False of IsToastVisible, because the changed
            ' callback does not run for a default value.
            Visibility = Visibility.Collapsed
            HorizontalAlignment = HorizontalAlignment.Center
            VerticalAlignment = VerticalAlignment.Bottom
            Content = New Border With {.Background = New SolidColorBrush(Color.FromArgb(&HCC, &H33, &H33, &H33)), .CornerRadius = New CornerRadius(4), .Child = _Text}
            ' Hiding goes through the property rather than Visibility, so bindings see False, and
            ' IsToastVisibleChanged stops the timer, so it ticks once per toast.
            AddHandler _HideTimer.Tick, Sub(sender, e) IsToastVisible = False
        End Sub

        Public Shared ReadOnly ToastMessageProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(ToastMessage), GetType(String), GetType(ToastControl),
                                        New PropertyMetadata("", AddressOf ToastMessageChanged))

        Public Property ToastMessage As String
            Get
                Return CStr(GetValue(ToastMessageProperty))
            End Get
            Set(value As String)
                SetValue(ToastMessageProperty, value)
            End Set
        End Property

        Private Shared Sub ToastMessageChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            ' Only the text changes; a new message alone does not show the toast.
            CType(d, ToastControl)._Text.Text = CStr(e.NewValue)
        End Sub

        Public Shared ReadOnly IsToastVisibleProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(IsToastVisible), GetType(Boolean), GetType(ToastControl),
                                        New PropertyMetadata(False, AddressOf IsToastVisibleChanged))

        Public Property IsToastVisible As Boolean
            Get
                Return CBool(GetValue(IsToastVisibleProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsToastVisibleProperty, value)
            End Set
        End Property

        Private Shared Sub IsToastVisibleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim toast = CType(d, ToastControl)
            ' Stopping first makes a new True start the full duration again and leaves no pending
            ' tick after False.
            toast._HideTimer.Stop()
            If CBool(e.NewValue) Then
                toast.Visibility = Visibility.Visible
                toast._HideTimer.Start()
            Else
                toast.Visibility = Visibility.Collapsed
            End If
        End Sub

    End Class

End Namespace
