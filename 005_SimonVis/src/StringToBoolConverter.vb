' Maps a string flag to a Boolean and back. "0" becomes False and other values become True. False
' is written back as "0" and anything else as "1".
Imports System.Globalization
Imports System.Windows.Data

Public Class StringToBoolConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only a value equal to "0" gives False, so "1", "2" or "yes" all give True.
        Return If(value = "0", False, True)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return If(value = False, "0", "1")
    End Function
End Class
