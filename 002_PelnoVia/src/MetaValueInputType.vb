''' <summary>
''' Source of an input replacement: a datakonfig, which is the default, or a fixed value.
''' </summary>
Public Enum MetaValueInputType
	DataKonfig
	FixValue
End Enum
