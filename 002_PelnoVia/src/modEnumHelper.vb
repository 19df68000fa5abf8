''' <summary>
''' Lists every member of an enum type with its GetEnumDescription text, or an empty sequence for a
''' non-enum type. The Select is deferred and runs again on each enumeration.
''' </summary>
Public Module modEnumHelper

    Public Function GetAllValuesAndDescriptions(ByVal type As Type) As IEnumerable(Of EnumValueDescription)
        If Not type.IsEnum Then Return System.Linq.Enumerable.Empty(Of EnumValueDescription)
        Return [Enum].GetValues(type).OfType(Of [Enum]).[Select](Function(e As [Enum]) New EnumValueDescription With {.EnumValue = e, .EnumDescription = e.GetEnumDescription})
    End Function

End Module

Public Class EnumValueDescription

    Public Property EnumValue As Object
    Public Property EnumDescription As String

End Class
