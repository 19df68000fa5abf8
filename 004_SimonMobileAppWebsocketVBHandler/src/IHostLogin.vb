' Declares the contract for logging in to a host, either from a stored user profile, from an
' explicit hostname, remote flag and username, or over an IWebsocket the caller already holds.
' Each form comes with a plain string or a SecureString password, and every overload returns
' clsHostLoginResultArgs, wrapped in a task for the async ones. Inheriting IRequestHandler adds
' the StatusMessage event for log output.
Imports PelnoVia

Public Interface IHostLogin
    Inherits IRequestHandler
    ''' <summary>
    ''' Profile-based overloads exist only in async form; no synchronous TryLogin takes a
    ''' clsUserProfile.
    ''' </summary>
    Function TryLoginAsync(profile As clsUserProfile, password As String, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)
    Function TryLoginAsync(profile As clsUserProfile, password As System.Security.SecureString, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)
    Function TryLoginAsync(hostname As String, isRemote As Boolean, username As String, password As System.Security.SecureString, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)
    Function TryLoginAsync(hostname As String, isRemote As Boolean, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)

    Function TryLogin(hostname As String, isRemote As Boolean, username As String, password As System.Security.SecureString, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs
    Function TryLogin(hostname As String, isRemote As Boolean, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs
    ''' <summary>
    ''' Socket overloads reuse a given IWebsocket instead of a hostname and exist only
    ''' synchronously.
    ''' </summary>
    Function TryLogin(socket As IWebsocket, username As String, password As System.Security.SecureString, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs
    Function TryLogin(socket As IWebsocket, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs

End Interface
