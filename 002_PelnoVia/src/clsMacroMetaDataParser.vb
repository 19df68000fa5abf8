Imports Newtonsoft.Json

Public Class clsMacroMetaDataParser
    Inherits clsMetaDataParserBase(Of clsMacroMetaData)
    Implements IMacroMetaDataParser

    ''' <summary>
    ''' Passing False skips parsing here and leaves the call to ParseData to the caller.
    ''' </summary>
    Public Sub New(macroSName As String, macrocode As String, Optional parseData As Boolean = True)
        MyBase.New(macroSName, macrocode)
        If parseData Then
            Me.ParseData()
        End If
    End Sub
    ''' <summary>
    ''' A null macro gives null name and code, so ParseData returns early and no metadata is set.
    ''' </summary>
    Public Sub New(macro As clsMacro, Optional parseData As Boolean = True)
        MyBase.New(macro?.sName, macro?.MacroText)
        If parseData Then
            Me.ParseData()
        End If
    End Sub

    ''' <summary>
    ''' Only the first stored line is examined. It counts only when it starts with the meta
    ''' identifier, and then the whole line, prefix included, is handed back with a one-based line
    ''' number.
    ''' </summary>
    Protected Friend Overrides Function TryGetMetaString(macrocode As String, ByRef metaDataString As String, ByRef metaDataFoundInLine As Integer) As Boolean
        metaDataString = Nothing
        ' The out values are reset first, so every False return leaves Nothing and -1 behind.
        metaDataFoundInLine = -1

        ' The parameter is only checked for blank; the lines themselves come from the stored macro
        ' code.
        If String.IsNullOrWhiteSpace(macrocode) Then
            Return False
        End If

        Dim codeLines As String() = GetMacroCodeLines()

        If codeLines.Length < 1 Then
            Return False
        End If

        Dim myMetaLine As String = Nothing
        Dim firstLine As String = codeLines(0)
        Dim foundInLine As Integer = -1

        If StringStartsWith(firstLine, _MetaIdentifier) Then
            myMetaLine = firstLine
            foundInLine = 1
        End If

        If myMetaLine Is Nothing Then
            Return False
        End If

        metaDataString = myMetaLine
        metaDataFoundInLine = foundInLine

        Return True
    End Function

    Protected Overrides Function ParseMetaStringToMetaData(metastring As String) As clsMacroMetaData
        Return ParseMetaCodeToMetaData(metastring)
    End Function

    ''' <summary>
    ''' The protected override delegates to this public method, so callers can parse a meta string
    ''' without a stored macro.
    ''' </summary>
    Public Function ParseMetaCodeToMetaData(metastring As String) As clsMacroMetaData Implements IMacroMetaDataParser.ParseMetaCodeToMetaData
        If String.IsNullOrWhiteSpace(metastring) Then
            Return Nothing
        End If

        ' Json.NET throws on malformed JSON rather than returning Nothing, and the JSON literal
        ' null yields Nothing. Callers must handle both a missing result and an exception.
        Return JsonConvert.DeserializeObject(Of clsMacroMetaData)(metastring)
    End Function

    ''' <summary>
    ''' Without valid metadata these getters return defaults: an empty dictionary, Templated, an
    ''' empty list or Nothing. With valid metadata they return the metadata's own collections, not
    ''' copies.
    ''' </summary>
    Public Function GetReplaces() As Dictionary(Of String, clsMacroReplacesMetaData) Implements IMacroMetaDataParser.GetReplaces
        ' Both the validity flag and a non-null metadata object are required, so a flag left set
        ' without metadata still falls back to the default.
        If _HasValidMetaData AndAlso _FullMetaData IsNot Nothing Then
            Return _FullMetaData.Replaces
        Else
            Return New Dictionary(Of String, clsMacroReplacesMetaData)
        End If
    End Function

    Public Function GetMetaMacroType() As MetaMacroType Implements IMacroMetaDataParser.GetMetaMacroType
        If _HasValidMetaData AndAlso _FullMetaData IsNot Nothing Then
            Return _FullMetaData.MetaMacroType
        Else
            ' Missing or invalid metadata is treated as a templated macro.
            Return MetaMacroType.Templated
        End If
    End Function

    Public Function GetMacroTriggerDKs() As List(Of String) Implements IMacroMetaDataParser.GetMacroTriggerDKs
        If _HasValidMetaData AndAlso _FullMetaData IsNot Nothing Then
            Return _FullMetaData.MacroTriggerDKs
        Else
            ' Each fallback call returns a new list, so a caller that adds to it changes nothing
            ' shared.
            Return New List(Of String)
        End If
    End Function

    Public Function GetMacroTemplate() As String Implements IMacroMetaDataParser.GetMacroTemplate
        If _HasValidMetaData AndAlso _FullMetaData IsNot Nothing Then
            Return _FullMetaData.MacroTemplate
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Unlike the template parser, this empty item carries no name, and every property keeps its
    ''' class default.
    ''' </summary>
    Protected Overrides Function GetEmptyMetaDataItem() As clsMacroMetaData
        Return New clsMacroMetaData()
    End Function
End Class
