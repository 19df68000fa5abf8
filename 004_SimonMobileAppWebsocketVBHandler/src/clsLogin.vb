' Logs a user in over a websocket: the credentials are first checked locally against optional
' master credentials, and otherwise they are sent as a JSON "userlogin" message and the reply is
' awaited. The synchronous overloads subscribe the inherited timeout timer and the socket's text
' event, send the request, keep its generated id in the inherited _CurrentCallback, and block on
' the inherited _ResetEvent. WebsocketReceivedHandler runs on the socket's event and, under
' _RequestLock, records the outcome in shared flags before releasing the waiting call.
' EvaluateResults turns those flags into the result object, and the Async variants run the same
' synchronous path on a pool thread.
Imports System.Security
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SiMon_Unsafe
Imports WebSockets.Client
Imports WebSockets.Events

Public Class clsLogin
    Inherits RequestHandlerBase
    Implements ILogin

    ''' <summary>
    ''' Optional master credentials; when either one is Nothing, CheckMasterLogin always returns
    ''' False and every login goes over the socket.
    ''' </summary>
    Private ReadOnly _AdminUser As SecureString
    Private ReadOnly _AdminPass As SecureString
    ''' <summary>
    ''' Default socket used by the overloads that take no socket parameter.
    ''' </summary>
    Private ReadOnly _Socket As IWebsocket

    Private _LoginWasSuccessful As Boolean
    ''' <summary>
    ''' Filled from the second and third "|"-separated parts of a successful reply and handed out
    ''' through EvaluateResults.
    ''' </summary>
    Private _StartupSchema As String
    Private _UserXamlTag As String

    'Erweiterte Möglichkeiten stellen größere Anforderungen an die Parameter
    Public Sub New(Optional socket As IWebsocket = Nothing, Optional adminuser As SecureString = Nothing, Optional adminpass As SecureString = Nothing, Optional timeoutInterval As Integer = 10000, Optional sendMessages As Boolean = False, Optional loggingSystem As String = "SiMonLogin", Optional options As clsHostLoginOptions = Nothing)
        ' Timeout interval, message sending and logging name go to the base class; options only
        ' feed SetCancellationToken.
        MyBase.New(timeoutInterval, sendMessages, loggingSystem)
        _Socket = socket
        _AdminUser = adminuser
        _AdminPass = adminpass
        SetCancellationToken(options)
    End Sub

    Public Function SendAndWaitForLoginRequest(username As String, password As SecureString) As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        Return SendAndWaitForLoginRequest(_Socket, username, password)
    End Function

    Public Function SendAndWaitForLoginRequest(username As String, password As String) As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        Return SendAndWaitForLoginRequest(_Socket, username, password)
    End Function

    Public Function SendAndWaitForLoginRequest(socket As IWebsocket, username As String, password As SecureString) As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        ' A null or unusable socket returns SocketWasNull before anything is subscribed or sent,
        ' so the Finally below never runs with a null socket.
        If socket Is Nothing OrElse Not socket.ConnectionUsable Then
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull, UnsuccessfulHostRequestReason.Unknown)
        End If

        If WasOperationCancelled() Then
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
        End If

        Try
            SendMessage("Trying to login, waiting for either timeout, cancellation or connection response")

            'Master-Login versuchen
            If (CheckMasterLogin(username, password)) Then
                ' A master match succeeds without any network traffic, and its result carries the
                ' socket but no startup schema or user tag; the Finally still runs, and removing
                ' handlers that were never added does nothing.
                _LoginWasSuccessful = True

                SendMessage("Login successful")
                Return New clsHostLoginResultArgs(socket, Nothing, Nothing)
            End If

            ' Both handlers are attached before the request goes out so a quick reply is not
            ' missed, and the Finally detaches them so repeated logins on the same socket don't
            ' stack subscriptions.
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
            RestartTimer()

            ' WebsocketReceivedHandler compares incoming "c_id" values against this id; if sending
            ' failed it is Nothing and no reply can match.
            _CurrentCallback = SendLoginRequest(socket, username, password)

            ' Blocks until _ResetEvent is set or the token is cancelled; any exception from the
            ' wait is caught and logged, and EvaluateResults still runs afterwards.
            _ResetEvent.Wait(_CancellationToken)

        Catch ex As Exception
            LogError(ex)
        Finally
            _TimeoutTimer.Stop()

            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            RemoveHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
        End Try

        ' Reached after the Finally on every path that didn't return early, including after a
        ' logged exception.
        Return EvaluateResults(socket)
    End Function

    ''' <summary>
    ''' Same flow as the SecureString overload, but the password stays a plain string for both the
    ''' master check and the request.
    ''' </summary>
    Public Function SendAndWaitForLoginRequest(socket As IWebsocket, username As String, password As String) As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        If socket Is Nothing OrElse Not socket.ConnectionUsable Then
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull, UnsuccessfulHostRequestReason.Unknown)
        End If

        If WasOperationCancelled() Then
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
        End If

        Try
            SendMessage("Trying to login, waiting for either timeout, cancellation or connection response")

            'Master-Login versuchen
            If (CheckMasterLogin(username, password)) Then
                _LoginWasSuccessful = True

                SendMessage("Login successful")
                Return New clsHostLoginResultArgs(socket, Nothing, Nothing)
            End If

            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
            RestartTimer(_TimeoutTimer, _TimeoutInterval)

            _CurrentCallback = SendLoginRequest(socket, username, password)

            _ResetEvent.Wait(_CancellationToken)
        Catch ex As Exception
            LogError(ex)
        Finally
            _TimeoutTimer.Stop()

            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            RemoveHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
        End Try

        Return EvaluateResults(socket)
    End Function

    Private Function EvaluateResults(socket As IWebsocket) As clsHostLoginResultArgs
        ' The order decides which reason wins: cancellation beats timeout, and timeout beats a
        ' missing answer; an answer of "false" sets _WebsocketAnswerWasReceived but not
        ' _LoginWasSuccessful, so it ends at the final CouldNotLogin/Unknown result.
        If (WasOperationCancelled()) Then
            SendMessage("Cancelled")
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin, UnsuccessfulHostRequestReason.Cancelled)
        ElseIf (_TimeoutHasHappened) Then
            SendMessage("Timeout")
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin, UnsuccessfulHostRequestReason.Timeout)
        ElseIf (Not _WebsocketAnswerWasReceived) Then
            SendMessage("No answer received")
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin, UnsuccessfulHostRequestReason.NoPayload)
        ElseIf (_LoginWasSuccessful) Then
            SendMessage("Login successful")
            Return New clsHostLoginResultArgs(socket, _StartupSchema, _UserXamlTag)
        End If

        Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin, UnsuccessfulHostRequestReason.Unknown)
    End Function

    Private Function CheckMasterLogin(username As String, password As SecureString) As Boolean
        Try
            ' The username is converted to a SecureString so that both values go through the same
            ' comparer, and both must equal the stored values; an exception is logged and counts
            ' as no match.
            If (_AdminUser Is Nothing OrElse _AdminPass Is Nothing OrElse
                Not SecureStringComparer.SecureStringEqual(CryptWithSalt.ConvertToSecureString(username), _AdminUser) OrElse Not SecureStringComparer.SecureStringEqual(password, _AdminPass)) Then Return False

            Return True
        Catch ex As Exception
            LogError(ex)
        End Try

        Return False
    End Function

    Private Function CheckMasterLogin(username As String, password As String) As Boolean
        Try
            If (_AdminUser Is Nothing OrElse _AdminPass Is Nothing) Then Return False

            ' Both inputs are wrapped as SecureString only so they can be compared with
            ' SecureStringComparer against the stored credentials.
            Dim secUsername = CryptWithSalt.ConvertToSecureString(username)
            Dim secPassword = CryptWithSalt.ConvertToSecureString(password)

            If (Not SecureStringComparer.SecureStringEqual(secUsername, _AdminUser) OrElse Not SecureStringComparer.SecureStringEqual(secPassword, _AdminPass)) Then Return False

            Return True
        Catch ex As Exception
            LogError(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Builds {"m":"userlogin","c_id":&lt;new GUID&gt;,"username":...,"passwort":...}, converting
    ''' the SecureString password to plain text for the message, and returns the GUID string, or
    ''' Nothing if building or sending throws.
    ''' </summary>
    Private Function SendLoginRequest(socket As IWebsocket, username As String, password As SecureString) As String
        Try
            Dim jsonMessage = New JObject()
            Dim messageID = Guid.NewGuid().ToString()

            jsonMessage.Add("m", "userlogin")
            jsonMessage.Add("c_id", messageID)
            jsonMessage.Add("username", username)
            jsonMessage.Add("passwort", CryptWithSalt.ConvertToUnsecureString(password))

            socket.Send(jsonMessage.ToString(), False) 'Message verschickt

            Return messageID
        Catch ex As Exception
            LogError(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Plain-string twin of the method above; it sends the password unchanged.
    ''' </summary>
    Private Function SendLoginRequest(socket As IWebsocket, username As String, password As String) As String
        Try
            Dim jsonMessage = New JObject()
            Dim messageID = Guid.NewGuid().ToString()

            jsonMessage.Add("m", "userlogin")
            jsonMessage.Add("c_id", messageID)
            jsonMessage.Add("username", username)
            jsonMessage.Add("passwort", password)

            socket.Send(jsonMessage.ToString(), False) 'Message verschickt

            Return messageID
        Catch ex As Exception
            LogError(ex)
        End Try

        Return Nothing
    End Function

    Private Sub WebsocketReceivedHandler(sender As Object, e As TextFrameEventArgs)
        '1. Operation abgebrochen
        If (WasOperationCancelled()) Then Return

        'Daten parsen
        Dim loginInformation = CType(JsonConvert.DeserializeObject(e.Text), JObject)
        ' "m" names the message type and "c_id" echoes the id of the request being answered.
        Dim method = loginInformation.GetValue("m")
        Dim uniqueid = loginInformation.GetValue("c_id")

        ' Lower-casing makes the type match case-insensitive, and every type other than
        ' "userlogin" is ignored.
        Select Case method.ToString().ToLower()
            Case "userlogin"
                ' Holding the inherited _RequestLock keeps the id check, timeout check and flag
                ' updates together against other code that takes the same lock.
                SyncLock _RequestLock
                    'Falscher, dh nicht mehr gültiger = veralteter Request?
                    If (Not String.Equals(_CurrentCallback, uniqueid.ToString(), StringComparison.InvariantCultureIgnoreCase)) Then Return

                    ' A reply that arrives once the timeout flag is set is dropped, so the timeout
                    ' result stands.
                    If (_TimeoutHasHappened) Then Return

                    ' The timer is stopped before the reply is parsed so that it cannot fire while
                    ' the flags are being set.
                    _TimeoutTimer.Stop()

                    Dim answerContent = loginInformation.GetValue("d").ToString()

                    ' Success is recognised by exactly two "|" characters in "d", counted as the
                    ' length minus the length with the pipes removed; for example "x|Main|Tag"
                    ' gives _StartupSchema "Main" and _UserXamlTag "Tag", while "x|Main|" gives an
                    ' empty tag.
                    If answerContent.Length - answerContent.Replace("|", "").Length = 2 Then
                        _LoginWasSuccessful = True
                        _WebsocketAnswerWasReceived = True
                        Dim split = answerContent.Split("|"c)
                        If split.Length >= 2 Then
                            _StartupSchema = split(1)

                            If (split.Length > 2) Then
                                _UserXamlTag = split(2)
                            End If
                        End If

                        _ResetEvent.Set()
                    ElseIf (String.Equals("false", answerContent, StringComparison.InvariantCultureIgnoreCase)) Then
                        ' A reply of "false" in any casing is a definite rejection; any other "d"
                        ' value sets no flag and leaves the event unset.
                        _LoginWasSuccessful = False
                        _WebsocketAnswerWasReceived = True
                        _ResetEvent.Set()
                    End If

                End SyncLock
        End Select
    End Sub

    ''' <summary>
    ''' Setzt sämtliche Statusvariablen auf deren Default-Wert zurück
    ''' </summary>
    Protected Overrides Sub ResetStatusVariables()
        ' The base flags are reset first, then the login-specific fields are cleared so that one
        ' login's schema and tag cannot show up in a later result.
        MyBase.ResetStatusVariables()

        _LoginWasSuccessful = False
        _StartupSchema = Nothing
        _UserXamlTag = Nothing
    End Sub


#Region "ILogin Asynchron"
    ''' <summary>
    ''' Each async overload runs the blocking synchronous call on a pool thread via Task.Run, and
    ''' ConfigureAwait(False) resumes without capturing the caller's context.
    ''' </summary>
    Public Async Function SendAndWaitForLoginRequestAsync(socket As IWebsocket, username As String, password As String) As Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(socket, username, password)).ConfigureAwait(False)
    End Function

    Public Async Function SendAndWaitForLoginRequestAsync(username As String, password As SecureString) As Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(_Socket, username, password)).ConfigureAwait(False)
    End Function

    Public Async Function SendAndWaitForLoginRequestAsync(username As String, password As String) As Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(_Socket, username, password)).ConfigureAwait(False)
    End Function

    Public Async Function SendAndWaitForLoginRequestAsync(socket As IWebsocket, username As String, password As SecureString) As Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(socket, username, password)).ConfigureAwait(False)
    End Function

#End Region

End Class
