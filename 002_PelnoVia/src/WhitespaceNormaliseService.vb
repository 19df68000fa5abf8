Imports System.Text.RegularExpressions

Public Class WhitespaceNormaliseService
    Implements IWhitespaceNormaliseService

    ''' <summary>
    ''' Matches a \n with no \r before it, so \r\n pairs stay; "a\nb\r\nc" has one match.
    ''' </summary>
    Private Shared ReadOnly _FindNewLinesWithoutCarriageReturnRegex As New Regex("((?<!\r)\n)")

    Public Function HasNewLineCharactersToNormalise(input As String) As Boolean Implements IWhitespaceNormaliseService.HasNewLineCharactersToNormalise

        Dim Res As Boolean

        ' Whitespace-only input like " \n " counts as blank and reports False.
        If String.IsNullOrWhiteSpace(input) Then
            Res = False
        Else
            Res = _FindNewLinesWithoutCarriageReturnRegex.IsMatch(input)
        End If

        Return Res

    End Function

    Public Function NormaliseNewLineCharacters(input As String) As String Implements IWhitespaceNormaliseService.NormaliseNewLineCharacters

        Dim normalisedString As String

        ' Nothing, empty or whitespace-only input comes back unchanged.
        If String.IsNullOrWhiteSpace(input) Then
            normalisedString = input
        Else
            ' Where NewLine is \n, the output equals the input.
            normalisedString = _FindNewLinesWithoutCarriageReturnRegex.Replace(input, Function(match) Environment.NewLine)
        End If

        Return normalisedString

    End Function

End Class
