' Modal dialog for editing one string. OK copies the text into CurrentValue and sets DialogResult
' True. Cancel sets it False and leaves CurrentValue at its starting value, so callers should read
' it after ShowDialog returns True.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports MahApps.Metro.Controls
Imports System.Windows.Threading
Imports MahApps.Metro.IconPacks
Imports SiMon.Connection.Server

Partial Public Class winStringEdit
    Public CurrentValue As String = ""

    ''' <summary>
    ''' Private, so the dialog is always created with a starting value.
    ''' </summary>
    Private Sub New()

        InitializeComponent()

    End Sub

    Public Sub New(input As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        CurrentValue = input

        tbString.Text = CurrentValue

    End Sub

    Private Sub btOk_Click(sender As Object, e As RoutedEventArgs) Handles btOk.Click
        Try
            CurrentValue = tbString.Text
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btAbbruch_Click(sender As Object, e As RoutedEventArgs) Handles btAbbruch.Click
        Try
            Me.DialogResult = False
            Me.Close()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
End Class
