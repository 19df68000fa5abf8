' Holds a formula's metadata as an opt-in JSON object whose only serialized member is ID, written
' under the key "ID". It always reports itself valid, compares by ID alone and copies itself field
' by field.
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class clsFormulaMetaData
    Inherits clsMetaDataBase
    Implements IEquatable(Of clsFormulaMetaData)
    Implements ICloneable(Of clsFormulaMetaData)

    Private _ID As String = ""

    <JsonProperty(PropertyName:="ID")>
    Public Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            _ID = value

        End Set
    End Property

    Public Overrides Function IsValidMetaData() As OneOf.OneOf(Of ValidMetaData, InvalidMetaData)
        Return ValidMetaData.Default
    End Function

    ''' <summary>
    ''' Compares IDs with VB's "=", which treats Nothing and "" as equal and is case-sensitive under
    ''' Option Compare Binary.
    ''' </summary>
    Public Overloads Function Equals(other As clsFormulaMetaData) As Boolean Implements IEquatable(Of clsFormulaMetaData).Equals
        Return other.ID = ID
    End Function

    Public Function DeepClone() As clsFormulaMetaData Implements ICloneable(Of clsFormulaMetaData).DeepClone
        Return DirectCast(Me.MemberwiseClone(), clsFormulaMetaData)
    End Function

    Public Overloads Function Clone() As Object Implements ICloneable.Clone
        Return DirectCast(Me.MemberwiseClone(), clsFormulaMetaData)
    End Function
End Class
