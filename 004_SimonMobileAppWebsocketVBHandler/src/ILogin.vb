''' <summary>
''' Sends a login request with a username and password and waits for the answer, returning the same
''' clsHostLoginResultArgs that IHostLogin uses. Overloads take a string or SecureString password,
''' with or without an explicit IWebsocket, and each combination has a synchronous and a
''' task-returning form, eight members in all. StatusMessage comes from IRequestHandler.
''' </summary>
Public Interface ILogin
    Inherits IRequestHandler
    Function SendAndWaitForLoginRequest(username As String, password As System.Security.SecureString) As clsHostLoginResultArgs
    Function SendAndWaitForLoginRequest(username As String, password As String) As clsHostLoginResultArgs
    Function SendAndWaitForLoginRequest(socket As IWebsocket, username As String, password As System.Security.SecureString) As clsHostLoginResultArgs
    Function SendAndWaitForLoginRequest(socket As IWebsocket, username As String, password As String) As clsHostLoginResultArgs

    Function SendAndWaitForLoginRequestAsync(username As String, password As System.Security.SecureString) As Task(Of clsHostLoginResultArgs)
    Function SendAndWaitForLoginRequestAsync(username As String, password As String) As Task(Of clsHostLoginResultArgs)
    Function SendAndWaitForLoginRequestAsync(socket As IWebsocket, username As String, password As System.Security.SecureString) As Task(Of clsHostLoginResultArgs)
    Function SendAndWaitForLoginRequestAsync(socket As IWebsocket, username As String, password As String) As Task(Of clsHostLoginResultArgs)


End Interface
