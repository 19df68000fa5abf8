''' <summary>
''' Mouse interaction states; None is first, so it is the default zero value.
''' </summary>
Public Enum MouseHandlingMode
	None
	Panning
	Zooming
	DragZooming
End Enum
