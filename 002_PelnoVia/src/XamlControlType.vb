''' <summary>
''' Control kinds, declared alphabetically; implicit values shift if a member is inserted.
''' </summary>
Public Enum XamlControlType
    Browser
    Button
	ComboBox
	Container
	Control
	Dashboard
	Diagram
    Diagram2
    Export
    Image
    Include
    JogButton
    Label
    List
    Text
    Toggle
    UDPList
    ValueList
    ZoomBox
End Enum
