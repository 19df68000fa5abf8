Public Interface IDevOpsChangeable
    Function GetIdentifier() As String

    ''' <summary>
    ''' ParamArray accepts zero or more parts. How they combine is up to the implementer.
    ''' </summary>
    Sub SetIdentifier(ParamArray identifierValues() As String)

    Function GetDevOpsSaveType() As DevOpsSaveType

End Interface
