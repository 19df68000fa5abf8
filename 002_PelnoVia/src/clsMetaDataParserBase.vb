' Reads a macro's source, given together with its SName, and extracts a metadata comment line as a
' value of type T. Subclasses supply how the line is found, how its text becomes T, and what empty
' metadata looks like. ParseData must run before the format, validity and full-metadata getters
' report anything, because it is the only code that sets their fields. The line-based checks split
' the stored code each time they are called.
Imports System.Text.RegularExpressions

Public MustInherit Class clsMetaDataParserBase(Of T)
    Implements IMetaDataParserBase(Of T)
    Protected _SName As String
    Protected _MacroCode As String
    Protected _CorrectFormat As Boolean
    Protected _HasValidMetaData As Boolean
    Protected _FullMetaData As T
    ''' <summary>
    ''' A value of -1 means no metadata line was located; ParseData overwrites it only when the
    ''' subclass reports a line.
    ''' </summary>
    Protected _FoundMetaDataInCodeLine As Integer = -1

    Protected Friend MustOverride Function TryGetMetaString(macrocode As String, ByRef metaDataString As String, ByRef metaDataFoundInLine As Integer) As Boolean
    Protected MustOverride Function ParseMetaStringToMetaData(metastring As String) As T
    Protected MustOverride Function GetEmptyMetaDataItem() As T

    Protected Shared ReadOnly _TriggerDKIdentifier As String = "'TriggerDK:"
    Protected Shared ReadOnly _MetaIdentifier As String = "'Meta:"

    Protected Sub New(sname As String, macrocode As String)
        _SName = sname
        _MacroCode = macrocode
    End Sub

    Public Sub ParseData() Implements IMetaDataParserBase(Of T).ParseData
        Dim code As String = _MacroCode
        Dim metaDataString As String = Nothing
        Dim metaDataItem As T = Nothing

        If String.IsNullOrWhiteSpace(code) Then
            Return
        End If

        Dim metaDataLineNumber As Integer = -1

        ' The format counts as correct only when the subclass both succeeds and reports a line.
        ' The parse below runs whatever the outcome, and metaDataString may still be Nothing at
        ' that point.
        If TryGetMetaString(code, metaDataString, metaDataLineNumber) AndAlso metaDataLineNumber <> -1 Then
            _CorrectFormat = True
            _FoundMetaDataInCodeLine = metaDataLineNumber
        End If

        TryParseMetaString(metaDataString, metaDataItem)
        If metaDataItem IsNot Nothing Then
            _HasValidMetaData = True
            _FullMetaData = metaDataItem
        End If
    End Sub

    ''' <summary>
    ''' Every exception thrown by the subclass parser is caught, so a malformed string yields False
    ''' and a Nothing item instead of an error.
    ''' </summary>
    Protected Function TryParseMetaString(valueString As String, ByRef metaItem As T) As Boolean
        metaItem = Nothing
        If String.IsNullOrWhiteSpace(valueString) Then
            Return False
        End If

        Dim metaDataString As String = RemoveMetaIdentifier(valueString)
        Try
            metaItem = ParseMetaStringToMetaData(metaDataString)
            If metaItem IsNot Nothing Then
                Return True
            End If
        Catch ex As Exception

        End Try

        Return False
    End Function

    Public Function IsMetaDataInCorrectFormat(ByRef foundInLine As Integer) As Boolean Implements IMetaDataParserBase(Of T).IsMetaDataInCorrectFormat
        foundInLine = _FoundMetaDataInCodeLine

        Return _CorrectFormat
    End Function
    Public Function HasMetaData() As Boolean Implements IMetaDataParserBase(Of T).HasMetaData
        Dim code = GetMacroCodeLines()

        ' Only lines that begin with the marker count, ignoring case, so a line with leading
        ' spaces before "'Meta:" is not found.
        For Each line As String In code
            If StringStartsWith(line, _MetaIdentifier) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function HasValidMetaData() As Boolean Implements IMetaDataParserBase(Of T).HasValidMetaData
        Return _HasValidMetaData
    End Function

    Protected Shared Function RemoveMetaIdentifier(valueString As String) As String
        If String.IsNullOrWhiteSpace(valueString) Then
            Return valueString
        End If

        If StringStartsWith(valueString, _MetaIdentifier) Then
            Return RemoveIdentifier(valueString, _MetaIdentifier)
        End If

        Return valueString
    End Function

    Protected Shared Function StringStartsWith(stringToCheck As String, expressionToCheckFor As String) As Boolean
        Return stringToCheck.StartsWith(expressionToCheckFor, StringComparison.OrdinalIgnoreCase)
    End Function

    Protected Shared Function RemoveIdentifier(line As String, identifier As String) As String
        If StringStartsWith(line, identifier) Then
            ' The identifier is used as a regex pattern, and every case-insensitive match is
            ' removed, not only the leading one; "'Meta: {...}" becomes " {...}".
            Return System.Text.RegularExpressions.Regex.Replace(line, identifier, "", RegexOptions.IgnoreCase)
        End If

        Return line
    End Function

    Public Function DoesTriggerDKExists() As Boolean Implements IMetaDataParserBase(Of T).DoesTriggerDKExists
        Dim codeLines() = GetMacroCodeLines()

        ' Only Nothing code gives an empty array; any other code splits into at least one element.
        If codeLines.Length < 1 Then
            Return False
        End If

        Return StringStartsWith(codeLines(0), _TriggerDKIdentifier)
    End Function

    Public Function GetMacroCode() As String Implements IMetaDataParserBase(Of T).GetMacroCode
        Return _MacroCode
    End Function

    Public Function GetMacroCodeLines() As String() Implements IMetaDataParserBase(Of T).GetMacroCodeLines
        If _MacroCode Is Nothing Then
            Return Array.Empty(Of String)
        End If

        ' vbCrLf takes CR and LF together as one break, so no stray CR is left behind.
        ' StringSplitOptions.None keeps empty lines, so "a\r\nb\n" gives {"a", "b", ""} and array
        ' indices line up with source lines.
        Return _MacroCode.Split({vbCrLf, vbLf}, StringSplitOptions.None)
    End Function

    Public Function GetSName() As String Implements IMetaDataParserBase(Of T).GetSName
        Return _SName
    End Function

    Public Function GetFullMetaData() As T Implements IMetaDataParserBase(Of T).GetFullMetaData
        Return _FullMetaData
    End Function

    Public Function GetEmptyMetaData() As T Implements IMetaDataParserBase(Of T).GetEmptyMetaData
        Return GetEmptyMetaDataItem()
    End Function

    Public Function TryGetFullMetaData(ByRef result As T) As Boolean Implements IMetaDataParserBase(Of T).TryGetFullMetaData
        ' The result is assigned even when False is returned, in which case it may be T's default.
        result = _FullMetaData

        Return _HasValidMetaData
    End Function
End Class
