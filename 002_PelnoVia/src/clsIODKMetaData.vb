' Describes one input/output data-config element of a macro template: its identifiers, data type,
' header and flags, mapped to short JSON keys through opt-in attributes. Each setter stores the
' value and then raises a property-changed notification with the property's name through the base
' class. The DefaultValue attributes match the field initializers, so a JSON object that omits
' "dktype", "header" or "is_placeholder" is populated with _Numeric, "" and True. IsValidMetaData
' enforces the rules linking the placeholder, required and name fields, and Equals defines when
' two elements count as the same.
Imports System.ComponentModel
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class clsIODKMetaData
    Inherits clsMetaDataBase
    Implements IEquatable(Of clsIODKMetaData)
    Implements ICloneable(Of clsIODKMetaData)

    Private _Type As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._Numeric
    Private _PName As String = ""
    Private _SName As String = ""
    Private _Header As String = ""
    Private _IsRequired As Boolean = False
    Private _ItemPreview As String = ""
    Private _IsTrigger As Boolean = False
    ''' <summary>
    ''' Placeholder starts as True, so a new element needs no SName to pass validation until this
    ''' flag is cleared.
    ''' </summary>
    Private _IsPlaceholder As Boolean = True
    Private _IsHidden As Boolean = False
    Private _IOElementType As IOElementType = IOElementType.Undefined
    ''' <summary>
    ''' Position has no default handling, so it is written to JSON even when it is 0.
    ''' </summary>
    Private _Position As Integer

    ''' <summary>
    ''' With NullValueHandling.Ignore, a Nothing name is left out of the JSON instead of being
    ''' written as null.
    ''' </summary>
    <JsonProperty(PropertyName:="pname", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PName() As String
        Get
            Return _PName
        End Get
        Set(ByVal value As String)
            _PName = value
            RaisePropertyChanged("PName")
        End Set
    End Property

    <JsonProperty(PropertyName:="sname", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property SName() As String
        Get
            Return _SName
        End Get
        Set(ByVal value As String)
            _SName = value
            RaisePropertyChanged("SName")
        End Set
    End Property

    <JsonProperty(PropertyName:="dktype", DefaultValueHandling:=DefaultValueHandling.Populate)>
    <DefaultValue(clsDataKonfig.DataKonfigTyp._Numeric)>
    Public Property DKType() As clsDataKonfig.DataKonfigTyp
        Get
            Return _Type
        End Get
        Set(ByVal value As clsDataKonfig.DataKonfigTyp)
            _Type = value
            RaisePropertyChanged("DKType")
        End Set
    End Property

    <JsonProperty(PropertyName:="header", DefaultValueHandling:=DefaultValueHandling.Populate)>
    <DefaultValue("")>
    Public Property Header() As String
        Get
            Return _Header
        End Get
        Set(ByVal value As String)
            _Header = value
            RaisePropertyChanged("Header")
        End Set
    End Property

    ''' <summary>
    ''' DefaultValueHandling.Ignore leaves the flag out of the JSON while it is False, and a missing
    ''' key reads back as the field's initial False.
    ''' </summary>
    <JsonProperty(PropertyName:="is_required", DefaultValueHandling:=DefaultValueHandling.Ignore)>
    <DefaultValue(False)>
    Public Property IsRequired() As Boolean
        Get
            Return _IsRequired
        End Get
        Set(ByVal value As Boolean)
            _IsRequired = value
            RaisePropertyChanged("IsRequired")
        End Set
    End Property

    <JsonProperty(PropertyName:="is_trigger", DefaultValueHandling:=DefaultValueHandling.Ignore)>
    <DefaultValue(False)>
    Public Property IsTrigger() As Boolean
        Get
            Return _IsTrigger
        End Get
        Set(ByVal value As Boolean)
            _IsTrigger = value
            RaisePropertyChanged("IsTrigger")
        End Set
    End Property

    ''' <summary>
    ''' Populate without Ignore means the flag is always written, and a JSON object lacking the key
    ''' gets True from DefaultValue.
    ''' </summary>
    <JsonProperty(PropertyName:="is_placeholder", DefaultValueHandling:=DefaultValueHandling.Populate)>
    <DefaultValue(True)>
    Public Property IsPlaceholder() As Boolean
        Get
            Return _IsPlaceholder
        End Get
        Set(ByVal value As Boolean)
            _IsPlaceholder = value
            RaisePropertyChanged("IsPlaceholder")
        End Set
    End Property

    <JsonProperty(PropertyName:="is_hidden", DefaultValueHandling:=DefaultValueHandling.Ignore)>
    <DefaultValue(False)>
    Public Property IsHidden() As Boolean
        Get
            Return _IsHidden
        End Get
        Set(ByVal value As Boolean)
            _IsHidden = value
            RaisePropertyChanged("IsHidden")
        End Set
    End Property

    <JsonProperty(PropertyName:="iotype", DefaultValueHandling:=DefaultValueHandling.Ignore)>
    <DefaultValue(IOElementType.Undefined)>
    Public Property IOElementType() As IOElementType
        Get
            Return _IOElementType
        End Get
        Set(value As IOElementType)
            _IOElementType = value
            RaisePropertyChanged("IOElementType")
        End Set
    End Property

    <JsonProperty(PropertyName:="position")>
    Public Property Position() As Integer
        Get
            Return _Position
        End Get
        Set(value As Integer)
            _Position = value
            RaisePropertyChanged("Position")
        End Set
    End Property

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Goes through the property setter, so setting the type here also raises a change
    ''' notification.
    ''' </summary>
    Public Sub New(ioType As IOElementType)
        Me.IOElementType = ioType
    End Sub

    ''' <summary>
    ''' Names and header are compared ignoring case, while IOElementType and Position play no part,
    ''' so two elements that differ only in those fields are equal.
    ''' </summary>
    Public Overloads Function Equals(other As clsIODKMetaData) As Boolean Implements IEquatable(Of clsIODKMetaData).Equals
        Return DKType = other.DKType AndAlso
            String.Equals(SName, other.SName, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(PName, other.PName, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(Header, other.Header, StringComparison.OrdinalIgnoreCase) AndAlso
            IsRequired = other.IsRequired AndAlso
            IsPlaceholder = other.IsPlaceholder AndAlso
            IsTrigger = other.IsTrigger AndAlso
            IsHidden = other.IsHidden
    End Function

    ''' <summary>
    ''' The checks run in order and the first failure is returned. For example, IsRequired True with
    ''' IsPlaceholder True and PName "  " fails the first check, and IsPlaceholder False with SName
    ''' "" fails the second. An element that passes both but is typed _nix fails the third.
    ''' </summary>
    Public Overrides Function IsValidMetaData() As OneOf.OneOf(Of ValidMetaData, InvalidMetaData)
        If IsRequired AndAlso
            IsPlaceholder AndAlso
            String.IsNullOrWhiteSpace(PName) Then
            Return New InvalidMetaData("Input is required and placeholder, so pname has to be set", Me)
        End If

        If Not IsPlaceholder AndAlso
            String.IsNullOrWhiteSpace(SName) Then
            Return New InvalidMetaData("Placeholder is set to false, so sname has to be set", Me)
        End If

        If DKType = clsDataKonfig.DataKonfigTyp._nix Then
            Return New InvalidMetaData("No valid data type", Me)
        End If

        Return ValidMetaData.Default
    End Function

    Public Overrides Function ToString() As String
        ' If() replaces only Nothing, so an empty PName prints as "" rather than "no value".
        Return $"IO, identifier: ""{If(PName, "no value")}"", value: ""{If(SName, "no value")}"", Type : {DKType}, required: {IsRequired}, trigger: {IsTrigger}, placeholder: {IsPlaceholder}, hidden: {IsHidden}"
    End Function

    ''' <summary>
    ''' Both clone methods make the same field-by-field copy: the string instances are shared, but
    ''' the copy has its own fields.
    ''' </summary>
    Public Overloads Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function

    Public Function DeepClone() As clsIODKMetaData Implements ICloneable(Of clsIODKMetaData).DeepClone
        Return CType(Me.MemberwiseClone(), clsIODKMetaData)
    End Function
End Class
