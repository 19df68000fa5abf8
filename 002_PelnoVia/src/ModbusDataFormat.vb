''' <summary>
''' Modbus byte order: the configured default, big-endian or little-endian.
''' </summary>
Public Enum ModbusDataFormat
	ConfigDefault
	BigEndian
	LittleEndian
End Enum
