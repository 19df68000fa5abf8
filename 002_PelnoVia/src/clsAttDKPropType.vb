''' <summary>
''' Attribute for fields and properties that stores an enumDKProperties value and an SQL field name,
''' which CallerMemberName fills when the caller gives none.
''' </summary>
<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)> Public Class clsAttDKPropType
    Inherits Attribute

    Public _MyType As clsDataKonfig.enumDKProperties
    Public _SQLName As String = ""
    Public Sub New(prop As clsDataKonfig.enumDKProperties, <Runtime.CompilerServices.CallerMemberName>
                   Optional SQLFieldName As String = "")

        _MyType = prop
        _SQLName = SQLFieldName
    End Sub



End Class
