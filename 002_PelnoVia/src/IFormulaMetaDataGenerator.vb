' Formula counterpart of the macro generator: set the config ID, then get the metadata object,
' string or full code.
Imports OneOf

Public Interface IFormulaMetaDataGenerator

    Sub UpdateFormulaConfigID(id As String)

    Function GenerateFormulaMetaDataString() As String

    Function GenerateFormulaMetaData() As clsFormulaMetaData

    Function TryGenerateFullFormulaCode(ByRef output As String) As Boolean
End Interface
