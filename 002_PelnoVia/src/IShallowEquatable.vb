Imports OneOf

''' <summary>
''' All conform classes should have a <code>ShallowEquals(other As T)</code> method returning only <code>OneOf.True</code>, if all properties are equal and <code>UnequalPropertyValueInfo</code> instance otherwise. <br/>
''' So the <code>info</code> if some item differs, but not what is different.
''' </summary>
Public Interface IShallowEquatable(Of T)
    ''' <summary>
    ''' Returning OneOf makes callers handle both the equal True case and the unequal-info case.
    ''' </summary>
    Function ShallowEquals(other As T) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo)
End Interface
