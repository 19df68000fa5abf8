''' <summary>
''' Database backend kind; unknown is 0 and therefore the default value.
''' </summary>
Public Enum enumDBType
	unknown
	firebird
	sqlserver
	file
	memory
End Enum
