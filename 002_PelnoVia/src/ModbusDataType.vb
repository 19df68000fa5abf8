''' <summary>
''' Modbus value types, numbered implicitly from 0 in declaration order.
''' </summary>
Public Enum ModbusDataType
	Bool
	UInt16
	Int16
	UInt32
	Int32
	Float
	ASCII
	UInt64
	Int64
End Enum
