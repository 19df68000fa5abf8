' Compares two objects of the same type property by property through reflection, looking only at
' public properties marked with ShallowEqualPropertyAttribute. AreShallowEqual checks every marked
' property instead of stopping at the first mismatch. It returns either [True] or an
' UnequalPropertyValueInfo that lists all differing properties. Each value pair goes through the
' Object overload of AreEqual, which chooses the String overload (with the attribute's flags), the
' Byte() overload or Object.Equals by exact runtime type. One shared whitespace service serves all
' string comparisons.
Imports System.Reflection
Imports OneOf
Imports OneOf.Types
Imports SiMon_Unsafe

Public Class ShallowCompareHelper

    Private Shared _WhitespaceNormaliseService As IWhitespaceNormaliseService = New WhitespaceNormaliseService

    Public Shared Function AreShallowEqual(Of T As IShallowEquatable(Of T))(
        item1 As T,
        item2 As T) As OneOf(Of [True], UnequalPropertyValueInfo)

        Dim itemType As Type = GetType(T)
        Dim properties As PropertyInfo() = itemType.GetProperties()

        Dim UnEequalProperties As New List(Of PropertyInfo)

        For Each prop As PropertyInfo In properties
            Dim attr As ShallowEqualPropertyAttribute = GetShallowAttribute(prop)
            ' Properties without the attribute never affect the result.
            If attr Is Nothing Then Continue For

            Dim prop1Value As Object = prop.GetValue(item1)
            Dim prop2Value As Object = prop.GetValue(item2)
            Dim check As Boolean = AreEqual(prop1Value, prop2Value, attr)

            If Not check Then
                UnEequalProperties.Add(prop)
                Continue For
            End If

        Next

        ' An empty list means every marked property matched, which includes a type with no marked
        ' properties.
        If UnEequalProperties.Count > 0 Then Return New UnequalPropertyValueInfo(itemType, UnEequalProperties)
        Return New [True]

    End Function

    Private Shared Function GetShallowAttribute(propertyInfo As PropertyInfo) As ShallowEqualPropertyAttribute
        Dim foundAttribute As Attribute = propertyInfo.GetCustomAttribute(GetType(ShallowEqualPropertyAttribute))
        Return If(foundAttribute Is Nothing, Nothing, DirectCast(foundAttribute, ShallowEqualPropertyAttribute))
    End Function

    Public Shared Function AreEqual(item1 As Object,
                                    item2 As Object,
                                    attribute As ShallowEqualPropertyAttribute) As Boolean

        ' This also treats two Nothing values as equal.
        If Object.ReferenceEquals(item1, item2) Then Return True
        If item1 Is Nothing OrElse item2 Is Nothing Then Return False
        ' Types must match exactly, so a boxed Integer 1 and a boxed Long 1 count as different.
        If Not item1.GetType Is item2.GetType Then Return False

        Select Case item1.GetType
            Case GetType(String) : Return AreEqual(DirectCast(item1, String), DirectCast(item2, String), attribute)
            Case GetType(Byte()) : Return AreEqual(DirectCast(item1, Byte()), DirectCast(item2, Byte()))
            Case Else : Return Object.Equals(item1, item2)
        End Select
    End Function

    Public Shared Function AreEqual(item1 As String,
                                    item2 As String,
                                    compareAttribute As ShallowEqualPropertyAttribute) As Boolean

        Dim enableDiffs As Boolean = compareAttribute.EnableTextDiff
        Dim normaliseWhitespace As Boolean = compareAttribute.NormaliseWhitespace

        ' Newlines are normalised only when both EnableTextDiff and NormaliseWhitespace are set.
        ' Otherwise the strings are compared ordinally, exactly as they are.
        If enableDiffs AndAlso
           normaliseWhitespace <> False Then

            Dim normalisedItem1 As String = _WhitespaceNormaliseService.NormaliseNewLineCharacters(item1)
            Dim normalisedItem2 As String = _WhitespaceNormaliseService.NormaliseNewLineCharacters(item2)
            Return String.Equals(normalisedItem1, normalisedItem2)

        Else

            Return String.Equals(item1, item2)

        End If

    End Function

    Public Shared Function AreEqual(item1 As Byte(),
                                    item2 As Byte()) As Boolean

        ' Through the Object overload, two Nothing arrays are already equal by reference, but a
        ' direct call with two Nothing arrays returns False here.
        If item1 Is Nothing OrElse item2 Is Nothing Then Return False
        Return ByteArrayComparison.UnsafeLongByteComparison(item1, item2)

    End Function

End Class
