''' <summary>
''' Diagram chart kinds; Unset, value zero, is the default DiagramType.
''' </summary>
Public Enum DiagramType
    Unset
    Line
    Bar
    Pie
    Point
End Enum
