''' <summary>
''' Export target: None, which is the 0 default, Festplatte or Email.
''' </summary>
Public Enum enumExportTyp
    None
    Festplatte
    Email
End Enum
