Imports System.Globalization

Namespace ViewModels

    ''' <summary>
    ''' The UI culture the viewer was started with, e.g. "de-DE".
    ''' </summary>
    Public Class CurrentCultureViewModel

        Public ReadOnly Property CultureName As String = CultureInfo.CurrentUICulture.Name

    End Class

End Namespace
