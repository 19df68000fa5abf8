' Base UserControl that gives derived controls a cache, a dialog service and a preview flag as
' settable properties. It also provides property-change notification and one info tooltip window
' shared by every instance.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls.Primitives
Imports SiMon_CommonControls.WPF.Interfaces.Services

Public Class SimonControlBase
    Inherits UserControl
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' A single window is held for the whole type. ShowSimonInfoWithText only moves it and updates
    ''' its text, and it recreates the window only if the field has become Nothing.
    ''' </summary>
    Private Shared _InfoWin As New winSimonInfoToolTip

#Region "Properties"
    Public Property CacheInstance As clsCache
    Public Property DialogService As IDialogService
    Public Property IsPreviewView As Boolean
#End Region

#Region "Public Functions"
    Public Shared Sub ShowSimonInfoWithText(txt As String, mousePos As Point)
        Try
            If IsNothing(_InfoWin) Then
                _InfoWin = New winSimonInfoToolTip
            End If
            _InfoWin.setText(txt)
            ' The window is placed 15 units up and left of mousePos. The point must therefore be
            ' in the same coordinates as Window.Left and Top.
            _InfoWin.Left = mousePos.X - 15
            _InfoWin.Top = mousePos.Y - 15
            If _InfoWin.Visibility <> Visibility.Visible Then
                _InfoWin.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#End Region
#Region "Public Events"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' When called with no argument from a property setter, CallerMemberName fills in that
    ''' property's name.
    ''' </summary>
    Protected Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

End Class
