''' <summary>
''' Fixed zoom presets: half, none, twofold and fourfold, numbered from 0.
''' </summary>
Public Enum ZoomControlFixedValue
	HalfZoom
	NoZoom
	TwoTimes
	FourTimes
End Enum
