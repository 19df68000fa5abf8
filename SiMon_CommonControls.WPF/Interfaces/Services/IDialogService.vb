Imports CommunityToolkit.Mvvm.Messaging

Namespace Interfaces.Services

    ''' <summary>
    ''' Dialogs and the messenger of the application that hosts the viewer.
    ''' </summary>
    Public Interface IDialogService

        ''' <summary>
        ''' The messenger that carries ToastMessage and BusyMessage to the host.
        ''' </summary>
        Function GetMessenger() As IMessenger

        ''' <summary>
        ''' Asks for user name and password; Item1 is the user name, Item2 the password (empty or
        ''' Nothing when the user cancels).
        ''' </summary>
        Function SendLoginRequest(title As String, message As String) As Task(Of (UserName As String, Password As String))

        ''' <summary>
        ''' Asks for a numpad code; showInput shows the digits while typing. Nothing when cancelled.
        ''' </summary>
        Function SendNumpadPasswordRequest(showInput As Boolean) As Task(Of String)

    End Interface

End Namespace
