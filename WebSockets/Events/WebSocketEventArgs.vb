Imports WebSockets.Common

Namespace Events

    ''' <summary>
    ''' One complete text message received on a link.
    ''' </summary>
    Public Class TextFrameEventArgs
        Inherits EventArgs

        Public Sub New(text As String)
            Me.Text = text
        End Sub

        Public ReadOnly Property Text As String
    End Class

    ''' <summary>
    ''' Raised once the handshake is done and frames can be sent.
    ''' </summary>
    Public Class ConnectionOpenedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' How a link ended: the close code and reason the other side sent, or GoingAway with an empty
    ''' reason when the link ended without a close frame.
    ''' </summary>
    Public Class ConnectionCloseEventArgs
        Inherits EventArgs

        Public Sub New(code As WebSocketCloseCode, reason As String)
            Me.Code = code
            Me.Reason = reason
        End Sub

        Public ReadOnly Property Code As WebSocketCloseCode
        Public ReadOnly Property Reason As String
    End Class

End Namespace
