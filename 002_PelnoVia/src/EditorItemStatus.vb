''' <summary>
''' Interaction state of an editor item; Idle, at 0, is the default.
''' </summary>
Public Enum EditorItemStatus
    Idle = 0
    Hovered = 1
    Selected = 2
End Enum
