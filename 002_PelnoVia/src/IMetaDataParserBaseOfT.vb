''' <summary>
''' Adds typed results: full metadata, an empty instance, and a Try form.
''' </summary>
Public Interface IMetaDataParserBase(Of T)
    Inherits IMetaDataParserBase

    Function GetFullMetaData() As T

    Function GetEmptyMetaData() As T

    Function TryGetFullMetaData(ByRef result As T) As Boolean

End Interface
