Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports MahApps.Metro.Controls
Imports System.Windows.Threading
Imports MahApps.Metro.IconPacks
Imports SiMon.Connection.Server

Partial Public Class winSimonInfoToolTip
    ''' <summary>
    '''     Sichert die Veränderung der Sichtbarkeit bei Fokusabgabe
    ''' </summary>
    ''' <param name="sender">Wird nicht verwendet</param>
    ''' <param name="e">Wird nicht verwendet</param>
    Private Sub Window_MouseLeave(sender As Object, e As MouseEventArgs)
        ' Collapses rather than closes, so the same window can be shown again with new text.
        Try
            Me.Visibility = Visibility.Collapsed
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    '''     Aufrufen bei Änderung der Visibility: Kopieren-Text zurücksetzen
    ''' </summary>
    Private Sub VisChange() Handles Me.IsVisibleChanged
        ' Resets the copy label whenever visibility changes, so a green or red result from an
        ' earlier copy does not carry over.
        Try
            lbCopy.Foreground = Brushes.Black
        Catch ex As Exception

        End Try
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


    Public Sub setText(txt As String)
        Try
            lbMain.Text = txt
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Green marks a successful copy; red marks any exception from the clipboard call.
    ''' </summary>
    Private Sub Label_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Try
            System.Windows.Clipboard.SetText(lbMain.Text)
            lbCopy.Foreground = Brushes.Green
        Catch ex As Exception
            lbCopy.Foreground = Brushes.Red
        End Try
    End Sub
End Class
