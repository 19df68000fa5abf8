Imports SiMon_CommonControls.WPF.Interfaces.Services

Namespace Services

    ''' <summary>
    ''' Runs the action through the dispatcher of the WPF application, waiting until it is done;
    ''' directly when called on that thread or when there is no application.
    ''' </summary>
    Public Class DefaultDispatcherService
        Implements IDispatcherService

        Public Sub Invoke(action As Action) Implements IDispatcherService.Invoke
            Dim dispatcher = Application.Current?.Dispatcher
            If dispatcher Is Nothing OrElse dispatcher.CheckAccess() Then
                action()
            Else
                dispatcher.Invoke(action)
            End If
        End Sub

    End Class

End Namespace
