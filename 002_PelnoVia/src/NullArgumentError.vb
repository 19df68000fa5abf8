''' <summary>
''' Stores one argument name, given as any object, in a read-only property.
''' </summary>
Public Class NullArgumentError

    Public ReadOnly Property ArgumentName As Object

    Public Sub New(argumentName As Object)
        Me.ArgumentName = argumentName
    End Sub

End Class
