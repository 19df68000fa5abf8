' Produces formula code containing a meta line that holds the JSON of a clsFormulaMetaData with
' the config ID. The constructor copies the code lines from the parser and asks it whether a meta
' line exists, whether that line is well formed and where it sits, and whether a trigger DK
' exists. From these answers it fixes the ID, the 1-based target line, and whether the meta line
' replaces that line or is inserted before it. TryGenerateFullFormulaCode later rebuilds the code
' from the parser's lines and writes the current ID into the meta line.
Imports Newtonsoft.Json

Public Class clsFormulaMetaDataGenerator
    Implements IFormulaMetaDataGenerator

    Friend ReadOnly _Parser As IFormulaMetaDataParser
    Friend ReadOnly _MacroCodeLines As New List(Of String)
    ''' <summary>
    ''' Stays 0 when the existing meta line is malformed, since generation is refused in that case.
    ''' </summary>
    Friend ReadOnly _MetaDataCodeLine As Integer
    Friend ReadOnly _MetaDataCodeLineBehaviour As CodeLineBehaviour
    Friend _FormulaConfigID As String = ""
    ''' <summary>
    ''' False only when a meta line exists but is not in the expected format.
    ''' TryGenerateFullFormulaCode then returns False with output set to Nothing.
    ''' </summary>
    Friend _AllowSettingMetaData As Boolean

    Private Const _MetaFormat As String = "'meta: {0}"

    Public Sub New(parser As IFormulaMetaDataParser,
                   Optional existingMetaData As clsFormulaMetaData = Nothing)

        If parser Is Nothing Then Throw New ArgumentNullException
        _Parser = parser

        ' Fails only when the parser returns Nothing for the code lines.
        If Not TrySetCodeLines(parser) Then Throw New ArgumentException("Could not set macro code lines")

        Dim DoesTriggerDKExist As Boolean = parser.DoesTriggerDKExists
        Dim DoesMetaDataExist As Boolean = parser.HasMetaData
        Dim MetaDataCodeLine As Integer = -1
        ' The parser fills MetaDataCodeLine with the line where it found the meta line.
        Dim IsMetaDataInCorrectFormat As Boolean = parser.IsMetaDataInCorrectFormat(MetaDataCodeLine)
        ' A passed existingMetaData always wins over what the parser returns, so its ID is kept.
        ' When both are Nothing, the ID becomes an empty string.
        Dim Output As Func(Of clsFormulaMetaData, clsFormulaMetaData) = Function(meta) If(existingMetaData, meta)

        If DoesMetaDataExist AndAlso
           IsMetaDataInCorrectFormat Then

            _FormulaConfigID = If(Output.Invoke(parser.GetFullMetaData)?.ID, "")
            _MetaDataCodeLine = MetaDataCodeLine
            ' The existing meta line is overwritten in place.
            _MetaDataCodeLineBehaviour = CodeLineBehaviour.Replace
            _AllowSettingMetaData = True
            Return

        ElseIf DoesMetaDataExist AndAlso Not IsMetaDataInCorrectFormat Then

            _FormulaConfigID = If(Output.Invoke(parser.GetEmptyMetaData)?.ID, "")
            _AllowSettingMetaData = False
            Return

        Else

            _FormulaConfigID = If(Output.Invoke(parser.GetEmptyMetaData)?.ID, "")
            _AllowSettingMetaData = True
            _MetaDataCodeLine = If(DoesTriggerDKExist, 2, 1)
            _MetaDataCodeLineBehaviour = CodeLineBehaviour.Add

        End If

    End Sub

    Private Function TrySetCodeLines(parser As IFormulaMetaDataParser) As Boolean
        Dim lines As String() = parser?.GetMacroCodeLines()
        If lines Is Nothing Then Return False
        _MacroCodeLines.AddRange(lines)
        Return True
    End Function

    Public Sub UpdateFormulaConfigID(id As String) Implements IFormulaMetaDataGenerator.UpdateFormulaConfigID
        _FormulaConfigID = id
    End Sub

    Public Function GenerateFormulaMetaDataString() As String Implements IFormulaMetaDataGenerator.GenerateFormulaMetaDataString
        Dim JsonText As String = JsonConvert.SerializeObject(GenerateFormulaMetaData)
        If String.IsNullOrWhiteSpace(JsonText) Then Return Nothing
        Return String.Format(_MetaFormat, JsonText)
    End Function

    Public Function GenerateFormulaMetaData() As clsFormulaMetaData Implements IFormulaMetaDataGenerator.GenerateFormulaMetaData
        Return New clsFormulaMetaData With {
            .ID = _FormulaConfigID
        }
    End Function

    Public Function TryGenerateFullFormulaCode(ByRef output As String) As Boolean Implements IFormulaMetaDataGenerator.TryGenerateFullFormulaCode
        output = Nothing

        If Not _AllowSettingMetaData Then Return False

        Dim result As New Text.StringBuilder
        ' Converts the 1-based line number to a 0-based index.
        Dim metaCodeLineIndex As Integer = _MetaDataCodeLine - 1
        Dim macroCodeLines As String() = _Parser.GetMacroCodeLines
        Dim metaDataCodeline As String = GenerateFormulaMetaDataString()

        ' The meta line is written only inside this loop, so it appears only when the index lies
        ' within the existing lines.
        For I = 0 To macroCodeLines.Length - 1

            If I = metaCodeLineIndex Then
                result.AppendLine(metaDataCodeline)
                ' Add keeps the original line after the meta line, while Replace drops the
                ' original, so an old meta line followed by "x" becomes the new meta line followed
                ' by "x".
                If _MetaDataCodeLineBehaviour = CodeLineBehaviour.Add Then result.AppendLine(macroCodeLines(I))
            Else
                result.AppendLine(macroCodeLines(I))
            End If
        Next

        ' The split code ends without a line break, so the last AppendLine's break is taken off again.
        If result.Length > 0 Then result.Length -= Environment.NewLine.Length
        output = result.ToString
        Return True
    End Function

End Class
