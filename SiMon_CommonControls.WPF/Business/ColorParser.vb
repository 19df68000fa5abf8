Imports OxyPlot

Namespace Business

    ''' <summary>
    ''' Converts the colour strings stored in settings and schemas (a colour name such as "LimeGreen",
    ''' or "#RGB", "#ARGB", "#RRGGBB", "#AARRGGBB") to WPF colours and brushes, OxyPlot colours and
    ''' "#AARRGGBB" text, and back.
    ''' </summary>
    Public NotInheritable Class ColorParser

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The colour the string names, or Nothing when it is empty or no colour.
        ''' </summary>
        Public Shared Function ParseStringColorToColor(colorString As String) As Color?
            If String.IsNullOrWhiteSpace(colorString) Then Return Nothing
            Try
                Return CType(ColorConverter.ConvertFromString(colorString.Trim()), Color)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' "#AARRGGBB", e.g. Colors.Red gives "#FFFF0000" and Colors.Transparent "#00FFFFFF".
        ''' </summary>
        Public Shared Function ParseColorToHex(color As Color) As String
            Return $"#{color.A:X2}{color.R:X2}{color.G:X2}{color.B:X2}"
        End Function

        ''' <summary>
        ''' The colour string rewritten as "#AARRGGBB" ("Red" gives "#FFFF0000"), or Nothing when it
        ''' names no colour.
        ''' </summary>
        Public Shared Function ParseStringColorToHex(colorString As String) As String
            Dim color = ParseStringColorToColor(colorString)
            If Not color.HasValue Then Return Nothing
            Return ParseColorToHex(color.Value)
        End Function

        ''' <summary>
        ''' A frozen brush of the colour; alpha, when given, replaces the colour's own alpha
        ''' (128 gives a half transparent brush). Nothing when the string names no colour.
        ''' </summary>
        Public Shared Function ParseStringColorToBrush(colorString As String, Optional alpha As Byte? = Nothing) As SolidColorBrush
            Dim color = ParseStringColorToColor(colorString)
            If Not color.HasValue Then Return Nothing
            Dim brushColor = color.Value
            If alpha.HasValue Then brushColor.A = alpha.Value
            Return ColorToSolidColorBrush(brushColor)
        End Function

        ''' <summary>
        ''' A frozen brush of the colour, so it can be used from any thread.
        ''' </summary>
        Public Shared Function ColorToSolidColorBrush(color As Color) As SolidColorBrush
            Dim brush As New SolidColorBrush(color)
            brush.Freeze()
            Return brush
        End Function

        Public Shared Function ColorToOxyColor(color As Color) As OxyColor
            Return OxyColor.FromArgb(color.A, color.R, color.G, color.B)
        End Function

        ''' <summary>
        ''' The OxyPlot colour of the string; OxyColors.Automatic (OxyPlot picks its default) when the
        ''' string names no colour.
        ''' </summary>
        Public Shared Function ParseStringColorToOxyColor(colorString As String) As OxyColor
            Dim color = ParseStringColorToColor(colorString)
            If Not color.HasValue Then Return OxyColors.Automatic
            Return ColorToOxyColor(color.Value)
        End Function

    End Class

End Namespace
