''' <summary>
''' Pairs a package name with a version, both empty strings by default, and joins them into one
''' semicolon-separated string.
''' </summary>
Public Class PMdependencyEntry

    Private _package As String = ""
    Public Property package() As String
        Get
            Return _package
        End Get
        Set(ByVal value As String)
            _package = value
        End Set
    End Property

    Private _version As String = ""
    Public Property version() As String
        Get
            Return _version
        End Get
        Set(ByVal value As String)
            _version = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the two values with no escaping, so package "A" and version "2" give "A;2", and two
    ''' empty fields give just ";".
    ''' </summary>
    Public Function GetDependencyFileString() As Object
        Return $"{package};{version}"
    End Function

End Class
