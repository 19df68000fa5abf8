' Wraps a BackgroundWorker for one macro, rule or formula job, bundling a reference name, the job
' kind, the item being processed and two callbacks. The constructor wires the worker's DoWork and
' RunWorkerCompleted events to private handlers. These forward to the callbacks with the wrapper
' as sender, so a callback can read WorkingItem, MyGUID and the cancellation state from it.
' Callers start and stop the job through RunWorkerAsync and CancelAsync. Each instance receives
' its own GUID when created.
Option Explicit On
Option Strict On

Imports Microsoft.VisualBasic
Imports System.ComponentModel

Public Class clsSiMonMFRBackgroundWorker
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    Private Sub OnPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional name As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Enum enumMFRType
        unknown
        macro
        regel
        formel
    End Enum

    Private Shared GUIDLock As New Object

    Public Delegate Sub DelBWDoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
    Public Delegate Sub DelBWCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

#Disable Warning IDE1006

    ''' <summary>
    ''' BWCancellationPending and BWIsBusy dereference MyBW without a null check, so they depend on
    ''' the worker the public constructor creates.
    ''' </summary>
    Private Sub New()
        ' Absichtlich gesetzet, nur Standardkonstruktor verbergen
        ' damit wir immer alle Felder im parametrisierten Konstruktor aufrufen
    End Sub

    Public Sub New(p_refsname As String, p_mfrtype As enumMFRType, p_workingItem As Object, p_doWorkCallback As DelBWDoWork, p_completedCallBack As DelBWCompleted)

        Me.RefSName = p_refsname
        Me.MFRType = p_mfrtype
        Me.WorkingItem = p_workingItem
        Me.DoWorkCallback = p_doWorkCallback
        Me.CompletedCallback = p_completedCallBack
        Me.MyBW = New BackgroundWorker
        ' Without this flag, CancelAsync would throw InvalidOperationException. With it,
        ' CancelAsync only sets CancellationPending, which the DoWork callback has to check
        ' itself.
        Me.MyBW.WorkerSupportsCancellation = True

        AddHandler MyBW.DoWork, AddressOf InvokeDoWork
        AddHandler MyBW.RunWorkerCompleted, AddressOf InvokeCompleted

    End Sub

    Public Sub RunWorkerAsync()
        ' Does nothing if MyBW has been set to Nothing. BackgroundWorker throws
        ' InvalidOperationException if it is started again while still busy.
        MyBW?.RunWorkerAsync()
    End Sub

    Public Sub RunWorkerAsync(argument As Object)
        MyBW?.RunWorkerAsync(argument)
    End Sub

    Public Sub CancelAsync()
        MyBW?.CancelAsync()
    End Sub

    ''' <summary>
    ''' Passes the wrapper instead of the BackgroundWorker as sender. Because e is the same
    ''' DoWorkEventArgs, setting e.Result or e.Cancel in the callback reaches RunWorkerCompleted.
    ''' </summary>
    Private Sub InvokeDoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Raise the event ...
        Me.DoWorkCallback?.Invoke(Me, e)

    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the thread that called RunWorkerAsync when that thread has a
    ''' synchronization context, such as the UI thread.
    ''' </summary>
    Private Sub InvokeCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Raise the event ...
        Me.CompletedCallback?.Invoke(Me, e)
    End Sub

    ''' <summary>
    ''' The shared lock serializes GUID creation across all instances. It is called once per
    ''' instance, from the _MyGUID field initializer.
    ''' </summary>
    Private Shared Function GenGUID() As Guid
        SyncLock GUIDLock
            Return Guid.NewGuid
        End SyncLock
    End Function

#Enable Warning IDE1006

    Public ReadOnly Property MyGUID() As Guid
        Get
            Return _MyGUID
        End Get
    End Property
    ''' <summary>
    ''' Assigned at construction and read-only afterwards, so it identifies this wrapper for its
    ''' whole lifetime.
    ''' </summary>
    Private ReadOnly _MyGUID As Guid = GenGUID()

    Public Property RefSName As String
        Get
            Return _RefSName
        End Get
        Set(ByVal value As String)
            _RefSName = value
            OnPropertyChanged("RefSName")
        End Set
    End Property
    Private _RefSName As String

    Public Property MFRType() As enumMFRType
        Get
            Return _MFRType
        End Get
        Set(ByVal value As enumMFRType)
            _MFRType = value
            OnPropertyChanged("MFRType")
        End Set
    End Property
    Private _MFRType As enumMFRType = enumMFRType.unknown

    Public Property MyBW() As BackgroundWorker
        Get
            Return _MyBW
        End Get
        Set(ByVal value As BackgroundWorker)
            ' Replacing MyBW does not move the DoWork and RunWorkerCompleted handlers, which stay
            ' attached to the worker created in the constructor.
            _MyBW = value
            OnPropertyChanged("MyBW")
        End Set
    End Property
    Private _MyBW As BackgroundWorker

    Public ReadOnly Property BWCancellationPending() As Boolean
        Get
            Return MyBW.CancellationPending
        End Get
    End Property

    Public ReadOnly Property BWIsBusy() As Boolean
        Get
            Return MyBW.IsBusy
        End Get
    End Property

    ' expose the state of your working item (and its type) as properties.
    Public Property MaybeBusy() As Boolean
        Get
            Return _MaybeBusy
        End Get
        Set(ByVal value As Boolean)
            _MaybeBusy = value
            OnPropertyChanged("MaybeBusy")
        End Set
    End Property
    Private _MaybeBusy As Boolean
    Public Property WorkingItem() As Object
        Get
            Return _WorkingItem
        End Get
        Set(ByVal value As Object)
            _WorkingItem = value
            OnPropertyChanged("WorkingItem")
        End Set
    End Property
    Private _WorkingItem As Object

    Public Property DoWorkCallback() As DelBWDoWork
        Get
            Return _DoWorkCallback
        End Get
        Set(ByVal value As DelBWDoWork)
            _DoWorkCallback = value
            OnPropertyChanged("DoWorkCallback")
        End Set
    End Property
    Private _DoWorkCallback As DelBWDoWork

    Public Property CompletedCallback() As DelBWCompleted
        Get
            Return _CompletedCallback
        End Get
        Set(ByVal value As DelBWCompleted)
            _CompletedCallback = value
            OnPropertyChanged("CompletedCallback")
        End Set
    End Property
    Private _CompletedCallback As DelBWCompleted

End Class
