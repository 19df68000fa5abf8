' Describes a trigger DK by PName and SName, plus a flag telling whether the identifier is a
' placeholder. Each setter raises PropertyChanged for bound views. Only PName is required for
' validity, equality ignores case on both names, and JSON leaves out null names and a false flag.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class clsTriggerDKMetaData
    Inherits clsMetaDataBase
    Implements IEquatable(Of clsTriggerDKMetaData)
    Implements ICloneable(Of clsTriggerDKMetaData)

    Private _UsesPlaceholder As Boolean
    <JsonProperty(PropertyName:="pname", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PName As String
        Get
            Return Me._PName
        End Get
        Set(value As String)
            Me._PName = value
            Me.RaisePropertyChanged(NameOf(Me.PName))
        End Set
    End Property

    Private _PName As String

    <JsonProperty(PropertyName:="sname", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property SName As String
        Get
            Return Me._SName
        End Get
        Set(value As String)
            Me._SName = value
            Me.RaisePropertyChanged(NameOf(Me.SName))
        End Set
    End Property

    Private _SName As String

    ''' <summary>
    ''' DefaultValue(False) together with DefaultValueHandling.Ignore omits the flag when it is
    ''' false, and a missing flag reads back as false.
    ''' </summary>
    <JsonProperty(PropertyName:="usesplaceholder", DefaultValueHandling:=DefaultValueHandling.Ignore), DefaultValue(False)>
    Public Property UsesPlaceholder As Boolean
        Get
            Return Me._UsesPlaceholder
        End Get
        Set(value As Boolean)
            Me._UsesPlaceholder = value
            Me.RaisePropertyChanged(NameOf(Me.UsesPlaceholder))
        End Set
    End Property

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

    Public Function DeepClone() As clsTriggerDKMetaData Implements ICloneable(Of clsTriggerDKMetaData).DeepClone
        ' The declared fields are two strings and a Boolean, so a memberwise copy serves as the
        ' deep clone.
        Return CType(Me.MemberwiseClone(), clsTriggerDKMetaData)
    End Function

    Public Overloads Function Equals(other As clsTriggerDKMetaData) As Boolean Implements IEquatable(Of clsTriggerDKMetaData).Equals

        ' Names compare ordinally while ignoring case, so "Abc" equals "aBC", and two null names
        ' are equal.
        Return String.Equals(Me.SName, other.SName, StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(Me.PName, other.PName, StringComparison.OrdinalIgnoreCase) AndAlso
           Me.UsesPlaceholder = other.UsesPlaceholder

    End Function

    Public Overrides Function ToString() As String

        Return $"Trigger, identifier: ""{Me.PName}"", identifier is placeholder: {Me.UsesPlaceholder}"

    End Function

    Public Overrides Function IsValidMetaData() As OneOf.OneOf(Of ValidMetaData, InvalidMetaData)

        ' A PName made only of whitespace is rejected as well.
        If String.IsNullOrWhiteSpace(Me.PName) Then Return New InvalidMetaData($"Identifier ({NameOf(Me.PName)}) was null or empty", Me)

        Return ValidMetaData.Default

    End Function

End Class
