' Base for the option pages shown by the hamburger menu. Subclasses report busy state and short
' messages through the Busy and ToastNotification events, using the two protected Raise helpers.
' They receive the host's developer-mode state through the DeveloperModeActive dependency
' property, which the host binds.
Imports System.Windows
Imports System.Windows.Controls

Public Class OptionBase
    Inherits SimonControlBase

    Public Event Busy As EventHandler(Of BusyEventArgs)
    Public Event ToastNotification As EventHandler(Of ToastNotificationEventArgs)

    ''' <summary>
    ''' Defaults to False. The change callback forwards every value change as a plain
    ''' property-changed notification.
    ''' </summary>
    Public Shared ReadOnly DeveloperModeActiveProperty As DependencyProperty =
                           DependencyProperty.Register("DeveloperModeActive", GetType(Boolean), GetType(OptionBase),
                                                       New FrameworkPropertyMetadata(False,
                                                                                     FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                     AddressOf DeveloperModeActiveChanged))

    Protected Sub RaiseBusy(isBusy As Boolean, Optional message As String = "")
        RaiseEvent Busy(Me, New BusyEventArgs(isBusy, message))
    End Sub

    Protected Sub RaiseToastNotification(message As String)
        RaiseEvent ToastNotification(Me, New ToastNotificationEventArgs(message))
    End Sub

    Public Property DeveloperModeActive As Boolean
        Get
            Return GetValue(DeveloperModeActiveProperty)
        End Get

        Set(ByVal value As Boolean)
            SetValue(DeveloperModeActiveProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Repeats the change through RaisePropertyChanged, so listeners of the control's own
    ''' notification also see updates that arrive through the binding.
    ''' </summary>
    Private Shared Sub DeveloperModeActiveChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If d IsNot Nothing AndAlso TypeOf d Is OptionBase Then
            CType(d, OptionBase).RaisePropertyChanged("DeveloperModeActive")
        End If
    End Sub
End Class
