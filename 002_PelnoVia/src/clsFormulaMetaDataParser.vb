' Specialises clsMetaDataParserBase for formulas. The base receives the formula's sName and formel
' text, and this class supplies the hooks that find the meta line, turn its JSON into a
' clsFormulaMetaData, and create an empty one. The meta line is looked for only in the first code
' line.
Imports Newtonsoft.Json

Public Class clsFormulaMetaDataParser
    Inherits clsMetaDataParserBase(Of clsFormulaMetaData)
    Implements IFormulaMetaDataParser

    Public Sub New(formula As clsFormel,
                   Optional parseData As Boolean = True)
        ' formula must not be Nothing. Passing parseData False defers parsing until ParseData is
        ' called.
        MyBase.New(formula.sName, formula.formel)

        If parseData Then Me.ParseData()

    End Sub

    Public Function ParseMetaCodeToMetaData(metastring As String) As clsFormulaMetaData Implements IFormulaMetaDataParser.ParseMetaCodeToMetaData
        If String.IsNullOrWhiteSpace(metastring) Then Return Nothing
        ' Invalid JSON raises a Newtonsoft exception, which is not caught here.
        Return JsonConvert.DeserializeObject(Of clsFormulaMetaData)(metastring)
    End Function

    Protected Overrides Function ParseMetaStringToMetaData(metastring As String) As clsFormulaMetaData
        Return ParseMetaCodeToMetaData(metastring)
    End Function

    Protected Overrides Function GetEmptyMetaDataItem() As clsFormulaMetaData
        Return New clsFormulaMetaData
    End Function

    Protected Friend Overrides Function TryGetMetaString(macrocode As String,
                                                         ByRef metaDataString As String,
                                                         ByRef metaDataFoundInLine As Integer) As Boolean
        metaDataString = Nothing
        metaDataFoundInLine = -1

        If String.IsNullOrWhiteSpace(macrocode) Then Return False

        ' The lines come from GetMacroCodeLines, not from macrocode, which is only checked for
        ' being blank.
        Dim Lines As String() = GetMacroCodeLines()
        If Lines.Length < 1 Then Return False

        Dim meta As String = Nothing
        Dim line As String = Lines.First
        Dim lineNumber As Integer = -1

        If StringStartsWith(line, _MetaIdentifier) Then
            meta = line
            lineNumber = 1
        End If

        If meta Is Nothing Then Return False

        metaDataString = meta
        metaDataFoundInLine = lineNumber
        Return True
    End Function

End Class
