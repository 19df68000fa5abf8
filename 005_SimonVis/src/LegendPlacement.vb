''' <summary>
''' Sides on which a legend can be placed: Left or Right.
''' </summary>
Public Enum LegendPlacement
    Left
    Right
End Enum
