' Finds newline characters that have no carriage return before them and rewrites each one as CRLF.
' One shared regex serves both methods, so the check and the rewrite agree on which characters
' need changing. Null or whitespace-only input is never passed to the regex: the check reports
' False and the rewrite hands it back untouched.
Imports System.Text.RegularExpressions

Public Class WhitespaceNormaliseService
    Implements IWhitespaceNormaliseService

    ''' <summary>
    ''' Uses a negative lookbehind, so in "a\nb\r\nc" only the first \n matches and the existing
    ''' CRLF is left alone.
    ''' </summary>
    Private Shared ReadOnly _FindNewLinesWithoutCarriageReturnRegex As New Regex("((?<!\r)\n)")

    Public Function HasNewLineCharactersToNormalise(input As String) As Boolean Implements IWhitespaceNormaliseService.HasNewLineCharactersToNormalise

        Dim Res As Boolean

        ' A null or blank string counts as having nothing to normalise, even if it holds a bare
        ' \n.
        If String.IsNullOrWhiteSpace(input) Then
            Res = False
        Else
            Res = _FindNewLinesWithoutCarriageReturnRegex.IsMatch(input)
        End If

        Return Res

    End Function

    Public Function NormaliseNewLineCharacters(input As String) As String Implements IWhitespaceNormaliseService.NormaliseNewLineCharacters

        Dim normalisedString As String

        ' Whitespace-only text such as "\n" is returned unchanged, consistent with the check above
        ' reporting False for it.
        If String.IsNullOrWhiteSpace(input) Then
            normalisedString = input
        Else
            ' Every lone \n becomes \r\n on every platform, so "a\nb" and "a\r\nb" compare equal.
            normalisedString = _FindNewLinesWithoutCarriageReturnRegex.Replace(input, Function(match) vbCrLf)
        End If

        Return normalisedString

    End Function

End Class
