''' <summary>
''' Each member carries its operator symbol in VersionOperatorAttribute; NotEqual carries two
''' spellings, "!" and "!=".
''' </summary>
Public Enum VersionCompareOperator
	<VersionOperatorAttribute("=")> Equal
	<VersionOperatorAttribute("!", "!=")> NotEqual
	<VersionOperatorAttribute("<=")> LessOrEqual
	<VersionOperatorAttribute(">=")> GreaterOrEqual
	<VersionOperatorAttribute("<")> Less
	<VersionOperatorAttribute(">")> Greater
End Enum
