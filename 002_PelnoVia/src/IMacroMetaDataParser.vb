''' <summary>
''' Parses macro metadata into clsMacroMetaData and exposes its string-keyed replacements, its
''' MetaMacroType, its trigger datakonfig names and its template.
''' </summary>
Public Interface IMacroMetaDataParser
    Inherits IMetaDataParserBase(Of clsMacroMetaData)

    Function ParseMetaCodeToMetaData(metastring As String) As clsMacroMetaData

    Function GetReplaces() As Dictionary(Of String, clsMacroReplacesMetaData)

    Function GetMetaMacroType() As MetaMacroType

    Function GetMacroTriggerDKs() As List(Of String)

    Function GetMacroTemplate() As String

End Interface
