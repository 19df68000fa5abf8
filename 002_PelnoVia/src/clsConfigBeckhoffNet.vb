' Holds the settings for one Beckhoff net connection. These are the net id, separate read and
' write ports, index groups and offsets, an interval and cycle values, a read/write order, and the
' lists of clsConfigBeckhoffBlock entries to read and to write. Group and offset are stored as
' hexadecimal text. Each of their setters also converts the text into a public UInt32 field, so
' the numeric form is always taken from the last text assigned. For DevOps saving the connection
' is identified by sName, which SetIdentifier can replace.
Option Explicit On
Option Strict On
Option Infer On

Public Class clsConfigBeckhoffNet
    Implements IDevOpsChangeable


    ''' <summary>
    ''' Both lists stay Nothing until assigned. The getters return the stored list itself, so
    ''' changes a caller makes to it show up here.
    ''' </summary>
    Private _ReadBlock As List(Of clsConfigBeckhoffBlock)
    Private _WriteBlock As List(Of clsConfigBeckhoffBlock)

    Private _Aktiv As Integer
    Private _sname As String = ""
    Private _BeckhoffNetId As String = ""
    Private _ReadPort As Integer
    Private _WritePort As Integer
    Private _ReadGrp As String = ""
    ''' <summary>
    ''' Recomputed only when ReadGrp is set. The same pairing holds for WriteGrpUInt32,
    ''' ReadOfsUInt32 and WriteOfsUInt32 with their text properties.
    ''' </summary>
    Public ReadGrpUInt32 As UInt32
    Private _WriteGrp As String = ""
    Public WriteGrpUInt32 As UInt32
    Private _ReadOfs As String = ""
    Public ReadOfsUInt32 As UInt32
    Private _WriteOfs As String = ""
    Public WriteOfsUInt32 As UInt32

    Private _interval As Integer

    Private _ReadCycle As Integer
    Private _WriteCycle As Integer

    ''' <summary>
    ''' Defaults to "rw" for a net built in code.
    ''' </summary>
    Private _RWorder As String = "rw"

    Property ReadBlock() As List(Of clsConfigBeckhoffBlock)
        Get
            ReadBlock = _ReadBlock
        End Get
        Set(ByVal Value As List(Of clsConfigBeckhoffBlock))
            _ReadBlock = Value
        End Set
    End Property

    Property WriteBlock() As List(Of clsConfigBeckhoffBlock)
        Get
            WriteBlock = _WriteBlock
        End Get

        Set(ByVal Value As List(Of clsConfigBeckhoffBlock))
            _WriteBlock = Value
        End Set
    End Property

    Property Aktiv() As Integer
        Get
            Aktiv = _Aktiv
        End Get
        Set(ByVal Value As Integer)
            _Aktiv = Value
        End Set
    End Property

    Property sName() As String
        Get
            sName = _sname
        End Get
        Set(ByVal Value As String)
            _sname = Value
        End Set
    End Property

    Property BeckhoffNetId() As String
        Get
            BeckhoffNetId = _BeckhoffNetId
        End Get
        Set(ByVal Value As String)
            _BeckhoffNetId = Value
        End Set
    End Property

    Property ReadPort() As Integer
        Get
            ReadPort = _ReadPort
        End Get
        Set(ByVal Value As Integer)
            _ReadPort = Value
        End Set
    End Property

    Property WritePort() As Integer
        Get
            WritePort = _WritePort
        End Get
        Set(ByVal Value As Integer)
            _WritePort = Value
        End Set
    End Property

    Property ReadGrp() As String
        Get
            ReadGrp = _ReadGrp
        End Get
        Set(ByVal Value As String)
            _ReadGrp = Value
            ' Parsed as hexadecimal, e.g. "F020" gives 61472. Empty text gives 0. Other text that
            ' is not hex, or that exceeds UInt32, throws.
            ReadGrpUInt32 = If(String.IsNullOrEmpty(_ReadGrp), 0UI, Convert.ToUInt32(_ReadGrp, 16))
        End Set
    End Property

    Property WriteGrp() As String
        Get
            WriteGrp = _WriteGrp
        End Get
        Set(ByVal Value As String)
            _WriteGrp = Value
            ' Same hexadecimal rule as ReadGrp. An empty or Nothing text gives 0, and non-hex text
            ' throws before the number is stored.
            WriteGrpUInt32 = If(String.IsNullOrEmpty(_WriteGrp), 0UI, Convert.ToUInt32(_WriteGrp, 16))
        End Set
    End Property

    Property ReadOfs() As String
        Get
            ReadOfs = _ReadOfs
        End Get
        Set(ByVal Value As String)
            _ReadOfs = Value
            ' For example, "1A" gives 26. The text field is assigned before the conversion, so on
            ' a throw the text is already replaced while ReadOfsUInt32 keeps its old value.
            ReadOfsUInt32 = If(String.IsNullOrEmpty(_ReadOfs), 0UI, Convert.ToUInt32(_ReadOfs, 16))
        End Set
    End Property

    Property WriteOfs() As String
        Get
            WriteOfs = _WriteOfs
        End Get
        Set(ByVal Value As String)
            _WriteOfs = Value
            WriteOfsUInt32 = If(String.IsNullOrEmpty(_WriteOfs), 0UI, Convert.ToUInt32(_WriteOfs, 16))
        End Set
    End Property

    Property interval() As Integer
        Get
            interval = _interval
        End Get
        Set(ByVal Value As Integer)
            _interval = Value
        End Set
    End Property

    Property ReadCycle() As Integer
        Get
            Return _ReadCycle
        End Get
        Set(ByVal value As Integer)
            _ReadCycle = value
        End Set
    End Property

    Property WriteCycle() As Integer
        Get
            Return _WriteCycle
        End Get
        Set(ByVal value As Integer)
            _WriteCycle = value
        End Set
    End Property

    Property RWorder() As String
        Get
            Return _RWorder
        End Get
        Set(ByVal value As String)
            _RWorder = value
        End Set
    End Property

    ''' <summary>
    ''' The identifier is the name rather than a numeric id, so renaming the net changes its
    ''' identity for saving.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' Nothing or an empty array leaves the name unchanged. Only the first value is used and
        ' any further values are ignored.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        sName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.BeckhoffNet
    End Function
End Class
