''' <summary>
''' Groups for macro toolbox helpers, numbered implicitly from 0 in declaration order.
''' </summary>
Public Enum MacroToolboxHelperCategory
	Datakonfig
	Exports
	UDP
	Logging
	Solar
	LoadProfiles
	TriggerDKs
	MacroName
End Enum
