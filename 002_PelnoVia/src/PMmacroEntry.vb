''' <summary>
''' Adds nothing to PMEntryBase; only its type sets these entries apart.
''' </summary>
Public Class PMmacroEntry
    Inherits PMEntryBase

End Class
