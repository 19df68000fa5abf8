Imports System.Globalization
Imports System.Threading

Namespace Interfaces.Services

    ''' <summary>
    ''' Culture of the viewer. A class, not an interface: VB interfaces cannot hold the Shared member
    ''' that 005's ViewerControl calls as ILocalisationService.SetThreadCulture.
    ''' </summary>
    Public NotInheritable Class ILocalisationService

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Sets culture and UI culture of the calling thread. Nothing leaves both as they are.
        ''' </summary>
        Public Shared Sub SetThreadCulture(culture As CultureInfo)
            If culture Is Nothing Then Return
            Thread.CurrentThread.CurrentCulture = culture
            Thread.CurrentThread.CurrentUICulture = culture
        End Sub

    End Class

End Namespace
