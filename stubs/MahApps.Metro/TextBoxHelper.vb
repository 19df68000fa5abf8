''' <summary>
''' Stand-in for MahApps.Metro.Controls.TextBoxHelper: the attached Watermark text (a hint for an
''' empty input). It is stored on the element; these plain stand-ins' templates do not draw it.
''' </summary>
Public NotInheritable Class TextBoxHelper

    Public Shared ReadOnly WatermarkProperty As DependencyProperty = DependencyProperty.RegisterAttached("Watermark", GetType(String), GetType(TextBoxHelper), New FrameworkPropertyMetadata(String.Empty))

    Public Shared Function GetWatermark(obj As DependencyObject) As String
        Return obj.GetValue(WatermarkProperty)
    End Function

    Public Shared Sub SetWatermark(obj As DependencyObject, value As String)
        obj.SetValue(WatermarkProperty, value)
    End Sub
End Class
