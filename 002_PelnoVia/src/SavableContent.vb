''' <summary>
''' Kinds of savable content; Unspecified is explicitly 0, and later members count up from 1.
''' </summary>
Public Enum SavableContent
	Unspecified = 0
	DK
	CommonMacroCode
	MacroEditorConfiguration
	MacroTemplate
	Macro
	Rule
	Formula
	XamlSchema
	HtmlSchema
	Image
	User
	IO_APIClasses
	IO_APIMethods
	IO_KNX
	IO_ModBusMaster
	IO_TAInput
	IO_TAOutput
	UDP_Input
End Enum
