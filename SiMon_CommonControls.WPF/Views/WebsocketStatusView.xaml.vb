Imports CommunityToolkit.Mvvm.Messaging
Imports System.ComponentModel
Imports PelnoVia
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_CommonControls.WPF.Messages
Imports SiMon_CommonControls.WPF.ViewModels

Namespace Views

    ''' <summary>
    ''' Shows the websocket's connection state as a coloured dot. A click raises ShowMoreInformation;
    ''' when the connection is lost or comes back, a ToastMessage says so through the messenger.
    ''' </summary>
    Partial Public Class WebsocketStatusView

        Public Event ShowMoreInformation As EventHandler

        Private ReadOnly _ViewModel As WebsocketStatusViewModel
        Private ReadOnly _Messenger As IMessenger

        Public Sub New(viewModel As WebsocketStatusViewModel, messenger As IMessenger)
            InitializeComponent()

            _ViewModel = viewModel
            _Messenger = messenger
            DataContext = viewModel
            AddHandler _ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
        End Sub

        Private Sub WebsocketStatusView_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
            RaiseEvent ShowMoreInformation(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The socket raises its events on its own thread, so the toast is sent from the UI thread.
        ''' </summary>
        Private Sub ViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName <> NameOf(WebsocketStatusViewModel.IsConnected) Then Return

            Dim state = If(_ViewModel.IsConnected, enumConnectionInformation.wsConnInfo_connected, enumConnectionInformation.wsConnInfo_disconnected)
            Dim text = state.GetEnumDescription()
            Dispatcher.BeginInvoke(Sub()
                                       Try
                                           _Messenger?.Send(New ToastMessage(text))
                                       Catch ex As Exception
                                           LogError(ex)
                                       End Try
                                   End Sub)
        End Sub

        ''' <summary>
        ''' Detaches from the view model and lets the view model detach from the socket.
        ''' </summary>
        Public Sub CleanUp()
            RemoveHandler _ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
            _ViewModel.CleanUp()
            DataContext = Nothing
        End Sub

    End Class

End Namespace
