' Multi-value converter that produces a horizontal offset. It returns the legend width only when
' the mini menu is open and the legend is on the right, and 0.0 in every other case.
Imports System.Globalization
Imports System.Windows.Data

Public Class MiniMenuOffsetWidthConverter
    Implements IMultiValueConverter
    ''' <summary>
    ''' Expects at least three values, in the order open flag, LegendPlacement, width. If any is
    ''' missing or of the wrong type, the result is 0.0. For example, (True, Right, 250.0) gives
    ''' 250.0, while (True, Left, 250.0) gives 0.0.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        'Check
        If values IsNot Nothing AndAlso
           values.Length > 2 AndAlso
           TypeOf values(0) Is Boolean AndAlso
           TypeOf values(1) Is LegendPlacement AndAlso
           TypeOf values(2) Is Double Then

            'Vars
            Dim myIsMiniMenuOpen = CType(values(0), Boolean)
            Dim myLegendPlacement = CType(values(1), LegendPlacement)
            Dim myLegendWidth = CType(values(2), Double)

            'Fire
            If myIsMiniMenuOpen AndAlso myLegendPlacement = LegendPlacement.Right Then
                Return myLegendWidth
            End If
        End If

        Return 0.0
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        ' Conversion is one-way, so no values are produced for the sources.
        Return Nothing
    End Function
End Class
