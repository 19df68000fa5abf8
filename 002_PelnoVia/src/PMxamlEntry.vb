''' <summary>
''' Extends the base entry with a description and a tag list. The list starts empty, so callers can
''' add tags at once, while the setter may swap in any other list.
''' </summary>
Public Class PMxamlEntry
    Inherits PMEntryBase

    Private _description As String = ""
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Private _tags As List(Of String) = New List(Of String)
    Public Property tags() As List(Of String)
        Get
            Return _tags
        End Get
        Set(ByVal value As List(Of String))
            _tags = value
        End Set
    End Property

End Class
