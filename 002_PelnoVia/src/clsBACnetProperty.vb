' Defines two BACnet data holders and the ShallowEqualProperty attribute that marks which of their
' properties take part in comparison. clsBACnetServerProperty only carries a key, a reference
' name, an instance and an object type. clsBACnetProperty also plugs into the IDevOpsChangeable
' contract. Its identity is built from refDK and instance, and its equality check is handed to
' ShallowCompareHelper. Both classes keep a back-reference to a clsDataKonfig that is excluded
' from XML serialization, so after loading it stays Nothing until assigned.
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports OneOf

''' <summary>
''' Diese Klasse enthält die notwendigen Informationen der BACnet-Eigenschaft
''' </summary>
''' <remarks></remarks>
Public Class clsBACnetServerProperty

    <XmlIgnore>
    Public myDK As clsDataKonfig

    Private m_Key As String
    Public Property Key() As String
        Get
            Return m_Key
        End Get
        Set(ByVal Value As String)
            m_Key = Value
        End Set
    End Property

    Private m_refDK As String
    Public Property refDK() As String
        Get
            Return m_refDK
        End Get
        Set(ByVal Value As String)
            m_refDK = Value
        End Set
    End Property

    Private m_instance As String
    Public Property instance() As String
        Get
            Return m_instance
        End Get
        Set(ByVal Value As String)
            m_instance = Value
        End Set
    End Property


    Private m_ObjectType As Integer
    Public Property ObjectType() As Integer
        Get
            Return m_ObjectType
        End Get
        Set(ByVal Value As Integer)
            m_ObjectType = Value
        End Set
    End Property

    ''' <summary>
    ''' A parameterless constructor is required for XmlSerializer to create instances while loading.
    ''' </summary>
    Public Sub New()

    End Sub

End Class


''' <summary>
''' Diese Klasse enthält die notwendigen Informationen der BACnet-Eigenschaft
''' </summary>
''' <remarks></remarks>
Public Class clsBACnetProperty
    Implements IDevOpsChangeable(Of clsBACnetProperty)

    <XmlIgnore>
    Public myDK As clsDataKonfig

    Private m_subKey As String
    ''' <summary>
    ''' subKey is neither serialized nor marked with ShallowEqualProperty, so it exists only at
    ''' runtime.
    ''' </summary>
    <XmlIgnoreAttribute()>
    Public Property subKey() As String
        Get
            Return m_subKey
        End Get
        Set(ByVal Value As String)
            m_subKey = Value
        End Set
    End Property

    Private m_refDK As String
    <ShallowEqualProperty(True)>
    Public Property refDK() As String
        Get
            Return m_refDK
        End Get
        Set(ByVal Value As String)
            m_refDK = Value
        End Set
    End Property

    Private m_ip As String
    <ShallowEqualProperty(True)>
    Public Property ip() As String
        Get
            Return m_ip
        End Get
        Set(ByVal Value As String)
            m_ip = Value
        End Set
    End Property

    Private m_instance As String
    <ShallowEqualProperty(True)>
    Public Property instance() As String
        Get
            Return m_instance
        End Get
        Set(ByVal Value As String)
            m_instance = Value
        End Set
    End Property

    Private m_interval As Integer
    <ShallowEqualProperty(True)>
    Public Property interval() As Integer
        Get
            Return m_interval
        End Get
        Set(ByVal Value As Integer)
            m_interval = Value
        End Set
    End Property


    Private m_device As String
    <ShallowEqualProperty(True)>
    Public Property device() As String
        Get
            Return m_device
        End Get
        Set(ByVal Value As String)
            m_device = Value
        End Set
    End Property

    Private m_rw As Integer
    <ShallowEqualProperty(True)>
    Public Property rw() As Integer
        Get
            Return m_rw
        End Get
        Set(ByVal Value As Integer)
            m_rw = Value
        End Set
    End Property


    Public Sub New()

    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsBACnetProperty).GetIdentifier
        ' refDK and instance are joined by the marker "#~#~#". For example, refDK "AB" with
        ' instance "12" gives "AB#~#~#12". String.Format turns Nothing into empty text, so an
        ' unset object yields just "#~#~#".
        GetIdentifier = String.Format("{0}#~#~#{1}", refDK, instance)
    End Function

    ''' <summary>
    ''' The identifier is derived from refDK and instance, so it can only be changed through those
    ''' properties.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsBACnetProperty).SetIdentifier
        ' zum Setzen der Identifier brauchen wir die Info nicht
    End Sub

    Public Function ShallowEquals(other As clsBACnetProperty) As OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsBACnetProperty).ShallowEquals
        ' Returns OneOf.Types.True when the two objects match. Otherwise it returns an
        ' UnequalPropertyValueInfo describing the difference.
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsBACnetProperty).GetDevOpsSaveType
        Return DevOpsSaveType.BACNetProperty
    End Function
End Class

''' <summary>
''' Can only be applied to properties. In the positional form ShallowEqualProperty(True), True is
''' enableTextDiff, not an on or off switch.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class ShallowEqualPropertyAttribute : Inherits Attribute
    Public ReadOnly Property EnableTextDiff As Boolean
    Public ReadOnly Property NormaliseWhitespace As Boolean
    ''' <summary>Named argument: the property's value is part of what the item stands for.</summary>
    Public Property IncludeValue As Boolean
    ''' <summary>Named argument: the property is checked for equality.</summary>
    Public Property CheckForEqual As Boolean
    ''' <summary>Named argument: a change of this property's value is reacted upon.</summary>
    Public Property ReactsOnChangedValueFromThisProperty As Boolean
    ''' <summary>
    ''' EnableTextDiff defaults to True, so ShallowEqualProperty() and ShallowEqualProperty(True)
    ''' produce the same settings. The read-only auto properties can only be filled here, through
    ''' their backing fields.
    ''' </summary>
    Public Sub New(Optional enableTextDiff As Boolean = True, Optional normaliseWhitespace As Boolean = False)
        Me._EnableTextDiff = enableTextDiff
        Me._NormaliseWhitespace = normaliseWhitespace
    End Sub
End Class
