Imports Newtonsoft.Json

Public Class clsMacroTemplateMetaDataParser
    Inherits clsMetaDataParserBase(Of clsMacroTemplateMetaData)
    Implements IMacroTemplateMetaDataParser
    Private _FullMacroTemplateMetaData As clsMacroTemplateMetaData
    ''' <summary>
    ''' Passing False skips parsing here and leaves the call to ParseData to the caller.
    ''' </summary>
    Public Sub New(templateSName As String, templateCode As String, Optional parseData As Boolean = True)
        MyBase.New(templateSName, templateCode)
        If parseData Then
            Me.ParseData()
        End If
    End Sub
    Public Sub New(template As clsMacroVorlage, Optional parseData As Boolean = True)
        ' Null-conditional access lets a missing template reach the base as a null name and null
        ' code instead of throwing.
        MyBase.New(template?.sName, template?.MacroText)
        If parseData Then
            Me.ParseData()
        End If
    End Sub

    ''' <summary>
    ''' Two layouts are accepted: the meta line first, or a TriggerDK line first with the meta line
    ''' directly after it. Any other arrangement returns False, with Nothing and -1 in the out
    ''' values.
    ''' </summary>
    Protected Friend Overrides Function TryGetMetaString(macrocode As String, ByRef metaDataString As String, ByRef metaDataFoundInLine As Integer) As Boolean
        metaDataString = Nothing
        metaDataFoundInLine = -1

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
            ' A meta line followed by a TriggerDK line is rejected, because the order must be
            ' TriggerDK first, then meta. The format then counts as incorrect.
            If codeLines.Length > 1 AndAlso StringStartsWith(codeLines(1), _TriggerDKIdentifier) Then
                Return False
            End If
        ElseIf StringStartsWith(firstLine, _TriggerDKIdentifier) Then
            ' A TriggerDK line with no second line leaves myMetaLine as Nothing, so the method
            ' returns False.
            If codeLines.Length > 1 Then
                Dim secondLine As String = codeLines(1)
                If StringStartsWith(secondLine, _MetaIdentifier) Then
                    ' Line numbers are one-based, so the second array element reports 2.
                    foundInLine = 2
                    myMetaLine = secondLine
                End If
            End If
        End If

        If myMetaLine Is Nothing Then
            Return False
        End If

        metaDataString = myMetaLine
        metaDataFoundInLine = foundInLine

        Return True
    End Function

    Protected Overrides Function ParseMetaStringToMetaData(metastring As String) As clsMacroTemplateMetaData
        Return ParseMetaCodeToMetaData(metastring)
    End Function

    ''' <summary>
    ''' Blank input gives Nothing, and malformed JSON makes Json.NET throw instead of returning a
    ''' value.
    ''' </summary>
    Public Function ParseMetaCodeToMetaData(metastring As String) As clsMacroTemplateMetaData Implements IMacroTemplateMetaDataParser.ParseMetaCodeToMetaData
        If String.IsNullOrWhiteSpace(metastring) Then
            Return Nothing
        End If

        Return JsonConvert.DeserializeObject(Of clsMacroTemplateMetaData)(metastring)
    End Function

    ''' <summary>
    ''' Shadows hides the base members only for calls typed as this class. Calls made through the
    ''' base type reach the base versions.
    ''' </summary>
    Public Shadows Function GetFullMetaData() As clsMacroTemplateMetaData Implements IMacroTemplateMetaDataParser.GetFullMetaData
        ' The stored metadata is returned whether or not it was judged valid, so it may be Nothing
        ' or the result of a rejected parse.
        Return _FullMetaData
    End Function
    ''' <summary>
    ''' New metadata takes the template name as both SName and Header.
    ''' </summary>
    Public Shadows Function GetEmptyMetaData() As clsMacroTemplateMetaData Implements IMacroTemplateMetaDataParser.GetEmptyMetaData
        ' If the template name is Nothing, both SName and Header are Nothing.
        Dim Name As String = GetSName()
        Return New clsMacroTemplateMetaData() With {
            .SName = Name,
            .Header = Name
            }
    End Function

    Public Shadows Function TryGetFullMetaData(ByRef result As clsMacroTemplateMetaData) As Boolean Implements IMacroTemplateMetaDataParser.TryGetFullMetaData
        ' result is filled even on failure. Only the returned Boolean says whether that metadata
        ' is valid.
        result = GetFullMetaData()

        Return _HasValidMetaData
    End Function

    Public Function GetInputDKs() As List(Of clsIODKMetaData) Implements IMacroTemplateMetaDataParser.GetInputDKs
        ' The validity flag and the non-null check together decide between the parsed list and the
        ' fallback.
        If _HasValidMetaData AndAlso _FullMetaData IsNot Nothing Then
            Return _FullMetaData.InputDK
        Else
            ' A fresh empty list is built on each call, so the fallback never shares a list
            ' between callers.
            Return Enumerable.Empty(Of clsIODKMetaData).ToList
        End If
    End Function

    Public Function GetOutputDKs() As List(Of clsIODKMetaData) Implements IMacroTemplateMetaDataParser.GetOutputDKs
        If _HasValidMetaData AndAlso _FullMetaData IsNot Nothing Then
            Return _FullMetaData.OutputDK
        Else
            Return Enumerable.Empty(Of clsIODKMetaData).ToList
        End If
    End Function

    ''' <summary>
    ''' This makes the base GetEmptyMetaData return the same named metadata.
    ''' </summary>
    Protected Overrides Function GetEmptyMetaDataItem() As clsMacroTemplateMetaData
        Return GetEmptyMetaData()
    End Function
End Class
