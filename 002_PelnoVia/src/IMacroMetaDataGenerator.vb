''' <summary>
''' Generates metadata for both macro templates and macros from a config ID and a set of input
''' replacements. Each replacement is keyed by an input identifier and carries a value, a datakonfig
''' type, and a MetaValueInputType that defaults to DataKonfig. Each result comes as an object or a
''' string, or as full code through a Try method with ByRef output.
''' </summary>
Public Interface IMacroMetaDataGenerator

    Sub UpdateMacroConfigID(id As String)

    Function AddOrUpdateInputReplacement(inputIdentifier As String, replacementValue As String,
                                         dataType As clsDataKonfig.DataKonfigTyp,
                                         Optional replacementType As MetaValueInputType = MetaValueInputType.DataKonfig) As Boolean

    Function GenerateMacroTemplateMetaDataString() As String

    Function GenerateMacroTemplateMetaData() As clsMacroTemplateMetaData

    Function TryGenerateFullMacroTemplateCode(ByRef output As String) As Boolean

    Function GenerateMacroMetaDataString() As String

    Function GenerateMacroMetaData() As clsMacroMetaData

    Function TryGenerateFullMacroCode(ByRef output As String) As Boolean
End Interface
