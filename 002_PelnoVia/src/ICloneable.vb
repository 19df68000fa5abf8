''' <summary>
''' Typed cloning: adds DeepClone returning T on top of System.ICloneable.
''' </summary>
Public Interface ICloneable(Of T)
    Inherits System.ICloneable

    Function DeepClone() As T
End Interface
