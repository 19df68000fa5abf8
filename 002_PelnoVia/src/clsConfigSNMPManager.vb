' Holds SNMP manager settings as plain data: one clsConfigSNMPManager per agent, with connection,
' polling and version values, plus two lists of clsConfigSNMPManagerItem entries for read and
' write addresses. Neither class raises change notifications. Only the two address lists are
' observable collections, so additions and removals can be watched but edits to scalar properties
' cannot. Each item links an OID to a clsDataKonfig, held either in DK or by name in DKName, and
' carries a countdown value next to its settings.
Imports System.Collections.ObjectModel
Public Class clsConfigSNMPManager
    Private _ipadresse As String
    Private _port As Integer
    Private _community As String
    Private _aktiv As Integer
    Private _sname As String
    Private _bez As String
    Private _interval As Integer
    Private _timeout As Integer
    Private _version As String

    ''' <summary>
    ''' Both lists are created with the instance, so a new manager starts with two empty lists
    ''' rather than Nothing. The setters below replace the whole collection object, so anyone still
    ''' holding the old list does not see the new one.
    ''' </summary>
    Private _ReadAddrs As New ObservableCollection(Of clsConfigSNMPManagerItem)
    Private _WriteAddrs As New ObservableCollection(Of clsConfigSNMPManagerItem)


    Property IPadresse() As String
        Get
            Return _ipadresse
        End Get
        Set(ByVal value As String)
            _ipadresse = value
        End Set
    End Property
    Property Port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal value As Integer)
            _port = value
        End Set
    End Property
    Property Community() As String
        Get
            Return _community
        End Get
        Set(ByVal value As String)
            _community = value
        End Set
    End Property
    Property Aktiv() As Integer
        Get
            Return _aktiv
        End Get
        Set(ByVal value As Integer)
            _aktiv = value
        End Set
    End Property
    Property SName() As String
        Get
            Return _sname
        End Get
        Set(ByVal value As String)
            _sname = value
        End Set
    End Property
    Property Bez() As String
        Get
            Return _bez
        End Get
        Set(ByVal value As String)
            _bez = value
        End Set
    End Property
    Property Interval() As Integer
        Get
            Return _interval
        End Get
        Set(ByVal value As Integer)
            _interval = value
        End Set
    End Property

    Property Timeout() As Integer
        Get
            Return _timeout
        End Get
        Set(ByVal value As Integer)
            _timeout = value
        End Set
    End Property

    Property Version() As String
        Get
            Return _version
        End Get
        Set(ByVal value As String)
            _version = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live collection rather than a copy, so callers that add or remove items change
    ''' this manager's list directly.
    ''' </summary>
    Property ReadAddrs() As ObservableCollection(Of clsConfigSNMPManagerItem)
        Get
            Return _ReadAddrs
        End Get
        Set(ByVal value As ObservableCollection(Of clsConfigSNMPManagerItem))
            _ReadAddrs = value
        End Set
    End Property

    Property WriteAddrs() As ObservableCollection(Of clsConfigSNMPManagerItem)
        Get
            Return _WriteAddrs
        End Get
        Set(ByVal value As ObservableCollection(Of clsConfigSNMPManagerItem))
            _WriteAddrs = value
        End Set
    End Property
End Class

''' <summary>
''' One SNMP address entry: the OID, its link to a clsDataKonfig by name or by object, and per-entry
''' Timeout, Teiler and cycle values.
''' </summary>
Public Class clsConfigSNMPManagerItem
    Private _dkName As String
    Private _refsname As String
    Private _oid As String
    Private _cyclesinterval As Integer
    ''' <summary>
    ''' Timeout starts at 0 and Teiler at 1 when they are not set. The other Integer fields start at
    ''' 0, and the strings start as Nothing.
    ''' </summary>
    Private _timeout As Integer = 0
    Private _Teiler As Integer = 1

    'Muss ich mir merken
    Private _cycleCountDown As Integer
    Private _dk As clsDataKonfig

    Public Property DKName() As String
        Get
            Return _dkName
        End Get

        Set(ByVal value As String)
            _dkName = value
        End Set
    End Property

    Public Property RefSName() As String
        Get
            Return _refsname
        End Get

        Set(ByVal value As String)
            _refsname = value
        End Set
    End Property

    Public Property Oid() As String
        Get
            Return _oid
        End Get
        Set(ByVal value As String)
            _oid = value
        End Set
    End Property

    Public Property Cyclesinterval() As Integer
        Get
            Return _cyclesinterval
        End Get
        Set(ByVal value As Integer)
            _cyclesinterval = value
        End Set
    End Property

    Public Property Timeout() As Integer
        Get
            Return _timeout
        End Get
        Set(ByVal value As Integer)
            _timeout = value
        End Set
    End Property

    Public Property Teiler() As Integer
        Get
            Return _Teiler
        End Get
        Set(ByVal value As Integer)
            _Teiler = value
        End Set
    End Property

    ''' <summary>
    ''' A plain Integer with no bounds that starts at 0 and is set and read directly by callers. Any
    ''' counting down to or past zero follows their rules, not this class's.
    ''' </summary>
    Public Property CycleCountDown() As Integer
        Get
            Return _cycleCountDown
        End Get
        Set(ByVal value As Integer)
            _cycleCountDown = value
        End Set
    End Property

    Public Property DK() As clsDataKonfig
        Get
            Return _dk
        End Get
        Set(ByVal value As clsDataKonfig)
            _dk = value
        End Set
    End Property
End Class
