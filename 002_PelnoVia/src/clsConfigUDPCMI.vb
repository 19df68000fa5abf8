' Describes one UDP CMI data point: where it lives (ipadresse, knoten, pdo), whether it is analog
' or digital, a raw flag and value, and whether it is active. It also holds the last values seen
' or sent at run time. Through IDevOpsChangeable, other code can identify, compare and classify
' entries: GetIdentifier builds a key from seven settings, ShallowEquals passes the comparison to
' ShallowCompareHelper, and GetDevOpsSaveType reports CMIUDP. The lastValue properties and the
' DataKonfig link are not part of that identity.
Imports System.ComponentModel


Public Class clsConfigUDPCMI
    Implements IDevOpsChangeable(Of clsConfigUDPCMI)


    ''' <summary>
    ''' The Description attributes give the display text. The underlying values are 0 for analog and
    ''' 1 for digital, so an unset analogdigital reads as analog.
    ''' </summary>
    Public Enum CMIvalueType

        <Description("Analog")> analog
        <Description("Digital")> digital

    End Enum

    ''' <summary>
    ''' Same pattern as CMIvalueType: read is 0 and write is 1, each with its own Description text.
    ''' </summary>
    Public Enum CMIReadWrite

        <Description("Read")> read
        <Description("Write")> write

    End Enum


    Private _ipadresse As String
    ''' <summary>
    ''' Byte fields hold 0 to 255. Assigning a larger Integer to knoten or pdo raises
    ''' OverflowException under VB's default overflow checking.
    ''' </summary>
    Private _knoten As Byte
    Private _pdo As Byte
    Private _analogdigital As CMIvalueType
    Private _raw As Integer
    Private _raw_value As Double
    Private _aktiv As Integer
    Private _refSName As String

    Private _DataKonfig As clsDataKonfig
    Private _lastValueNumeric As Double
    Private _lastValueInt As Integer
    Private _lastValueBool As Integer
    Private _lastValueText As String
    ''' <summary>
    ''' Starts at a fixed past value parsed by CDate rather than at Date.MinValue.
    ''' </summary>
    Private _lastValueWrite As Date = CDate("01.01.2000")

#Region "IDevOpsChangeable Implementations"
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsConfigUDPCMI).GetIdentifier
        ' Joins seven settings with the #~#~# separator, writing the enum by its name. For
        ' example, refSName T1, ipadresse hostA, knoten 2, pdo 3, digital, raw 0 and aktiv 1 give
        ' T1#~#~#hostA#~#~#2#~#~#3#~#~#digital#~#~#0#~#~#1. raw_value is not part of the key, so
        ' two entries that differ only there produce the same identifier.
        Return $"{refSName}#~#~#{ipadresse}#~#~#{knoten}#~#~#{pdo}#~#~#{analogdigital}#~#~#{raw}#~#~#{aktiv}"
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsConfigUDPCMI).SetIdentifier

    End Sub

    Public Function ShallowEquals(other As clsConfigUDPCMI) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigUDPCMI).ShallowEquals
        ' Returns either OneOf True when the helper finds the two objects equal, or an
        ' UnequalPropertyValueInfo describing a difference it found.
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsConfigUDPCMI).GetDevOpsSaveType
        Return DevOpsSaveType.CMIUDP
    End Function
#End Region


    ''' <summary>
    ''' The eight settings from here down to refSName carry ShallowEqualProperty(True, False).
    ''' DataKonfig and the lastValue properties below do not.
    ''' </summary>
    <ShallowEqualProperty(True, False)> Public Property ipadresse() As String
        Get
            Return _ipadresse
        End Get
        Set(ByVal value As String)
            _ipadresse = value
        End Set
    End Property

    <ShallowEqualProperty(True, False)> Public Property knoten() As Byte
        Get
            Return _knoten
        End Get
        Set(ByVal value As Byte)
            _knoten = value
        End Set
    End Property
    <ShallowEqualProperty(True, False)> Public Property pdo() As Byte
        Get
            Return _pdo
        End Get
        Set(ByVal value As Byte)
            _pdo = value
        End Set
    End Property

    <ShallowEqualProperty(True, False)> Public Property analogdigital() As CMIvalueType
        Get
            Return _analogdigital
        End Get
        Set(ByVal value As CMIvalueType)
            _analogdigital = value
        End Set
    End Property

    <ShallowEqualProperty(True, False)> Public Property raw() As Integer
        Get
            Return _raw
        End Get
        Set(ByVal value As Integer)
            _raw = value
        End Set
    End Property

    <ShallowEqualProperty(True, False)> Public Property raw_value() As Double
        Get
            Return _raw_value
        End Get
        Set(ByVal value As Double)
            _raw_value = value
        End Set
    End Property

    <ShallowEqualProperty(True, False)> Public Property aktiv() As Integer
        Get
            Return _aktiv
        End Get
        Set(ByVal value As Integer)
            _aktiv = value
        End Set
    End Property


    <ShallowEqualProperty(True, False)> Public Property refSName() As String
        Get
            Return _refSName
        End Get
        Set(ByVal value As String)
            _refSName = value
        End Set
    End Property

    Public Property DataKonfig() As clsDataKonfig
        Get
            Return _DataKonfig
        End Get
        Set(ByVal value As clsDataKonfig)
            _DataKonfig = value
        End Set
    End Property

    Public Property lastValueNumeric() As Double
        Get
            Return _lastValueNumeric
        End Get
        Set(ByVal value As Double)
            _lastValueNumeric = value
        End Set
    End Property

    Public Property lastValueInt() As Integer
        Get
            Return _lastValueInt
        End Get
        Set(ByVal value As Integer)
            _lastValueInt = value
        End Set
    End Property


    ''' <summary>
    ''' An Integer rather than a Boolean, like the aktiv flag.
    ''' </summary>
    Public Property lastValueBool() As Integer
        Get
            Return _lastValueBool
        End Get
        Set(ByVal value As Integer)
            _lastValueBool = value
        End Set
    End Property


    Public Property lastValueText() As String
        Get
            Return _lastValueText
        End Get
        Set(ByVal value As String)
            _lastValueText = value
        End Set
    End Property


    Public Property lastValueWrite() As Date
        Get
            Return _lastValueWrite
        End Get
        Set(ByVal value As Date)
            _lastValueWrite = value
        End Set
    End Property


End Class
