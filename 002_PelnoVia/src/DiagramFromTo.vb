''' <summary>
''' Names the two ends of a diagram range; To is bracketed because it is a language keyword.
''' </summary>
Public Enum DiagramFromTo
    From
    [To]
End Enum
