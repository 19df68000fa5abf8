''' <summary>
''' Untyped parser contract: parse, check trigger and metadata presence, check format (reporting a
''' line by reference) and validity, and read name and code.
''' </summary>
Public Interface IMetaDataParserBase

    Sub ParseData()

    Function DoesTriggerDKExists() As Boolean

    Function HasMetaData() As Boolean

    Function IsMetaDataInCorrectFormat(ByRef foundInLine As Integer) As Boolean

    Function HasValidMetaData() As Boolean

    Function GetSName() As String

    Function GetMacroCode() As String

    Function GetMacroCodeLines() As String()

End Interface
