Public Interface IDevOpsChangeable
    Function GetIdentifier() As String

    ''' <summary>
    ''' ParamArray accepts zero or more parts. How they combine is up to the implementer.
    ''' </summary>
    Sub SetIdentifier(ParamArray identifierValues() As String)

    Function GetDevOpsSaveType() As DevOpsSaveType

End Interface

''' <summary>
''' The typed form: a DevOps-changeable item that also compares itself shallowly with another of its type.
''' </summary>
Public Interface IDevOpsChangeable(Of T)
    Inherits IDevOpsChangeable, IShallowEquatable(Of T)
End Interface
