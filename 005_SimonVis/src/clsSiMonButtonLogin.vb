' Decides whether a login gate passes, based on the LoginNames string in a clsSiMonLoginData. An
' empty string passes at once, and "?" resets the cached temp user name and passes. A leading "@"
' makes the rest a numpad code that is compared with dialog input. Any other value is a
' "|"-separated list of allowed users, whose credentials go through the master login check and
' then the websocket sender. Rejected names, wrong numpad codes and failed server checks are
' reported through the unsuccessful-login callback.
Imports SiMon_CommonControls.WPF.Interfaces.Services
Imports CommunityToolkit.Mvvm.Messaging

Public Class clsSiMonButtonLogin
	Private Shared Function GetExpectedNumpadPassword(loginNameString As String) As String
		If String.IsNullOrWhiteSpace(loginNameString) Then Return Nothing
		If loginNameString.StartsWith("@") = False Then Return Nothing
		Return loginNameString.Substring(1)
	End Function
	''' <summary>
	''' Object.Equals boxes the Integer, so any nonzero DisplayInput, such as 1 or -1, shows the
	''' typed digits.
	''' </summary>
	Private Shared Function ShouldNumpadCodeInputBeDisplayed(LoginInfo As clsSiMonLoginData) As Boolean
		Return Not Object.Equals(LoginInfo.DisplayInput, 0)
	End Function

	Public Shared Async Function CheckIfLoginNecessaryAndSuccessful(LoginInfo As clsSiMonLoginData) As Task(Of Boolean)
		If String.IsNullOrEmpty(LoginInfo.LoginNames) Then Return True
		' An exact "?" is a reset sentinel that sets the user to "None" instead of prompting.
		If String.Equals(LoginInfo.LoginNames, "?") Then
			LoginInfo.CacheInstance.TempUserName = "None"
			Trace.WriteLine("Resetting temp username")
			Return True
		End If

		Dim success As Boolean = Await WasLoginSuccessful(LoginInfo)
		Return success
	End Function

	Private Shared Async Function WasLoginSuccessful(LoginInfo As clsSiMonLoginData) As Task(Of Boolean)
		If LoginInfo.LoginNames.StartsWith("@") Then
			'should be checked if this is a case for numpad password
			Return Await AskAndCheckForCorrectNumpadPassword(LoginInfo)
		End If

		' For example, "alice|bob" gives ["alice","bob"]; the later Contains check is an exact,
		' case-sensitive match.
		Return Await AskAndCheckForCorrectLoginAndPassword(LoginInfo.LoginNames.Split("|").ToList, LoginInfo)
	End Function
	Private Shared Async Function AskAndCheckForCorrectLoginAndPassword(allowedUserNames As List(Of String), LoginInfo As clsSiMonLoginData) As Task(Of Boolean)
		Dim UsernameString As String
		Dim PasswordString As String

		If LoginInfo.DialogService Is Nothing Then
			Trace.WriteLine("DialogService was null")
			Return False
		End If

		Dim LoginNameCommand = SiMon_Languages.Resources.user_password_request_title
		Dim LoginMessage = SiMon_Languages.Resources.user_password_request_message
		Dim loginTuple = Await LoginInfo.DialogService.SendLoginRequest(LoginNameCommand, LoginMessage)

		UsernameString = loginTuple.Item1
		PasswordString = loginTuple.Item2

		If String.IsNullOrWhiteSpace(UsernameString) OrElse String.IsNullOrWhiteSpace(PasswordString) Then
			Trace.WriteLine("Username or password were empty or null")
			Return False
		End If

		Dim websockethandler As IViewerWebsocketSender = LoginInfo.CacheInstance.WebsocketSender
		' A default token is never cancelled, so the wait relies on the timeout argument 10 passed
		' below.
		Dim ctoken As Threading.CancellationToken = New Threading.CancellationToken()

		Dim messenger = LoginInfo.DialogService.GetMessenger()

		Try
			' Busy is shown before the checks; the Finally clears it on every return path,
			' including the master login return.
			messenger.Send(New SiMon_CommonControls.WPF.Messages.BusyMessage(True, "Please wait, checking credentials"))

			' Master credentials skip the allowed-name list and leave TempUserName unchanged.
			If clsCache.CheckMasterLogin(UsernameString, PasswordString) Then
				Return True
			End If

			' Check if the given username is in the list of allowed names
			If allowedUserNames.Contains(UsernameString) = False Then
				LoginInfo.RaiseUnsuccessfulLoginCallback(UsernameString)
				Return False
			End If

			' Task.Run keeps the blocking wait for the server answer off the caller's thread.
			Dim success As Boolean = Await Task.Run(Function() websockethandler.CheckLoginDataAndWaitForAnswer(UsernameString, PasswordString, ctoken, 10))

			If (success) Then
				' Only a server-confirmed login records the user in the cache.
				LoginInfo.CacheInstance.TempUserName = UsernameString
			Else
				LoginInfo.RaiseUnsuccessfulLoginCallback(UsernameString)
			End If

			Return success
		Finally
			messenger.Send(New SiMon_CommonControls.WPF.Messages.BusyMessage(False))
		End Try

	End Function
	Private Shared Async Function OpenNumpadPasswordDialog(LoginInfo As clsSiMonLoginData, Optional showNumpadPassword As Boolean = False) As Task(Of String)

		If LoginInfo.DialogService Is Nothing Then
			Trace.WriteLine("DialogService was null")
			Return Nothing
		End If

		Dim result As String = Await LoginInfo.DialogService.SendNumpadPasswordRequest(showNumpadPassword)

		' Nothing means the dialog was cancelled; the caller then returns False without raising
		' the callback.
		If result Is Nothing Then
			Trace.WriteLine("Numpad password dialog was cancelled")
			Return Nothing
		End If

		Return result
	End Function
	Private Shared Async Function AskAndCheckForCorrectNumpadPassword(LoginInfo As clsSiMonLoginData) As Task(Of Boolean)
		Dim expectedNumpadCode = GetExpectedNumpadPassword(LoginInfo.LoginNames)
		Dim displayInput = ShouldNumpadCodeInputBeDisplayed(LoginInfo)

		Dim submittedNumpadCode = Await OpenNumpadPasswordDialog(LoginInfo, displayInput)

		If submittedNumpadCode Is Nothing Then Return False

		' An ordinal comparison; on a mismatch, the submitted code, not a username, is passed to
		' the callback.
		Dim successfulLogin = String.Equals(expectedNumpadCode, submittedNumpadCode)

		If successfulLogin = False Then LoginInfo.RaiseUnsuccessfulLoginCallback(submittedNumpadCode)

		Return successfulLogin
	End Function
End Class
