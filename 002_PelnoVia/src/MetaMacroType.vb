''' <summary>
''' Returned by IMacroMetaDataParser.GetMetaMacroType: templated or custom macro.
''' </summary>
Public Enum MetaMacroType
	Templated
	CustomMacro
End Enum
