' Shows the current and the updated version from a VersionUpdate, and opens clicked hyperlinks
' with the system's default handler. Both versions are properties that raise PropertyChanged, so
' bindings refresh when they are set. The constructor sets each of them once, after
' InitializeComponent.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Navigation
Imports SiMon_CommonControls.WPF.Models
Imports System.Runtime.CompilerServices
Imports System.Diagnostics

Public Class winNewVersionNotification
    Implements INotifyPropertyChanged

    Private _CurrentVersion As Version
    Private _UpdatedVersion As Version

    Public Sub New(updateData As VersionUpdate)
        InitializeComponent()

        CurrentVersion = updateData.CurrentVersion
        UpdatedVersion = updateData.UpdatedVersion
    End Sub

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Try
            ' UseShellExecute True lets the operating system choose the handler for the URL;
            ' without it, .NET Core would try to run the URL as an executable.
            Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True})
        Catch ex As Exception

        End Try

        ' Marking the event handled stops the Hyperlink from also navigating inside the window. An
        ' error while starting the process is swallowed, so the window stays open either way.
        e.Handled = True
    End Sub

    Public Property CurrentVersion As Version
        Get
            Return _CurrentVersion
        End Get
        Set(value As Version)
            _CurrentVersion = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property UpdatedVersion As Version
        Get
            Return _UpdatedVersion
        End Get
        Set(value As Version)
            _UpdatedVersion = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
