' Maps LegendPlacement to the MahApps SplitViewPanePlacement in Convert, and back again in
' ConvertBack. Left maps to Left and Right maps to Right. Anything that cannot be mapped falls
' back to Left in both directions.
Imports System.Globalization
Imports System.Windows.Data
Imports MahApps.Metro.Controls

Public Class PanePlacementToLegendPlacementConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Null, a value of another type, or a LegendPlacement value other than Left or Right skips
        ' the Select and reaches the Left fallback.
        If value IsNot Nothing AndAlso TypeOf value Is LegendPlacement Then
            Select Case CType(value, LegendPlacement)
                Case LegendPlacement.Left : Return SplitViewPanePlacement.Left
                Case LegendPlacement.Right : Return SplitViewPanePlacement.Right
            End Select
        End If

        'Fallback
        Return SplitViewPanePlacement.Left
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The same rule applies in reverse: unmatched or mistyped input yields
        ' LegendPlacement.Left, not an error.
        If value IsNot Nothing AndAlso TypeOf value Is SplitViewPanePlacement Then
            Select Case CType(value, SplitViewPanePlacement)
                Case SplitViewPanePlacement.Left : Return LegendPlacement.Left
                Case SplitViewPanePlacement.Right : Return LegendPlacement.Right
            End Select
        End If

        'Fallback
        Return LegendPlacement.Left
    End Function
End Class
