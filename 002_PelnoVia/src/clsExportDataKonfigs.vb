' Holds one data configuration entry, the element type of clsExport.TargetDataKonfigs, with
' setters that store the value and raise PropertyChanged. Unlike clsExport, it implements no
' IDevOpsChangeable and marks no property for shallow comparison.
Imports System.ComponentModel

Public Class clsExportDataKonfigs
    Implements INotifyPropertyChanged

    Public Sub New()

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' All three setters call this with a Nothing name, so listeners refresh every property.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Property ID As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_ID As Long
    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_sName As String
    Public Property refExport As String
        Get
            Return m_refExport
        End Get
        Set(value As String)
            m_refExport = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_refExport As String
End Class
