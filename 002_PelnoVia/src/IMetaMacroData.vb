' Holds macro metadata that is read from and written to JSON with opt-in serialisation: a macro
' with its ID, type, template, trigger DK list and a dictionary of replacement entries. The
' dictionary and the list are exposed to JSON through wrapper properties that emit nothing when
' the collection is empty. These wrappers turn a null JSON value back into an empty collection.
' Both classes compare by value and offer a deep clone, and IsValidMetaData of both always returns
' valid.
Option Explicit On
Option Strict On

Imports Newtonsoft.Json
Imports OneOf

<JsonObject(MemberSerialization.OptIn)>
Public Class clsMacroMetaData
    Inherits clsMetaDataBase
    Implements IEquatable(Of clsMacroMetaData)
    Implements ICloneable(Of clsMacroMetaData)

    <JsonProperty(PropertyName:="ID")>
    Public Property ID As String = ""

    <JsonIgnore>
    Public Property Replaces As New Dictionary(Of String, clsMacroReplacesMetaData)

    <JsonProperty(PropertyName:="replaces", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property SerialisationReplaces As Dictionary(Of String, clsMacroReplacesMetaData)
        Get
            ' Returning Nothing for an empty dictionary, together with NullValueHandling.Ignore,
            ' drops the "replaces" key from the JSON output.
            If Me.Replaces Is Nothing OrElse Me.Replaces.Count <= 0 Then

                Return Nothing

            Else

                Return Me.Replaces

            End If
        End Get

        Set(value As Dictionary(Of String, clsMacroReplacesMetaData))
            ' A null "replaces" value from JSON becomes an empty dictionary, so code reading
            ' Replaces after deserialisation need not check for Nothing.
            Me.Replaces = If(value, New Dictionary(Of String, clsMacroReplacesMetaData))
        End Set
    End Property

    <JsonProperty(PropertyName:="metamacrotype")>
    Public Property MetaMacroType As MetaMacroType

    <JsonProperty(PropertyName:="macrotemplate", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property MacroTemplate As String

    <JsonIgnore>
    Public Property MacroTriggerDKs As New List(Of String)

    <JsonProperty(PropertyName:="macrotriggerdks", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property SerialisationMacroTriggerDKs As List(Of String)
        Get
            If Me.MacroTriggerDKs Is Nothing OrElse Me.MacroTriggerDKs.Count <= 0 Then

                Return Nothing

            Else

                Return Me.MacroTriggerDKs

            End If
        End Get

        Set(value As List(Of String))
            ' As with Replaces, a null JSON value becomes an empty list.
            Me.MacroTriggerDKs = If(value, New List(Of String))
        End Set
    End Property

    Public Overrides Function IsValidMetaData() As OneOf(Of ValidMetaData, InvalidMetaData)

        Return ValidMetaData.Default

    End Function

    ''' <summary>
    ''' Compares ID and the Replaces entries only, so two macros that differ just in MetaMacroType,
    ''' MacroTemplate or MacroTriggerDKs count as equal.
    ''' </summary>
    Public Overloads Function Equals(other As clsMacroMetaData) As Boolean Implements IEquatable(Of clsMacroMetaData).Equals

        If other Is Nothing Then Return False
        If Me.ID <> other.ID Then Return False
        ' Equal counts, plus every key here being found in the other dictionary, mean both hold
        ' the same key set.
        If Me.Replaces.Count <> other.Replaces.Count Then Return False

        For Each element As KeyValuePair(Of String, clsMacroReplacesMetaData) In Me.Replaces

            Dim OKkey = element.Key
            Dim OVmacroreplaces = element.Value

            Dim compareVmacroreplaces As clsMacroReplacesMetaData = Nothing
            If Not other.Replaces.TryGetValue(OKkey, compareVmacroreplaces) Then Return False

            ' A null value on one side only means not equal.
            If compareVmacroreplaces Is Nothing AndAlso OVmacroreplaces IsNot Nothing Then Return False
            If OVmacroreplaces Is Nothing AndAlso compareVmacroreplaces IsNot Nothing Then Return False
            ' Both values are non-null at this point, and they are compared through
            ' clsMacroReplacesMetaData.Equals on Value, ValueType and InputType.
            If OVmacroreplaces IsNot Nothing AndAlso Not OVmacroreplaces.Equals(compareVmacroreplaces) Then Return False

        Next

        Return True

    End Function

    ''' <summary>
    ''' ID, MetaMacroType and MacroTemplate are copied, MacroTriggerDKs into a new list, and each
    ''' entry of Replaces as its own deep clone.
    ''' </summary>
    Public Function DeepClone() As clsMacroMetaData Implements ICloneable(Of clsMacroMetaData).DeepClone

        ' A new list is built so the clone's triggers can change without touching this instance; a
        ' null list becomes an empty one.
        Dim result As New clsMacroMetaData With {.ID = Me.ID, .MetaMacroType = Me.MetaMacroType, .MacroTemplate = Me.MacroTemplate, .MacroTriggerDKs = New List(Of String)(If(Me.MacroTriggerDKs, New List(Of String)))}

        ' With no Replaces, the clone keeps the empty dictionary from its initialiser.
        If Me.Replaces Is Nothing Then Return result

        For Each element As KeyValuePair(Of String, clsMacroReplacesMetaData) In Me.Replaces

            Dim OKkey = element.Key
            ' A null entry stays null in the clone.
            Dim OVmacroreplaces = element.Value?.DeepClone

            result.Replaces.Add(OKkey, OVmacroreplaces)

        Next

        Return result

    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        ' This is a shallow copy, so the clone shares the Replaces dictionary and the trigger list
        ' with this instance.
        Return CType(Me.MemberwiseClone(), clsMacroMetaData)
    End Function

End Class

<JsonObject(MemberSerialization.OptIn)>
Public Class clsMacroReplacesMetaData
    Inherits clsMetaDataBase
    Implements IEquatable(Of clsMacroReplacesMetaData)
    Implements ICloneable(Of clsMacroReplacesMetaData)

    <JsonProperty(PropertyName:="value")>
    Public Property Value As String

    <JsonProperty(PropertyName:="valuetype")>
    Public Property ValueType As clsDataKonfig.DataKonfigTyp

    <JsonProperty(PropertyName:="inputtype")>
    Public Property InputType As MetaValueInputType

    Public Overrides Function IsValidMetaData() As OneOf(Of ValidMetaData, InvalidMetaData)

        Return ValidMetaData.Default

    End Function

    Public Function DeepClone() As clsMacroReplacesMetaData Implements ICloneable(Of clsMacroReplacesMetaData).DeepClone

        Return CType(Me.MemberwiseClone, clsMacroReplacesMetaData)

    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return CType(Me.MemberwiseClone, clsMacroReplacesMetaData)
    End Function

    Public Overloads Function Equals(other As clsMacroReplacesMetaData) As Boolean Implements IEquatable(Of clsMacroReplacesMetaData).Equals

        ' Value is compared ordinally and case-sensitively. Other must not be null, because its
        ' members are read without a check.
        Return String.Equals(Me.Value, other.Value) AndAlso
            Me.ValueType = other.ValueType AndAlso
            Me.InputType = other.InputType

    End Function
End Class
