' Converts a Double binding value to an angle by passing it to ArcSliderHelper.GetAngle with a
' fixed range of -120 to 120; any value that is not a Double converts to 0.0.
Imports System.Globalization
Imports System.Windows.Data

Public Class ValueAngleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert

        If (TypeOf (value) Is Double) Then

            Dim val = CDbl(value)

            Dim minval As Double = -120
            Dim maxVal As Double = 120
            Return ArcSliderHelper.GetAngle(val, maxVal, minval)
        End If

        Return 0.0
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
                                culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        ' Returns Nothing, so a binding cannot turn an angle back into a value.
        Return Nothing
    End Function
End Class
