' A label control that keeps its texts and its visibility settings in WPF dependency properties
' and, when the user clicks it while holding F7 or F8, pops up a diagnostic summary of the data
' object behind it. The summary is built from the control's DataContext, which the click handler
' expects to be a clsDataKonfig, plus the TargetDataKonfig key. The finished text goes to
' ShowSimonInfoWithText at the mouse's screen position. Nothing in the control reads the other
' properties, so their effect depends on what binds to them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class simonLabel
    Inherits SimonControlBase

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' Until it is set or bound, Value reads as the literal text DEFAULTVALUE rather than an empty
    ''' string; AffectsRender makes WPF re-render the control whenever it changes.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(String), GetType(simonLabel), New FrameworkPropertyMetadata("DEFAULTVALUE", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ValueChanged)))
    Public Property Value() As String
        Get
            ' GetValue returns Object, so this return relies on VB's implicit conversion to
            ' String.
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ValueProperty, value)
        End Set
    End Property
    Private Shared Sub ValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Same pattern as Value: a string property with DEFAULTVALUE as its fallback and a re-render
    ''' on each change.
    ''' </summary>
    Public Shared ReadOnly EinheitValueProperty As DependencyProperty = DependencyProperty.Register("EinheitValue", GetType(String), GetType(simonLabel), New FrameworkPropertyMetadata("DEFAULTVALUE", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf EinheitValueChanged)))
    Public Property EinheitValue() As String
        Get
            Return GetValue(EinheitValueProperty)
        End Get
        Set(ByVal value As String)
            SetValue(EinheitValueProperty, value)
        End Set
    End Property
    Private Shared Sub EinheitValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same pattern again, with DEFAULTVALUE shown until a real value arrives.
    ''' </summary>
    Public Shared ReadOnly BezeichnungValueProperty As DependencyProperty = DependencyProperty.Register("BezeichnungValue", GetType(String), GetType(simonLabel), New FrameworkPropertyMetadata("DEFAULTVALUE", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf BezeichnungValueChanged)))
    Public Property BezeichnungValue() As String
        Get
            Return GetValue(BezeichnungValueProperty)
        End Get
        Set(ByVal value As String)
            SetValue(BezeichnungValueProperty, value)
        End Set
    End Property
    Private Shared Sub BezeichnungValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The three Visibility properties default to Collapsed, so whatever binds to them stays hidden
    ''' and takes no layout space until it is set to Visible.
    ''' </summary>
    Public Shared ReadOnly BezeichnungVisProperty As DependencyProperty = DependencyProperty.Register("BezeichnungVis", GetType(System.Windows.Visibility), GetType(simonLabel), New FrameworkPropertyMetadata(System.Windows.Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf BezeichnungVisChanged)))
    Public Property BezeichnungVis() As System.Windows.Visibility
        Get
            Return GetValue(BezeichnungVisProperty)
        End Get
        Set(ByVal value As System.Windows.Visibility)
            SetValue(BezeichnungVisProperty, value)
        End Set
    End Property
    Private Shared Sub BezeichnungVisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Defaults to Collapsed, exactly like BezeichnungVis.
    ''' </summary>
    Public Shared ReadOnly EinheitVisProperty As DependencyProperty = DependencyProperty.Register("EinheitVis", GetType(System.Windows.Visibility), GetType(simonLabel), New FrameworkPropertyMetadata(System.Windows.Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf EinheitVisChanged)))
    Public Property EinheitVis() As System.Windows.Visibility
        Get
            Return GetValue(EinheitVisProperty)
        End Get
        Set(ByVal value As System.Windows.Visibility)
            SetValue(EinheitVisProperty, value)
        End Set
    End Property
    Private Shared Sub EinheitVisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Defaults to Collapsed, exactly like BezeichnungVis.
    ''' </summary>
    Public Shared ReadOnly ValueVisProperty As DependencyProperty = DependencyProperty.Register("ValueVis", GetType(System.Windows.Visibility), GetType(simonLabel), New FrameworkPropertyMetadata(System.Windows.Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ValueVisChanged)))
    Public Property ValueVis() As System.Windows.Visibility
        Get
            Return GetValue(ValueVisProperty)
        End Get
        Set(ByVal value As System.Windows.Visibility)
            SetValue(ValueVisProperty, value)
        End Set
    End Property
    Private Shared Sub ValueVisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Unlike the text properties, this key defaults to an empty string. The click handler puts it
    ''' on the first line of the info text.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfig", GetType(String), GetType(simonLabel), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TargetDataKonfigChanged)))
    Public Property TargetDataKonfig() As String
        Get
            Return GetValue(TargetDataKonfigProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property
    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Sub BindThis()

    End Sub

    ''' <summary>
    ''' Shows the info popup only when the left button is released while F7 or F8 is held; a plain
    ''' click does nothing here.
    ''' </summary>
    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            ' Or evaluates both key checks, and either key alone is enough.
            If Keyboard.IsKeyDown(Key.F7) Or Keyboard.IsKeyDown(Key.F8) Then

                Dim Temp As String = ""

                ' The DataContext must be a clsDataKonfig. Another type fails the conversion, and
                ' Nothing fails at the first member access below; either exception lands in the
                ' Catch and no popup appears.
                Dim CurrentDKDCv As PelnoVia.clsDataKonfig = userControl.DataContext
                Temp = "DataKonfig: " & TargetDataKonfig
                Temp = Temp & Environment.NewLine & "Bez: " & CurrentDKDCv.bez
                ' These labels come from localized resources, while DataKonfig, Bez, Min, Max and
                ' onlyonchange stay fixed text.
                Temp = Temp & Environment.NewLine & SiMon_Languages.Resources.date & ": " & CurrentDKDCv.Datum

                Temp = Temp & Environment.NewLine & SiMon_Languages.Resources.value & ": " & CurrentDKDCv.LastValue

                Temp = Temp & Environment.NewLine & SiMon_Languages.Resources.history & ": " & CurrentDKDCv.history

                Temp = Temp & Environment.NewLine & SiMon_Languages.Resources.value_type & ": " & CurrentDKDCv.valuetyp.ToString

                Temp = Temp & Environment.NewLine & SiMon_Languages.Resources.course & " " & CurrentDKDCv.course

                Temp = Temp & Environment.NewLine & SiMon_Languages.Resources.unit & " " & CurrentDKDCv.Einheit
                Temp = Temp & Environment.NewLine & "Min: " & CurrentDKDCv.minValue
                Temp = Temp & Environment.NewLine & "Max: " & CurrentDKDCv.maxValue
                Temp = Temp & Environment.NewLine & "onlyonchange: " & CurrentDKDCv.onlyOnChange.ToString
                Temp = Temp & Environment.NewLine & SiMon_Languages.Resources.time_period & " " & CurrentDKDCv.timePeriod.ToString

                ' GetPosition gives the mouse position relative to this control, and PointToScreen
                ' turns it into screen coordinates so the popup opens where the click happened.
                Dim dpos As Point = PointToScreen(Input.Mouse.GetPosition(Me))
                ShowSimonInfoWithText(Temp, dpos)

            End If
        Catch ex As Exception
            ' Errors are only logged and not rethrown, so a bad DataContext never breaks mouse
            ' handling.
            Logging.LogError(ex)
        End Try

    End Sub

End Class
