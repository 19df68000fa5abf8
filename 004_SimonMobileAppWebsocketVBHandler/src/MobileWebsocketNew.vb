Imports WebSockets.Client.WebsocketClientAllgNew
Imports WebSockets.Events
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports System.Runtime.CompilerServices

''' <summary>
''' Class for connecting from a mobile device to the SIMO.n Server.
''' </summary>
''' <remarks>Use ReceivedTextframe for proecess a received message.</remarks>
<Obsolete("Class is deprecated use clsWSBase", True)>
Public Class MobileWebsocketNew
    Inherits WebsocketClientAllgNew

    Public Event TextReceived(ByVal sender As Object, ByVal e As TextFrameEventArgs)
    Public Event ConnectionStateChangedEvent(sender As Object, isopen As Boolean)
    Private Shared FInstance As MobileWebsocketNew = Nothing

    Private context As Threading.SynchronizationContext

    Private Sub New()
        ' The context is captured from the thread that creates the instance. If that thread has
        ' none, state events are raised directly on the reporting thread.
        context = System.Threading.SynchronizationContext.Current
    End Sub
    ''' <summary>
    ''' Singleton method for a single instance. A new object will only be created once.
    ''' </summary>
    ''' <value>Returns the singleton object</value>
    ''' <returns>Returns the singleton object for using the android websocket client functions</returns>
    Public Shared ReadOnly Property GetInstance As MobileWebsocketNew
        Get
            If FInstance Is Nothing Then
                FInstance = New MobileWebsocketNew
            End If
            Return FInstance
        End Get
    End Property
    ''' <summary>
    ''' Singleton method for always creating a new object. For using the multisingle singleton (named instance) pattern
    ''' </summary>
    ''' <value>Returns the singleton object</value>
    ''' <returns>Returns the singleton object for using the android websocket client functions</returns>
    Public Shared ReadOnly Property GetNewInstance As MobileWebsocketNew
        Get
            FInstance = Nothing
            If FInstance Is Nothing Then
                ' Replaces the shared instance, capturing the current thread's context again.
                FInstance = New MobileWebsocketNew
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
            RaiseEvent TextReceived(sender, e)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' ConnectionStatus is synchronus to the current Thread
    ''' </summary>
    ''' <param name="isopen">Websocket conection is open</param>
    Public Overrides Sub ConnectionStateChanged(isopen As Boolean)
        Try
            ' Subscriber exceptions are logged and not rethrown.
            RaiseEvent ConnectionStateChangedEvent(Me, isopen)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Changes the connection status. Synchronizes to the UI Thread
    ''' </summary>
    ''' <param name="isopen">Websocket conection is open</param>
    ''' <remarks>Synchronizes the event to UI thread after possible Thread change</remarks>
    Public Overrides Sub ConnectionStateChangedPost(isopen As Boolean)
        Try
            ' Only real state changes are reported. The flag is updated before posting, so a
            ' repeated report of the same state is dropped even while the post is still pending.
            If isopen <> PublicConnectionOpen Then
                PublicConnectionOpen = isopen
                If IsNothing(context) Then
                    ConnectionStateChanged(isopen)
                Else
                    ' Post is asynchronous: the event runs later on the captured context, and its
                    ' exceptions are caught inside ConnectionStateChanged, not here.
                    context.Post(AddressOf ConnectionStateChanged, isopen)
                End If
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

End Class
