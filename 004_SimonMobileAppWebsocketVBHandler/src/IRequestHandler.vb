''' <summary>
''' Base for request handlers. ILogin and IHostLogin inherit it.
''' </summary>
Public Interface IRequestHandler
    ''' <summary>
    ''' Fired when some information must be written to a console or a log
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="message"></param>
    Event StatusMessage(sender As Object, message As String)
End Interface
