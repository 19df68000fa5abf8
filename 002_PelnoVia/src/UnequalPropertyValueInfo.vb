' Bundles a type with a list of PropertyInfo objects for it. Both are fixed at construction,
' though the list itself can still be changed.
Imports System.Reflection

Public Structure UnequalPropertyValueInfo

    Public ReadOnly Property ItemType As Type
    Public ReadOnly Property UnequalProperties As List(Of PropertyInfo)

    Public Sub New(itemType As Type, unequalProperties As List(Of PropertyInfo))

        Me.ItemType = itemType
        Me.UnequalProperties = unequalProperties


    End Sub

End Structure
