' A BackgroundWorker subclass that adds a plain maybeBusy flag. Its setter raises no
' PropertyChanged notification.
Imports System.ComponentModel

Public Class clsBWFormeln
    Inherits BackgroundWorker
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private m_maybeBusy As Boolean
    Public Property maybeBusy() As Boolean
        Get
            Return m_maybeBusy
        End Get
        Set(ByVal Value As Boolean)
            m_maybeBusy = Value
        End Set
    End Property

End Class
