' Turns a bound string into its preview form through ParseDateStringToPreviewDateString.
' Non-string input gives Nothing, and there is no reverse conversion.
Imports System.Globalization
Imports System.Windows.Data

Public Class SiMonDateStringToPreviewDateStringConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' TypeOf on Nothing is False, so null input returns Nothing without calling the parser.
        Return If(TypeOf value Is String, ParseDateStringToPreviewDateString(CStr(value)), Nothing)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        'Not needed
        Return Nothing
    End Function
End Class
