''' <summary>
''' Include kind: regular, which is 0 and the default, or button, which is 1.
''' </summary>
Public Enum IncludeType
    RegularInclude = 0
    ButtonInclude = 1
End Enum
