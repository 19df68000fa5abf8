''' <summary>
''' Sizing mode: Auto, the default at 0, or Fixed.
''' </summary>
Public Enum SizeType
	Auto
	Fixed
End Enum
