''' <summary>
''' Carries no data, so the one shared Default instance serves wherever one is needed.
''' </summary>
Public Class SameTypeError

    Public Shared [Default] As New SameTypeError

    Public Sub New()

    End Sub

End Class
