Namespace Messages

    ''' <summary>
    ''' Sent through the messenger to show a short text as a toast (005's ViewerControl shows it).
    ''' </summary>
    Public Class ToastMessage
        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public ReadOnly Property Message As String
    End Class

End Namespace
