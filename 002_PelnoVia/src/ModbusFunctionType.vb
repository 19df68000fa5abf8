''' <summary>
''' Modbus areas: coils, discrete inputs, and input, holding and extended registers.
''' </summary>
Public Enum ModbusFunctionType
	Coil
	DiscreteInput
	InputRegister
	HoldingRegister
	ExtendedRegister
End Enum
