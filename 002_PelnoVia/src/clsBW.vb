Imports System.ComponentModel
Imports System.Threading.Thread

''' <summary>
''' BackgroundWorker that also carries a UniqueID and a macro reference. Neither setter raises
''' PropertyChanged.
''' </summary>
Public Class clsBW
    Inherits BackgroundWorker
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Satisfies INotifyPropertyChanged, so data-binding code can subscribe to this worker like any
    ''' other bindable object.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        ' When info is left out, the event carries Nothing as the property name, which binding
        ' clients treat as all properties having changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Stays Nothing until UniqueID is assigned.
    ''' </summary>
    Private m_UniqueID As String
    Public Property UniqueID() As String
        Get
            Return m_UniqueID
        End Get
        Set(ByVal Value As String)
            m_UniqueID = Value
        End Set
    End Property


    ''' <summary>
    ''' Stays Nothing until refMacro is assigned.
    ''' </summary>
    Private m_refMacro As String
    Public Property refMacro() As String
        Get
            Return m_refMacro
        End Get
        Set(ByVal Value As String)
            m_refMacro = Value
        End Set
    End Property

End Class
