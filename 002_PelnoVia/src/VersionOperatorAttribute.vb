''' <summary>
''' Tags an enum member with the operator strings that select it.
''' </summary>
Public Class VersionOperatorAttribute
    Inherits Attribute

    Public ReadOnly Operators() As String = {}

    Private Sub New()
    End Sub

    Public Sub New(ParamArray operators() As String)
        Me.Operators = operators
    End Sub

End Class
