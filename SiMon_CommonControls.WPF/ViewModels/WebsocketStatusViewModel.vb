Imports CommunityToolkit.Mvvm.ComponentModel
Imports PelnoVia
Imports Simon_MobileAppWebsocketVBHandler

Namespace ViewModels

    ''' <summary>
    ''' Connection state of one websocket, kept current from the socket's events until CleanUp.
    ''' The events may come from any thread; WPF bindings take the property changes from there.
    ''' </summary>
    Public Class WebsocketStatusViewModel
        Inherits ObservableObject

        ''' <summary>
        ''' Kept so CleanUp can detach from the same socket it attached to.
        ''' </summary>
        Private ReadOnly _Socket As IWebsocket

        Public Sub New(socket As IWebsocket)
            _Socket = socket
            ' Both start values are written to the fields, not the properties, so construction
            ' raises no change notification.
            _ConnectionInformation = socket.ConnectionInformationEnumValue
            _IsConnected = socket.ConnectionUsable
            AddHandler _Socket.ConnectionInformationAsEnumChanged, AddressOf Socket_ConnectionInformationAsEnumChanged
            AddHandler _Socket.ConnectionStateChanged, AddressOf Socket_ConnectionStateChanged
        End Sub

        Private _ConnectionInformation As enumConnectionInformation
        Public Property ConnectionInformation As enumConnectionInformation
            Get
                Return _ConnectionInformation
            End Get
            Private Set(value As enumConnectionInformation)
                ' SetProperty returns True only when the value differs; ConnectionDescription is
                ' then announced as well, because it is computed from this field and has no setter
                ' to notify for it.
                If SetProperty(_ConnectionInformation, value) Then OnPropertyChanged(NameOf(ConnectionDescription))
            End Set
        End Property

        ''' <summary>
        ''' Readable text of ConnectionInformation, e.g. "Connected locally".
        ''' </summary>
        Public ReadOnly Property ConnectionDescription As String
            Get
                Return _ConnectionInformation.GetEnumDescription()
            End Get
        End Property

        Private _IsConnected As Boolean
        Public Property IsConnected As Boolean
            Get
                Return _IsConnected
            End Get
            Private Set(value As Boolean)
                ' An equal value raises no PropertyChanged, so repeated state events from the
                ' socket cause no rebinding.
                SetProperty(_IsConnected, value)
            End Set
        End Property

        Private Sub Socket_ConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation)
            ' Goes through the private setter so both ConnectionInformation and
            ' ConnectionDescription notifications are raised.
            ConnectionInformation = e
        End Sub

        Private Sub Socket_ConnectionStateChanged(sender As Object, isConnected As Boolean)
            ' Me is needed because the parameter has the same name as the property.
            Me.IsConnected = isConnected
        End Sub

        ''' <summary>
        ''' Detaches from the socket.
        ''' </summary>
        Public Sub CleanUp()
            ' AddressOf the same instance method matches the delegate added in New; afterwards the
            ' view model keeps its last values and stops following the socket.
            RemoveHandler _Socket.ConnectionInformationAsEnumChanged, AddressOf Socket_ConnectionInformationAsEnumChanged
            RemoveHandler _Socket.ConnectionStateChanged, AddressOf Socket_ConnectionStateChanged
        End Sub

    End Class

End Namespace
