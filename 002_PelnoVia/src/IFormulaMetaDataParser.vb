''' <summary>
''' Parses formula metadata text into clsFormulaMetaData on top of the typed parser base.
''' </summary>
Public Interface IFormulaMetaDataParser
    Inherits IMetaDataParserBase(Of clsFormulaMetaData)

    Function ParseMetaCodeToMetaData(metastring As String) As clsFormulaMetaData

End Interface
