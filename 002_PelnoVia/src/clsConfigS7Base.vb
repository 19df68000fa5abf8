' Holds the connection settings of one S7 controller (IP, rack, slot, read interval, activity, ID
' and name) together with its read and write configurations. The setters of all these settings
' except MyGuid raise PropertyChanged. ShouldBeAktiv decides whether the connection is needed from
' its child configurations rather than from its own flag. GetSizeByS7Type gives a per-type size
' that callers add up.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Reflection

Public Class clsConfigS7Base
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Both lists are public fields created with the instance, so they start empty, not Nothing.
    ''' </summary>
    Public ReadConfigs As New ObservableCollection(Of clsConfigS7ReadMainConfig)
    Public WriteConfigs As New ObservableCollection(Of clsConfigS7WriteConfig)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each instance gets a fresh GUID string at construction; the setter can replace it and raises
    ''' no event.
    ''' </summary>
    Private _MyGuid As String = Guid.NewGuid.ToString
    Private _IP As String
    Private _Rack As Integer
    Private _Slot As Integer
    Private _ReadInterval As Integer
    Private _istAktiv As Integer
    Private _ID As Long
    Private _sName As String

    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Property MyGuid As String
        Get
            Return _MyGuid
        End Get
        Set(value As String)
            _MyGuid = value
        End Set
    End Property

    Public Property IP As String
        Get
            Return _IP
        End Get
        Set(value As String)
            _IP = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Property Rack As Integer
        Get
            Return _Rack
        End Get
        Set(value As Integer)
            _Rack = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Property Slot As Integer
        Get
            Return _Slot
        End Get
        Set(value As Integer)
            _Slot = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Property ReadInterval As Integer
        Get
            Return _ReadInterval
        End Get
        Set(value As Integer)
            _ReadInterval = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Property istAktiv As Integer
        Get
            Return _istAktiv
        End Get
        Set(value As Integer)
            _istAktiv = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Property ID As Long
        Get
            Return _ID
        End Get
        Set(value As Long)
            _ID = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Property sName As String
        Get
            Return _sName
        End Get
        Set(value As String)
            _sName = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Function ShouldBeAktiv() As Boolean
        'should be active if any write or read should be active, supplied by main Config
        Try
            ' The result is True as soon as one write config has istAktiv = 1 or one read config
            ' reports ShouldBeAktiv. With both lists empty the result is False, and the
            ' connection's own istAktiv plays no part. Example: no active writes and one active
            ' read gives True.
            If WriteConfigs.Where(Function(x) (x.istAktiv = 1)).Count() <= 0 AndAlso
                ReadConfigs.Where(Function(x) x.ShouldBeAktiv()).Count() <= 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try

        'else:
        Return CBool(_istAktiv)
    End Function

    ''' <summary>
    ''' Maps an S7 type to its size, with Bit counted as 1 like Byte; Word and Int give 2, while
    ''' DWord, DInt and Real give 4. A caller summing Int, Real and Counter gets 2 + 4 + 0 = 6.
    ''' </summary>
    Public Shared Function GetSizeByS7Type(myType As S7Types) As Integer
        Try
            Select Case myType
                Case S7Types._Bit
                    Return 1
                Case S7Types._Byte
                    Return 1
                Case S7Types._Char
                    Return 1
                Case S7Types._Counter
                    Return 0 'not suitable, Word is not the only datatype for Counters. Caller function is using this functions values sum
                Case S7Types._DInt
                    Return 4
                Case S7Types._DWord
                    Return 4
                Case S7Types._Int
                    Return 2
                Case S7Types._Real
                    Return 4
                Case S7Types._Time
                    Return 0 'not suitable
                Case S7Types._Word
                    Return 2
            End Select
        Catch ex As Exception
            LogError(ex, True)
        End Try

        ' Reached for any type not listed in the Select and after a logged exception, so unknown
        ' types also add nothing to a sum.
        Return 0
    End Function

End Class
