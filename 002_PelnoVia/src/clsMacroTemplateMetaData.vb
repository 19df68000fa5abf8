' Describes a macro template: its name, header, description, an instance limit, and the lists of
' input and output DK descriptors, serialised to JSON under fixed property names. Validation
' checks the name first, then the input list, then the output list. It returns the first failure
' it meets, so a caller gets one InvalidMetaData pointing at the offending item. Equality ignores
' list order, and DeepClone copies each DK through its own DeepClone.
Option Explicit On
Option Strict On

Imports Newtonsoft.Json
Imports OneOf

<JsonObject(MemberSerialization.OptIn)>
Public Class clsMacroTemplateMetaData
    Inherits clsMetaDataBase
    Implements IEquatable(Of clsMacroTemplateMetaData)
    Implements ICloneable(Of clsMacroTemplateMetaData)

    Public Shared ReadOnly Empty As New clsMacroTemplateMetaData

    <JsonProperty(PropertyName:="sname")>
    Public Property SName As String

    <JsonProperty(PropertyName:="header")>
    Public Property Header As String

    <JsonProperty(PropertyName:="description")>
    Public Property Description As String

    <JsonProperty(PropertyName:="maxMacroInstances")>
    Public Property MaxMacroInstances As Integer = -1

    <JsonProperty(PropertyName:="inputDK")>
    Public Property InputDK As New List(Of clsIODKMetaData)

    <JsonProperty(PropertyName:="outputDK")>
    Public Property OutputDK As New List(Of clsIODKMetaData)


    ''' <summary>
    ''' List order is ignored. Each DK of this list must occur as often in the other list,
    ''' compared with clsIODKMetaData's default equality, and the list counts must match.
    ''' </summary>
    Public Overloads Function Equals(other As clsMacroTemplateMetaData) As Boolean Implements IEquatable(Of clsMacroTemplateMetaData).Equals

        If Not String.Equals(SName, other.SName) OrElse
           Not String.Equals(Header, other.Header) OrElse
           Not String.Equals(Description, other.Description) Then Return False
        ' Comparing the counts first settles most unequal lists before the per-item counting
        ' below.
        If Me.InputDK.Count <> other.InputDK.Count Then Return False
        If Me.OutputDK.Count <> other.OutputDK.Count Then Return False
        If Me.MaxMacroInstances <> other.MaxMacroInstances Then Return False

        For Each item In Me.InputDK
            ' Each item's occurrences are counted in both lists. For example, [A, A, B] and [A, B,
            ' B] have equal counts, but A occurs twice here and once there, so the result is
            ' False. Every item costs two passes, so the work grows with the square of the list
            ' length.
            If Me.InputDK.Where(Function(x) EqualityComparer(Of clsIODKMetaData).Default.Equals(x, item)).Count() <>
               other.InputDK.Where(Function(x) EqualityComparer(Of clsIODKMetaData).Default.Equals(x, item)).Count() Then Return False
        Next

        For Each item In Me.OutputDK
            If Me.OutputDK.Where(Function(x) EqualityComparer(Of clsIODKMetaData).Default.Equals(x, item)).Count() <>
               other.OutputDK.Where(Function(x) EqualityComparer(Of clsIODKMetaData).Default.Equals(x, item)).Count() Then Return False
        Next

        Return True

    End Function

    Public Overrides Function IsValidMetaData() As OneOf(Of ValidMetaData, InvalidMetaData)

        If String.IsNullOrWhiteSpace(Me.SName) Then Return New InvalidMetaData("No valid sname", Me)

        '--- check for valid input DKs
        If Me.InputDK.Count > 0 Then

            ' Find the first invalid item
            Dim invalidItemFound = Me.InputDK.Find(Function(x) Not x.IsValidMetaData().Match(Function(valid) True, Function(invalid) False))
            ' The found item is validated a second time to obtain its InvalidMetaData, so an
            ' item's check must give the same result on both calls.
            If invalidItemFound IsNot Nothing Then Return invalidItemFound.IsValidMetaData()

        End If

        '--- check for valid output DKs
        If Me.OutputDK.Count > 0 Then

            ' Find the first invalid item
            Dim invalidItemFound = Me.OutputDK.Find(Function(x) Not x.IsValidMetaData().Match(Function(valid) True, Function(invalid) False))
            If invalidItemFound IsNot Nothing Then Return invalidItemFound.IsValidMetaData()

        End If

        Return ValidMetaData.Default

    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        ' This is a shallow copy, so the clone shares the InputDK and OutputDK lists.
        Return Me.MemberwiseClone()
    End Function

    Public Function DeepClone() As clsMacroTemplateMetaData Implements ICloneable(Of clsMacroTemplateMetaData).DeepClone

        ' Select is lazy, so the clones are made when AddRange enumerates them below.
        Dim deepinputDK = Me.InputDK.Select(Function(x) x.DeepClone())
        Dim deepoutputDK = Me.OutputDK.Select(Function(x) x.DeepClone())

        Dim result As New clsMacroTemplateMetaData With {
            .Description = Me.Description,
            .Header = Me.Header,
            .SName = Me.SName,
            .MaxMacroInstances = Me.MaxMacroInstances
        }

        ' The items are added to the lists that the new instance's initialisers created, not to
        ' this instance's lists.
        result.InputDK.AddRange(deepinputDK)
        result.OutputDK.AddRange(deepoutputDK)

        Return result

    End Function

End Class
