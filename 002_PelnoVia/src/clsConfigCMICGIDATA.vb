Option Explicit On
Option Strict On
Option Infer On


''' <summary>
''' This class has no ISavable. ID is the change-tracking key and is not marked for comparison.
''' </summary>
Public Class clsConfigCMICGIDATA
    Implements IDevOpsChangeable(Of clsConfigCMICGIDATA)

    Private _ID As Integer

    ''' <summary>
    ''' String fields have no initializer and stay Nothing until assigned.
    ''' </summary>
    Private _divTag As String

    Private _refDataKonfig As Integer

    Private _TDataKonfigBez As String

    Private _valuetyp As Integer
    ''' <summary>
    ''' The lastValue fields hold readings taken at run time and are not marked for comparison.
    ''' Without XmlIgnore, an XmlSerializer writes them along with the configuration.
    ''' </summary>
    Private _lastValueInt As Integer
    ''' <summary>
    ''' Held as Integer, not Boolean.
    ''' </summary>
    Private _lastValueBool As Integer
    Private _lastValueNumeric As Double
    Private _lastValueText As String
    Private _lastValueSet As Integer

    Private _refSName As String

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property

    ''' <summary>
    ''' Das tag im div-element, unter dem der Wert zu finden sein soll
    ''' Siehe auch <see cref="valuetyp" />!
    ''' </summary>
    <ShallowEqualProperty>
    Public Property divTag() As String
        Get
            Return _divTag
        End Get
        Set(value As String)
            _divTag = value
        End Set
    End Property

    ''' <summary>
    ''' Konfig eines DataKonfig-Eintrags.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property refDataKonfig() As Integer
        Get
            Return _refDataKonfig
        End Get
        Set(value As Integer)
            _refDataKonfig = value
        End Set
    End Property

    ''' <summary>
    ''' Der Name des DK-Eintrags. Dient zum Checken von Änderungen
    ''' </summary>
    <ShallowEqualProperty>
    Public Property TDataKonfigBez() As String
        Get
            Return _TDataKonfigBez
        End Get
        Set(value As String)
            _TDataKonfigBez = value
        End Set
    End Property

    ''' <summary>
    ''' Welcher valuetyp aus <see cref="DataKonfig" /> wird auf dem Webserver gesucht?
    ''' Nicht vorhanden => Zahl
    ''' 1 => Text
    ''' 2 => Datum
    ''' 3 => TickCount
    ''' Wenn kein Datentyp bestimmt werden kann => Zahl
    ''' </summary>
    <ShallowEqualProperty>
    Public Property valuetyp() As Integer
        Get
            Return _valuetyp
        End Get
        Set(value As Integer)
            _valuetyp = value
        End Set
    End Property

    ''' <summary>
    ''' the last read value as a number, if possible
    ''' </summary>
    Public Property lastValueInt() As Integer
        Get
            Return _lastValueInt
        End Get
        Set(value As Integer)
            _lastValueInt = value
        End Set
    End Property

    ''' <summary>
    ''' the last boolean value read
    ''' </summary>
    Public Property lastValueBool() As Integer
        Get
            Return _lastValueBool
        End Get
        Set(value As Integer)
            _lastValueBool = value
        End Set
    End Property

    ''' <summary>
    ''' the last read value as a datat type double (or generally numeric)
    ''' </summary>
    Public Property lastValueNumeric() As Double
        Get
            Return _lastValueNumeric
        End Get
        Set(value As Double)
            _lastValueNumeric = value
        End Set
    End Property

    ''' <summary>
    ''' the last read text
    ''' </summary>
    Public Property lastValueText() As String
        Get
            Return _lastValueText
        End Get
        Set(value As String)
            _lastValueText = value
        End Set
    End Property

    ''' <summary>
    ''' the returncode of the datacolllectors setdata method
    ''' </summary>
    Public Property lastValueSet() As Integer
        Get
            Return _lastValueSet
        End Get
        Set(value As Integer)
            _lastValueSet = value
        End Set
    End Property

    ''' <summary>
    ''' This will be the full qualified(sort of) name of the device
    ''' composed of <br />
    ''' devticename_devname_<see cref="refDataKonfig" /> of objname of <see cref="DataKonfig" />
    ''' </summary>
    <ShallowEqualProperty>
    Public Property refSName() As String
        Get
            Return _refSName
        End Get
        Set(value As String)
            _refSName = value
        End Set
    End Property

    ''' <summary>
    ''' The key is ID.ToString. SetIdentifier ignores its arguments, so the key changes only by
    ''' assigning ID.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsConfigCMICGIDATA).GetIdentifier
        Return ID.ToString
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsConfigCMICGIDATA).SetIdentifier

    End Sub

    ''' <summary>
    ''' The marked fields are divTag, refDataKonfig, TDataKonfigBez, valuetyp and refSName.
    ''' </summary>
    Public Function ShallowEquals(other As clsConfigCMICGIDATA) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigCMICGIDATA).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsConfigCMICGIDATA).GetDevOpsSaveType
        Return DevOpsSaveType.CMICGIData
    End Function
End Class
