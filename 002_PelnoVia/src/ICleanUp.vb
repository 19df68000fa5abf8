''' <summary>
''' Contract for objects offering a parameterless CleanUp routine for callers to invoke.
''' </summary>
Public Interface ICleanUp
    Sub CleanUp()

End Interface
