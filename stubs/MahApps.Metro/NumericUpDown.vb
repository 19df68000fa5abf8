Imports System.Globalization

''' <summary>
''' Stand-in for MahApps.Metro.Controls.NumericUpDown: a text box holding a nullable number between
''' Minimum and Maximum; arrow keys and the mouse wheel step it by Interval.
''' </summary>
Public Class NumericUpDown
    Inherits TextBox

    ''' <summary>
    ''' No spin buttons exist here, so stepping is only by the arrow keys and the wheel, unlike
    ''' MahApps' NumericUpDown with its up and down buttons.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register(NameOf(Value), GetType(Double?), GetType(NumericUpDown),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValueChanged, AddressOf CoerceValueToRange))
    Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register(NameOf(Minimum), GetType(Double), GetType(NumericUpDown),
        New FrameworkPropertyMetadata(Double.MinValue, AddressOf OnRangeChanged))
    Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register(NameOf(Maximum), GetType(Double), GetType(NumericUpDown),
        New FrameworkPropertyMetadata(Double.MaxValue, AddressOf OnRangeChanged))
    Public Shared ReadOnly IntervalProperty As DependencyProperty = DependencyProperty.Register(NameOf(Interval), GetType(Double), GetType(NumericUpDown), New FrameworkPropertyMetadata(1.0))
    Public Shared ReadOnly StringFormatProperty As DependencyProperty = DependencyProperty.Register(NameOf(StringFormat), GetType(String), GetType(NumericUpDown),
        New FrameworkPropertyMetadata(String.Empty, Sub(d, e) CType(d, NumericUpDown).ShowValue()))
    Public Shared ReadOnly TrackMouseWheelWhenMouseOverProperty As DependencyProperty = DependencyProperty.Register(NameOf(TrackMouseWheelWhenMouseOver), GetType(Boolean), GetType(NumericUpDown), New FrameworkPropertyMetadata(False))
    Public Shared ReadOnly ValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent(NameOf(ValueChanged), RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Double?)), GetType(NumericUpDown))

    Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Double?)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of Double?))
            [AddHandler](ValueChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Double?))
            [RemoveHandler](ValueChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    Public Property Value As Double?
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As Double?)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Property Minimum As Double
        Get
            Return GetValue(MinimumProperty)
        End Get
        Set(value As Double)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    Public Property Maximum As Double
        Get
            Return GetValue(MaximumProperty)
        End Get
        Set(value As Double)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    Public Property Interval As Double
        Get
            Return GetValue(IntervalProperty)
        End Get
        Set(value As Double)
            SetValue(IntervalProperty, value)
        End Set
    End Property

    ''' <summary>Format passed to Double.ToString for the shown text, e.g. "0".</summary>
    Public Property StringFormat As String
        Get
            Return GetValue(StringFormatProperty)
        End Get
        Set(value As String)
            SetValue(StringFormatProperty, value)
        End Set
    End Property

    ''' <summary>When True the wheel steps the value while the mouse is over it, without focus.</summary>
    Public Property TrackMouseWheelWhenMouseOver As Boolean
        Get
            Return GetValue(TrackMouseWheelWhenMouseOverProperty)
        End Get
        Set(value As Boolean)
            SetValue(TrackMouseWheelWhenMouseOverProperty, value)
        End Set
    End Property

    Private Shared Function CoerceValueToRange(d As DependencyObject, baseValue As Object) As Object
        Dim v As Double? = baseValue
        If Not v.HasValue Then Return baseValue
        Dim c As NumericUpDown = d
        Return CType(Math.Min(c.Maximum, Math.Max(c.Minimum, v.Value)), Double?)
    End Function

    Private Shared Sub OnRangeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        d.CoerceValue(ValueProperty)
    End Sub

    Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim c As NumericUpDown = d
        c.ShowValue()
        c.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Double?)(e.OldValue, e.NewValue, ValueChangedEvent))
    End Sub

    Private Sub ShowValue()
        ' StringFormat goes straight to Double.ToString, so a composite form such as "{0:N2}",
        ' which MahApps' control also accepts, is not unpacked here.
        Text = If(Value.HasValue, Value.Value.ToString(StringFormat, CultureInfo.CurrentCulture), String.Empty)
    End Sub

    ''' <summary>Takes the typed text as the value; empty text clears it, unreadable text is reverted.</summary>
    Private Sub TakeText()
        Dim d As Double
        If String.IsNullOrWhiteSpace(Text) Then
            SetCurrentValue(ValueProperty, Nothing)
        ElseIf Double.TryParse(Text, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then
            SetCurrentValue(ValueProperty, CType(d, Double?))
        End If
        ShowValue()
    End Sub

    Private Sub StepBy(delta As Double)
        SetCurrentValue(ValueProperty, CType(If(Value, 0.0) + delta, Double?))
    End Sub

    Protected Overrides Sub OnLostKeyboardFocus(e As KeyboardFocusChangedEventArgs)
        MyBase.OnLostKeyboardFocus(e)
        TakeText()
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter : TakeText() : e.Handled = True
            Case Key.Up : StepBy(Interval) : e.Handled = True
            Case Key.Down : StepBy(-Interval) : e.Handled = True
        End Select
        MyBase.OnPreviewKeyDown(e)
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
        MyBase.OnMouseWheel(e)
        If IsKeyboardFocusWithin OrElse (TrackMouseWheelWhenMouseOver AndAlso IsMouseOver) Then
            StepBy(Math.Sign(e.Delta) * Interval)
            e.Handled = True
        End If
    End Sub
End Class
