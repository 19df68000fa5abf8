Imports System.Windows

''' <summary>
''' Reset page. It only asks for confirmation and raises RequestReset.
''' </summary>
Public Class simonDiagramReset
    Inherits OptionBase

#Region "Properties"


#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Eventhandlers"

    ''' <summary>
    ''' Only a Yes answer raises the reset; choosing No or Cancel, or closing the dialog, leaves
    ''' everything unchanged.
    ''' </summary>
    Private Sub RequestReset_Button_Click(sender As Object, e As RoutedEventArgs)
        'Confirm choice
        If MessageBox.Show(SiMon_Languages.Resources.sure_to_continue__reset_diagram_to_default, SiMon_Languages.Resources.sure_to_continue_, MessageBoxButton.YesNoCancel) = MessageBoxResult.Yes Then
            RaiseRequestReset()
        End If
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Handlers attached here carry out the reset itself; the page passes itself as sender, with
    ''' empty arguments.
    ''' </summary>
    Public Event RequestReset As EventHandler
    Private Sub RaiseRequestReset()
        RaiseEvent RequestReset(Me, EventArgs.Empty)
    End Sub

#End Region

End Class
