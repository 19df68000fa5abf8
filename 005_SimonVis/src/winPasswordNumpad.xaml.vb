' Hosts the ucpwnumpad control, gives it the expected input and display setting, and turns its
' InputDone result into the window's DialogResult. Closing the window stops the control's
' dispatcher timer.
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Controls
Imports SiCore

Public Class winPasswordNumpad
    ''' <summary>
    ''' Private, so callers must supply the expected input.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(input As String, displayInput As Integer)
        InitializeComponent()

        ucpwnumpad.expectedInput = input
        ucpwnumpad.displayInput = displayInput
        AddHandler ucpwnumpad.InputDone, AddressOf ucpwnumpad_done
    End Sub

    Private Sub ucpwnumpad_done(wasSuccessful As Boolean)
        Try
            Try
                Me.DialogResult = wasSuccessful
            Catch notModal As InvalidOperationException
                Me.Close()
            End Try
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        Try
            ucpwnumpad.StopDispatcherTimer()
            ucpwnumpad = Nothing
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


End Class
