''' <summary>
''' Base theme choice; Dark is 0, so it is the default.
''' </summary>
Public Enum ThemeBase
    Dark
    Light
End Enum
