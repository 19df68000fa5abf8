' A password-change form whose username comes either from the Username dependency property or from
' the user's typing in tbUsername. Loading hides the username entry when Username is preset. Save
' checks that the two new-password boxes match and are non-empty. It then asks the cache's
' websocket sender, on a background task, to verify the username and old password, and sends the
' new password only when that check returns 1. A coloured, localized message in lbStatusMsg
' reports the outcome, and Cancel clears the form.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports CommonExtensions

Public Class simonPasswordChange
    Inherits SimonControlBase

    Private m_Username As String


#Region "Dependency Properties"

    Public Shared ReadOnly UsernameProperty As DependencyProperty =
        DependencyProperty.Register("Username", GetType(String),
        GetType(simonPasswordChange), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf UsernameChanged)))

    Public Property Username As String
        Get
            Return DirectCast(GetValue(UsernameProperty), String)
        End Get
        Set(value As String)
            SetValue(UsernameProperty, value)
        End Set
    End Property

    Private Shared Sub UsernameChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

#End Region 'Dependency Properties

    ''' <summary>
    ''' Clears the username box only when it was typed by the user; when Username is preset the box
    ''' holds that value and must keep it, since Save reads the name from the box.
    ''' </summary>
    Private Sub btCancel_Click(sender As Object, e As RoutedEventArgs) Handles btCancel.Click
        Try
            If String.IsNullOrEmpty(Username) Then
                tbUsername.Text = ""
            End If
            tbOldPw.Password = ""
            tbNewPw.Password = ""
            tbNewPwRepeat.Password = ""
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With a preset Username, the entry box and its label are collapsed and the box is filled with
    ''' the preset, because btSave_Click reads tbUsername.Text rather than the property.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            If Not String.IsNullOrEmpty(Username) Then
                tbUsername.Visibility = Visibility.Collapsed
                lbUsername.Visibility = Visibility.Collapsed
                tbUsername.Text = Username
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Async Sub btSave_Click(sender As Object, e As RoutedEventArgs) Handles btSave.Click

        Try
            ' The sender is captured before the background task so the lambda works with a local
            ' reference.
            Dim tcache = CacheInstance
            Dim mySender = tcache.WebsocketSender
            Dim msg = ""
            ' Two empty boxes do not count as matching.
            If tbNewPw.Password = tbNewPwRepeat.Password AndAlso Not String.IsNullOrEmpty(tbNewPw.Password) Then
                'save everything
                'Eigenes Fenster beim holen des Status sperren
                IsEnabled = False
                ' Control values are copied to locals on the UI thread because WPF controls cannot
                ' be read from the Task.Run thread.
                Dim userName = tbUsername.Text
                Dim oldPw = tbOldPw.Password
                ' Runs the request off the UI thread so the form stays responsive while awaiting
                ' it; the control was disabled just before, to block a second Save meanwhile.
                Dim result = Await Task.Run(Function() mySender.RequestPWChangeLoginAndWaitForAnswer(userName, oldPw, Nothing, 60.0))

                ' Only a result of exactly 1 counts as accepted credentials; any other value shows
                ' the wrong-user-data message.
                If result = 1 Then
                    'Pw changed
                    Dim newPW = tbNewPw.Password
                    ' The new password goes out only after the old credentials were accepted; no
                    ' result from this call is checked here.
                    mySender.SendPasswordChange(userName, newPW)
                    msg = SiMon_Languages.Resources.password_successfully_changed
                    lbStatusMsg.Foreground = Brushes.DarkGreen
                Else
                    msg = SiMon_Languages.Resources.wrong_user_data
                    lbStatusMsg.Foreground = Brushes.DarkRed
                End If
            Else
                msg = SiMon_Languages.Resources.new_password_doesn_t_match
                lbStatusMsg.Foreground = Brushes.DarkRed

            End If
            lbStatusMsg.Text = msg

        Catch ex As Exception
            Logging.LogError(ex)
        Finally
            ' Re-enables the control on every path, including the mismatch branch and exceptions.
            IsEnabled = True
        End Try
    End Sub

End Class
