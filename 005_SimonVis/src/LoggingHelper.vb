Imports System.Text

''' <summary>
''' Container for DebugLogging-Text and connected Exception
''' </summary>
Public Class LoggingHelper
    'Time Stamp
    ReadOnly Property Timestamp As Date

    ''' <summary>
    ''' Debug-Text
    ''' </summary>
    ReadOnly Property Message As String

    ''' <summary>
    ''' Attached Exception
    ''' </summary>
    ReadOnly Property Exception As Exception

    ''' <summary>
    ''' Built again on every read and never cached.
    ''' </summary>
    Public ReadOnly Property FullMessage As String
        Get
            Return GetCompleteMessage()
        End Get
    End Property

    ''' <summary>
    ''' Creates a new instance of LoggingHelper
    ''' </summary>
    ''' <param name="timestamp"></param>
    ''' <param name="message"></param>
    ''' <param name="exception"></param>
    Public Sub New(timestamp As Date,
                   message As String,
                   Optional exception As Exception = Nothing)
        ' These fill the backing fields of the ReadOnly properties, so the values can only be set
        ' here.
        _Timestamp = timestamp
        _Message = message
        _Exception = exception
    End Sub

    ''' <summary>
    ''' Creates a string representing the complete custom message as wekk 
    ''' as the exception message may exist
    ''' </summary>
    ''' <returns>Custom message</returns>
    Private Function GetCompleteMessage() As String
        ' Layout: a MESSAGE header, then the message. If an exception is attached, a blank line,
        ' an EXCEPTION header and its Message follow. Only the outer exception is written, not its
        ' inner exceptions.
        Dim completeMessageBuilder As New StringBuilder
        ' Path custom message
        completeMessageBuilder.AppendLine("### MESSAGE ###")
        ' A Nothing message adds only a line break.
        completeMessageBuilder.AppendLine(Message)
        ' Patch exception message
        If Exception IsNot Nothing Then
            completeMessageBuilder.AppendLine()
            completeMessageBuilder.AppendLine("### EXCEPTION ###")
            completeMessageBuilder.AppendLine(Exception.Message)
            ' Patch stacktrace
            If Not String.IsNullOrWhiteSpace(Exception.StackTrace) Then
                ' An exception that was created but never thrown has no stack trace, so this
                ' section is left out.
                completeMessageBuilder.AppendLine()
                completeMessageBuilder.AppendLine("### Stacktrace ###")
                completeMessageBuilder.AppendLine(Exception.StackTrace)
            End If
        End If
        ' REturn string presentation
        Return completeMessageBuilder.ToString
    End Function
End Class
