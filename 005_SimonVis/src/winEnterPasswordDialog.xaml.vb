' Checks a typed password against the admin password from clsCache. A match sets DialogResult to
' True and closes the dialog; a mismatch shows an error and leaves it open for another try. The OK
' button and the Enter key both go through CheckPasswords, and Cancel sets DialogResult to False.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports SiMon_Languages

Public Class winEnterPasswordDialog
    Private ReadOnly _Cache As clsCache

    Public Sub New(cache As clsCache)
        Me.InitializeComponent()
        _Cache = cache

    End Sub

    Private Sub OK_Button_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        CheckPasswords()
    End Sub

    Private Sub CheckPasswords()
        Dim currenttext As Security.SecureString = Me.Control_PasswordBox.SecurePassword
        ' Read from the shared member of clsCache, not from the instance given to the constructor.
        Dim adminpass As Security.SecureString = clsCache.AdminPass

        ' Compares the two SecureStrings with the SiMon_Unsafe helper, so no plain string is built
        ' in this method.
        If SiMon_Unsafe.SecureStringComparer.SecureStringEqual(currenttext, adminpass) Then
            Me.DialogResult = True
            Me.Close()
        Else
            MessageBox.Show(SiMon_Languages.Resources.password_not_correct, SiMon_Languages.Resources.password_not_correct, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub Cancel_Button_Clicked(sender As Object, e As System.Windows.RoutedEventArgs)

        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub Window_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs)
        ' Errors from the Enter path are logged instead of leaving the key handler.
        Try
            Select Case e.Key
                Case Is = System.Windows.Input.Key.Enter
                    CheckPasswords()
            End Select
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

End Class
