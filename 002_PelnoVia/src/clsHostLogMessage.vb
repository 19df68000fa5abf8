''' <summary>
''' Read-only log line holding a message, a prefix and a timestamp that falls back to the
''' construction time when none is given.
''' </summary>
Public Class clsHostLogMessage
    Public ReadOnly Property Message As String
    Public ReadOnly Property Timestamp As DateTime
    Public ReadOnly Property Prefix As String = ""
    Public Sub New(message As String, Optional timestamp As DateTime? = Nothing, Optional prefix As String = "")
        Me.Message = message
        Me.Timestamp = If(timestamp, DateTime.Now)
        Me.Prefix = prefix
    End Sub
End Class
