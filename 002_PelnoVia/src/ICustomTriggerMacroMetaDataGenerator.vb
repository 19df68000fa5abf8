''' <summary>
''' Builds metadata for a custom trigger macro. Callers set the config ID, the trigger, and the
''' value source and target datakonfigs, each by name or as a clsDataKonfig object. The generator
''' then yields metadata as an object or a string, or full code through a Try method that returns
''' success and writes the code by reference.
''' </summary>
Public Interface ICustomTriggerMacroMetaDataGenerator
    Sub UpdateMacroConfigID(id As String)

    Sub SetTrigger(dksname As String)
    Sub SetTrigger(dk As clsDataKonfig)

    Sub SetValueTargetDataKonfig(dksname As String)
    Sub SetValueTargetDataKonfig(dk As clsDataKonfig)

    Sub SetValueSourceDataKonfig(dksname As String, Optional isTrigger As Boolean = True)
    Sub SetValueSourceDataKonfig(dk As clsDataKonfig, Optional isTrigger As Boolean = True)

    Function GenerateMacroMetaDataString() As String
    Function GenerateMacroMetaData() As clsMacroMetaData

    Function TryGenerateFullMacroCode(ByRef output As String) As Boolean
End Interface
