' Holds the configuration objects for S7 data block access: write entries, read main entries, and
' the read sub entries grouped under each main entry. Each class keeps its values behind
' properties whose setters raise PropertyChanged, so bound views and listeners see edits. A
' clsConfigS7ReadMainConfig holds its sub entries in ReadSubConfigs, and each sub entry can point
' back to it through Parent. Write and read main entries point to a clsConfigS7Base instead.
' ShouldBeAktiv derives a main entry's active state from its sub entries, and
' clsConfigS7WriteConfig can forward another object's change notification as its own DoSome event.
Imports System.ComponentModel
Imports System.Collections.ObjectModel

''' <summary>
''' One S7 write target, given by a data block number, a byte Position, a BitPosition and a value
''' type, plus a link to a clsDataKonfig held as the realDKRef object or named by the refDKsName
''' string.
''' </summary>
Public Class clsConfigS7WriteConfig
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with the given name. When the name is left out it is Nothing, which
    ''' listeners conventionally read as all properties having changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Passes this instance to subscribers, so one handler can serve many write entries and still
    ''' know which one fired.
    ''' </summary>
    Public Event DoSome(ByVal MyRef As clsConfigS7WriteConfig)

    ''' <summary>
    ''' Has the PropertyChangedEventHandler signature, so it can be attached to another object's
    ''' PropertyChanged. It ignores sender and e and re-raises the change as DoSome(Me).
    ''' </summary>
    Public Sub RaiseDKChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        RaiseEvent DoSome(Me)
    End Sub

    Private _Parent As clsConfigS7Base
    Public Property Parent() As clsConfigS7Base
        Get
            Return _Parent
        End Get
        Set(ByVal value As clsConfigS7Base)
            _Parent = value
            ' GetCurrentMethod returns the running accessor, so the name sent is the setter's
            ' method name, such as set_Parent, rather than Parent. Every notifying setter in this
            ' file uses the same pattern, so listeners that filter by property name must expect
            ' that form.
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property
    Private _realDKRef As clsDataKonfig

    Public Property realDKRef() As clsDataKonfig
        Get
            Return _realDKRef
        End Get
        Set(ByVal value As clsDataKonfig)
            _realDKRef = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _DBNumber As Integer
    Public Property DBNumber() As Integer
        Get
            Return _DBNumber
        End Get
        Set(ByVal value As Integer)
            _DBNumber = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property
    Private _Position As Integer
    Public Property Position() As Integer
        Get
            Return _Position
        End Get
        Set(ByVal value As Integer)
            _Position = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property
    Private _BitPosition As Integer
    Public Property BitPosition() As Integer
        Get
            Return _BitPosition
        End Get
        Set(ByVal value As Integer)
            _BitPosition = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property
    Private _Typ As S7Types
    Public Property Typ() As S7Types
        Get
            Return _Typ
        End Get
        Set(ByVal value As S7Types)
            _Typ = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    'Gespeicherte S7 Objekte
    Private _refDKsName As String
    Public Property refDKsName() As String
        Get
            Return _refDKsName
        End Get
        Set(ByVal value As String)
            _refDKsName = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    ''' <summary>
    ''' Stored as an Integer flag rather than a Boolean. On the read side, ShouldBeAktiv counts a
    ''' sub entry as active only when its flag is exactly 1.
    ''' </summary>
    Private _istAktiv As Integer
    Public Property istAktiv() As Integer
        Get
            Return _istAktiv
        End Get
        Set(ByVal value As Integer)
            _istAktiv = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _ID As Long
    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(ByVal value As Long)
            _ID = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _refsName As String
    Public Property refsName() As String
        Get
            Return _refsName
        End Get
        Set(ByVal value As String)
            _refsName = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property
End Class

''' <summary>
''' Read main entry for one data block. DBNumber and BufferSize describe the block, and
''' ReadSubConfigs lists the individual values taken from it.
''' </summary>
Public Class clsConfigS7ReadMainConfig
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Public field created together with the instance, so it is empty but not Nothing unless a
    ''' caller reassigns it. Adding an entry here does not set that entry's Parent, so callers keep
    ''' both links in step themselves.
    ''' </summary>
    Public ReadSubConfigs As New ObservableCollection(Of clsConfigS7ReadSubConfig)

    Private _Parent As clsConfigS7Base
    Public Property Parent() As clsConfigS7Base
        Get
            Return _Parent
        End Get
        Set(ByVal value As clsConfigS7Base)
            _Parent = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _DBNumber As Integer
    Public Property DBNumber() As Integer
        Get
            Return _DBNumber
        End Get
        Set(ByVal value As Integer)
            _DBNumber = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _BufferSize As Integer
    Public Property BufferSize() As Integer
        Get
            Return _BufferSize
        End Get
        Set(ByVal value As Integer)
            _BufferSize = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _istAktiv As Integer
    Public Property istAktiv() As Integer
        Get
            Return _istAktiv
        End Get
        Set(ByVal value As Integer)
            _istAktiv = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property
    ''' <summary>
    ''' Returns True when at least one sub entry has istAktiv = 1, whatever this entry's own
    ''' istAktiv is. For example, subs with 0, 2 and 1 give True, while subs with 0 and 2 give
    ''' False. An empty collection gives False.
    ''' </summary>
    Public Function ShouldBeAktiv() As Boolean
        Try
            If ReadSubConfigs.Where(Function(x) x.istAktiv = 1).Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
        ' Reached only when evaluating the sub entries throws, for example on a Nothing item whose
        ' istAktiv cannot be read. The error is logged and the result falls back to this entry's
        ' own flag, where any nonzero value counts as active.
        Return _istAktiv <> 0
    End Function
    Private _ID As Long
    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(ByVal value As Long)
            _ID = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _refsName As String
    Public Property refsName() As String
        Get
            Return _refsName
        End Get
        Set(ByVal value As String)
            _refsName = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property
End Class

''' <summary>
''' One value inside a read main entry's block, located by Position and BitPosition and typed by
''' Typ. It links to its main entry through Parent and to a clsDataKonfig either as the refDK object
''' or by name through refDKsName.
''' </summary>
Public Class clsConfigS7ReadSubConfig
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Private _Parent As clsConfigS7ReadMainConfig
    Public Property Parent() As clsConfigS7ReadMainConfig
        Get
            Return _Parent
        End Get
        Set(ByVal value As clsConfigS7ReadMainConfig)
            _Parent = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _Position As Integer
    Public Property Position() As Integer
        Get
            Return _Position
        End Get
        Set(ByVal value As Integer)
            _Position = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property
    Private _BitPosition As Integer
    Public Property BitPosition() As Integer
        Get
            Return _BitPosition
        End Get
        Set(ByVal value As Integer)
            _BitPosition = value
        End Set
    End Property
    Private _Typ As S7Types
    Public Property Typ() As S7Types
        Get
            Return _Typ
        End Get
        Set(ByVal value As S7Types)
            _Typ = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    'Gespeicherte S7 Objekte
    Private _refDKsName As String
    Public Property refDKsName() As String
        Get
            Return _refDKsName
        End Get
        Set(ByVal value As String)
            _refDKsName = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _refDK As clsDataKonfig
    Public Property refDK() As clsDataKonfig
        Get
            Return _refDK
        End Get
        Set(ByVal value As clsDataKonfig)
            _refDK = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _istAktiv As Integer
    Public Property istAktiv() As Integer
        Get
            Return _istAktiv
        End Get
        Set(ByVal value As Integer)
            _istAktiv = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _ID As Long
    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(ByVal value As Long)
            _ID = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    Private _refsName As String
    Public Property refsName() As String
        Get
            Return _refsName
        End Get
        Set(ByVal value As String)
            _refsName = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property

    ''' <summary>
    ''' Held as a Long, while a main entry's DBNumber is an Integer. Copying a value above
    ''' Integer.MaxValue from here into DBNumber overflows.
    ''' </summary>
    Private _refDBNumber As Long
    Public Property refDBNumber() As Long
        Get
            Return _refDBNumber
        End Get
        Set(ByVal value As Long)
            _refDBNumber = value
            NotifyPropertyChanged(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Set
    End Property
End Class
