''' <summary>
''' Direction of an IO element; Undefined, at 0, is the default.
''' </summary>
Public Enum IOElementType
    Undefined = 0
    Input = 1
    Output = 2
End Enum
