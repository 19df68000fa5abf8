''' <summary>
''' Parses macro template metadata into clsMacroTemplateMetaData and exposes its input and output
''' datakonfig descriptions as lists.
''' </summary>
Public Interface IMacroTemplateMetaDataParser
    Inherits IMetaDataParserBase(Of clsMacroTemplateMetaData)

    Function ParseMetaCodeToMetaData(metastring As String) As clsMacroTemplateMetaData

    Function GetInputDKs() As List(Of clsIODKMetaData)

    Function GetOutputDKs() As List(Of clsIODKMetaData)

End Interface
