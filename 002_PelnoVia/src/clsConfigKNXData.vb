' One KNX group-address mapping. It links an address and a datapoint type to a KNX net and a
' data-configuration entry, both given by name, and records whether the value is requested. The
' KNXTyp text is split into the numeric main and sub parts on assignment. The runtime links
' myKNXNet and myDK are excluded from XML. The identifier combines the data entry, net, address
' and both type parts, so a change to any of them yields a different identity.
Option Explicit On
Option Strict On
Option Infer On


Public Class clsConfigKNXData
    Implements IDevOpsChangeable(Of clsConfigKNXData)

    ''' <summary>
    ''' Object references kept next to the name references refNet and refDK. Being XmlIgnore, they
    ''' are Nothing after loading until assigned again.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public myKNXNet As clsConfigKNXNet

    <Xml.Serialization.XmlIgnore>
    Public myDK As clsDataKonfig

    Private _address As String
    Private _KNXTyp_main As Integer
    Private _KNXTyp_sub As Integer

    Private _KNXTyp As String

    Private _refNet As String
    Private _refDK As String

    Private _doRequest As Integer

    <ShallowEqualProperty>
    Public Property address() As String
        Get
            Return Me._address
        End Get
        Set(ByVal Value As String)
            Me._address = Value

        End Set
    End Property

    <ShallowEqualProperty>
    Public Property KNXTyp_main() As Integer
        Get
            Return Me._KNXTyp_main
        End Get
        Set(ByVal Value As Integer)
            Me._KNXTyp_main = Value
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property KNXTyp_sub() As Integer
        Get
            Return Me._KNXTyp_sub
        End Get
        Set(ByVal Value As Integer)
            Me._KNXTyp_sub = Value
        End Set
    End Property

    ''' <summary>
    ''' The text and the two numbers are kept separately. Setting KNXTyp overwrites the numbers, but
    ''' setting KNXTyp_main or KNXTyp_sub does not update this text.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property KNXTyp() As String
        Get
            Return Me._KNXTyp
        End Get
        Set(ByVal Value As String)
            Me._KNXTyp = Value
            Dim Lng As Integer
            Lng = Value.IndexOf(".")

            ' "9.001" gives main 9 and sub 1. Text with no dot, or with the dot first, leaves both
            ' numbers untouched, and a part that fails to parse becomes 0. The value must not be
            ' Nothing, since IndexOf is called on it.
            If Lng > 0 Then
                Integer.TryParse(Value.Substring(0, Lng), _KNXTyp_main)
                Integer.TryParse(Value.Substring(Lng + 1), _KNXTyp_sub)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Has no ShallowEqualProperty attribute, yet it is still part of the identifier.
    ''' </summary>
    Public Property refNet() As String
        Get
            Return Me._refNet
        End Get
        Set(ByVal Value As String)
            Me._refNet = Value
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property refDK() As String
        Get
            Return Me._refDK
        End Get
        Set(ByVal Value As String)
            Me._refDK = Value

        End Set
    End Property

    <ShallowEqualProperty>
    Public Property doRequest() As Integer
        Get
            Return Me._doRequest
        End Get
        Set(ByVal Value As Integer)
            Me._doRequest = Value

        End Set
    End Property

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsConfigKNXData).GetIdentifier
        ' For example, refDK "Licht", refNet "KNX1", address "1/2/3" and type 1.1 give
        ' "Licht#~#~#KNX1#~#~#1/2/3#~#~#1#~#~#1".
        Return $"{refDK}#~#~#{refNet}#~#~#{address}#~#~#{KNXTyp_main}#~#~#{KNXTyp_sub}"
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsConfigKNXData).SetIdentifier

    End Sub

    Public Function ShallowEquals(other As clsConfigKNXData) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigKNXData).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function


    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsConfigKNXData).GetDevOpsSaveType
        Return DevOpsSaveType.KNXData
    End Function
End Class
