''' <summary>
''' Outcomes of a password request; Unknown is the default zero value.
''' </summary>
Public Enum PasswordRequestResult
	Unknown
	ValidAnswer
	InvalidPassword
	Cancelled
End Enum
