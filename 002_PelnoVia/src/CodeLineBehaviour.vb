''' <summary>
''' What a meta-data generator does with the code lines that follow the meta-data block: keep them (Add) or drop them (Replace).
''' </summary>
Public Enum CodeLineBehaviour
    Add
    Replace
End Enum
