Imports SiMon_Unsafe.InAppLogging
Imports WebSockets.Client.WebsocketClientNew
Imports WebSockets.Events

''' <summary>
''' Class for connecting from a mobile device to the SIMO.n Server. 
''' Is a singleton class for working with the most events of the android framework.
''' </summary>
<Obsolete("Class is deprecated use clsWSBase", True)>
Public Class MobileWebsocket
    Inherits WebsocketClientAllg

    Public Event TextReceived(ByVal sender As Object, ByVal e As TextFrameEventArgs)
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    Private Shared FInstance As MobileWebsocket = Nothing

    ''' <summary>
    ''' Private, so instances come only from the two shared properties. The Obsolete error flag
    ''' makes any use of the class a compile error.
    ''' </summary>
    Private Sub New()

    End Sub
    ''' <summary>
    ''' Singleton method for a single instance. A new object will only be created once.
    ''' </summary>
    ''' <value>Returns the singleton object</value>
    ''' <returns>Returns the singleton object for using the android websocket client functions</returns>
    Public Shared ReadOnly Property GetInstance As MobileWebsocket
        Get
            ' Created on first access; later calls return the same object until GetNewInstance
            ' replaces it.
            If FInstance Is Nothing Then
                FInstance = New MobileWebsocket
            End If
            Return FInstance
        End Get
    End Property
    ''' <summary>
    ''' Singleton method for always creating a new object. For using the multisingle singleton (named instance) pattern
    ''' </summary>
    ''' <value>Returns the singleton object</value>
    ''' <returns>Returns the singleton object for using the android websocket client functions</returns>
    Public Shared ReadOnly Property GetNewInstance As MobileWebsocket
        Get
            ' The previous instance is only dropped, not disposed, and callers still holding it
            ' keep using the old object.
            FInstance = Nothing
            If FInstance Is Nothing Then
                FInstance = New MobileWebsocket
            End If
            Return FInstance
        End Get
    End Property
    ''' <summary>
    ''' Inherited method for the handling of all received messages before the Event RecivedTextFrame is raised. Overridden for raising a self defined event. 
    ''' </summary>
    ''' <param name="sender">Inherited parameter</param>
    ''' <param name="e">Inherited paramter</param>
    ''' <remarks>Should be called from the user of this class. Calls the Event TextReceived with the same parameters
    ''' </remarks>
    Public Overrides Sub ReceivedTextframe(sender As Object, e As TextFrameEventArgs)
        Try
            Dim mobileSocket As New MobileWebsocket

            ' Exceptions thrown by subscribers are logged and not passed on to the caller.
            RaiseEvent TextReceived(sender, e)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Overrides Sub WebsocketClient_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            Console.WriteLine("try to raise propertychaned event")
            'raise propertychanged Event for the statemachine of the websocket (Open/Closed)
            RaiseEvent PropertyChanged(sender, e)
        Catch ex As Exception
            ' Same rule as for TextReceived: subscriber errors are logged only.
            LogError(ex)
        End Try

        Exit Sub

    End Sub

End Class
