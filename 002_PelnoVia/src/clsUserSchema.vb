' Pairs a user ID with a schema ID under its own ID, plus an istOnline value. Its properties are
' plain auto-properties.
Imports System.ComponentModel
Imports SiMon_Logging

Public Class clsUserSchema
    Implements INotifyPropertyChanged

#Region "Notify Changes"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region

    Public Property ID As Long
    Public Property userID As Long
    Public Property schemaID As Long
    Public Property istOnline As Long

End Class
