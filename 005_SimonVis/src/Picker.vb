Imports SiMon_CommonControls.WPF.Business

''' <summary>
''' Colour button of the diagram option panels: shows ButtonBackgroundBrush, opens winColorPicker on
''' click and writes the chosen colour back to SelectedColorString as hex text.
''' </summary>
Public Class Picker
    Inherits Button

    Public Shared ReadOnly ButtonBackgroundBrushProperty As DependencyProperty = DependencyProperty.Register(NameOf(ButtonBackgroundBrush), GetType(Brush), GetType(Picker), New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf ButtonBackgroundBrushChanged)))
    Public Shared ReadOnly SelectedColorStringProperty As DependencyProperty = DependencyProperty.Register(NameOf(SelectedColorString), GetType(String), GetType(Picker), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Property ButtonBackgroundBrush As Brush
        Get
            Return GetValue(ButtonBackgroundBrushProperty)
        End Get
        Set(value As Brush)
            SetValue(ButtonBackgroundBrushProperty, value)
        End Set
    End Property

    Public Property SelectedColorString As String
        Get
            Return GetValue(SelectedColorStringProperty)
        End Get
        Set(value As String)
            SetValue(SelectedColorStringProperty, value)
        End Set
    End Property

    Private Shared Sub ButtonBackgroundBrushChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, Picker).Background = TryCast(e.NewValue, Brush)
    End Sub

    ''' <summary>
    ''' The dialog starts with the current colour; closing it without a colour leaves the string as it is.
    ''' </summary>
    Protected Overrides Sub OnClick()
        MyBase.OnClick()
        Try
            Dim dlg As New winColorPicker With {.Color = ColorParser.ParseStringColorToColor(SelectedColorString)}
            dlg.ShowDialog()
            If dlg.Color.HasValue Then SelectedColorString = ColorParser.ParseColorToHex(dlg.Color.Value)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
End Class
