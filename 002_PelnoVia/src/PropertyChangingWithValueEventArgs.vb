''' <summary>
''' Property-changing event data that also carries the property's value before the change, set once
''' at construction.
''' </summary>
Public Class PropertyChangingWithValueEventArgs
    Inherits System.ComponentModel.PropertyChangingEventArgs

    Public ReadOnly Property ValueAboutToBeChanged As Object

    Public Sub New(propertyName As String, valueAboutToBeChanged As Object)
        MyBase.New(propertyName)
        Me._ValueAboutToBeChanged = valueAboutToBeChanged
    End Sub


End Class
