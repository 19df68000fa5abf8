Namespace Common.Events

    ''' <summary>
    ''' A text message a WebServer received. Data holds the raw text at index 0, the parsed JObject at
    ''' index 1 and the sending SimonWebSocketService at index 2.
    ''' </summary>
    Public Class TextEventArgs
        Inherits EventArgs

        Public Sub New(data As List(Of Object))
            Me.Data = data
        End Sub

        Public ReadOnly Property Data As List(Of Object)
    End Class

End Namespace
