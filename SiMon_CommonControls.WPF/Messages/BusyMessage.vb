Namespace Messages

    ''' <summary>
    ''' Sent through the messenger to switch the host's busy indicator on (with a text) or off.
    ''' </summary>
    Public Class BusyMessage
        Public Sub New(isBusy As Boolean, Optional message As String = "")
            Me.IsBusy = isBusy
            Me.Message = message
        End Sub

        Public ReadOnly Property IsBusy As Boolean
        Public ReadOnly Property Message As String
    End Class

End Namespace
