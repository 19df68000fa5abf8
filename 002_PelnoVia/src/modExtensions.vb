Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.Runtime.CompilerServices

Public Module modExtensions

#Region " Constants "

    ''' <summary>
    ''' Both sides of the websocket link format and parse with this culture: decimal comma and
    ''' day-before-month dates.
    ''' </summary>
    Public ReadOnly _WebsocketCulture As CultureInfo = New CultureInfo("de-DE")

#End Region

#Region " Funktionen "

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetEnumDescription(EnumConstant As System.Enum) As String

        ' GetField finds only declared constants; a combined or undefined enum value gives
        ' Nothing here and the next call throws.
        Dim fi As Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Dim attributes() As System.ComponentModel.DescriptionAttribute =
            CType(fi.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False),
                  ComponentModel.DescriptionAttribute())

        ' The first Description attribute wins; without one, the constant's name is returned.
        If (attributes.Length > 0) Then

            Return attributes(0).Description

        Else

            Return EnumConstant.ToString

        End If

    End Function

    ''' <summary>
    ''' case insensitive invariant compare
    ''' </summary>
    ''' <param name="s1"></param>
    ''' <param name="s2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function EqualTo(ByVal s1 As String, ByVal s2 As String) As Boolean

        ' Nothing on either side gives False, even when both are Nothing.
        If s1 Is Nothing OrElse s2 Is Nothing Then Return False
        If s1.Length <> s2.Length Then Return False

        Return s1.Equals(s2, StringComparison.InvariantCultureIgnoreCase)

    End Function

    ''' <summary>
    ''' Prüft ob in s1 der String s2 enthalten ist. Groß- und Kleinschreibung wird ignoriert
    ''' </summary>
    ''' <param name="s1">String in welchem nach s2 gesucht wird</param>
    ''' <param name="s2">String der in s1 gesucht wird</param>
    ''' <returns>True -> s2 kommt in s1 vor; False -> s2 kommt nicht in s1 vor</returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function ContainsInvariant(ByVal s1 As String, ByVal s2 As String) As Boolean

        If String.IsNullOrWhiteSpace(s1) Then Return False
        ' A whitespace-only s2 gives False even if s1 contains it.
        If String.IsNullOrWhiteSpace(s2) Then Return False

        Dim res As Integer = s1.IndexOf(s2, StringComparison.InvariantCultureIgnoreCase)

        Return res >= 0

    End Function

    ''' <summary>
    ''' aufgefüllt auf übergebene länge mit "leerzeichen" -> zeichen kann übergeben werden
    ''' default -> links bündig
    ''' </summary>
    ''' <param name="inputString"></param>
    ''' <param name="desiredLength"></param>
    ''' <param name="fillCharacter"></param>
    ''' <param name="rightAligned"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function SizeStringToLength(ByVal inputString As String, ByVal desiredLength As Integer,
                                       Optional ByVal fillCharacter As Char = " "c,
                                       Optional ByVal rightAligned As Boolean = False) As String

        ' Null or whitespace input gives only fill characters, e.g. desiredLength 3 gives "
        ' ".
        If String.IsNullOrWhiteSpace(inputString) Then Return New String(fillCharacter, desiredLength)

        ' Longer input is cut, so the result is always exactly desiredLength characters; a
        ' negative length throws.
        If inputString.Length > desiredLength Then inputString = inputString.Substring(0, desiredLength)

        If rightAligned Then
            ' Example: "ab", 5, "0"c, right-aligned gives "000ab".
            Return $"{New String(fillCharacter, desiredLength - inputString.Length)}{inputString}"
        Else
            Return $"{inputString}{New String(fillCharacter, desiredLength - inputString.Length)}"
        End If

    End Function

    <Extension()>
    Public Function IsNullOrEmpty(Of T)(ByVal itemCollection As IEnumerable(Of T)) As Boolean

        If itemCollection Is Nothing Then

            Return True

        ElseIf TypeOf itemCollection Is ICollection(Of T) Then

            ' Count avoids a full enumeration; other sequences stop at the first element via
            ' Any.
            Return CType(itemCollection, ICollection(Of T)).Count = 0

        Else

            Return Not itemCollection.Any

        End If

    End Function

    <Extension()>
    Public Function IsNullOrEmpty(ByVal valueString As String) As Boolean

        Return String.IsNullOrEmpty(valueString)

    End Function

    <Extension()>
    Public Function IsNullOrWhiteSpace(ByVal valueString As String) As Boolean

        Return String.IsNullOrWhiteSpace(valueString)

    End Function

    ''' <summary>
    ''' Überprüft ob valueString (ignorecase) einem der compareValues entspricht 
    ''' </summary>
    ''' <param name="valueString"></param>
    ''' <param name="compareValues"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function EqualsOneOf(ByVal valueString As String, ByVal ParamArray compareValues As String()) As Boolean

        If String.IsNullOrWhiteSpace(valueString) Then Return False
        If compareValues Is Nothing OrElse compareValues.Length <= 0 Then Return False

        For Each item As String In compareValues

            ' Null or whitespace entries in compareValues never match.
            If Not String.IsNullOrWhiteSpace(item) AndAlso String.Equals(valueString, item, StringComparison.OrdinalIgnoreCase) Then Return True

        Next

        Return False

    End Function

    ''' <summary>
    ''' wenn *valueString* kürzer als *maxLength* wird valueString zurückgegeben,
    ''' andernfalls wird valueString abgeschnitten auf *maxLength* und, falls *truncationSuffix* definiert ist, mit diesem erweitert.
    ''' </summary>
    ''' <param name="valueString"></param>
    ''' <param name="maxLength"></param>
    ''' <param name="truncationSuffix"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function Truncate(ByVal valueString As String, ByVal maxLength As Integer, Optional ByVal truncationSuffix As String = "") As String

        ' Nothing is returned unchanged. The suffix comes on top of maxLength: "abcdef", 3,
        ' "..." gives "abc...".
        If valueString Is Nothing OrElse valueString.Length <= maxLength Then Return valueString
        Return valueString.Substring(0, maxLength) & truncationSuffix

    End Function

    <Extension()>
    Public Function ToWebsocketString(ByVal value As Double) As String

        ' 1234.5 is written as "1234,5"; the default "G" format adds no group separator.
        Return value.ToString(CType(_WebsocketCulture, IFormatProvider))

    End Function

    <Extension()>
    Public Function ToWebsocketString(ByVal value As Date) As String

        Return value.ToString(CType(_WebsocketCulture, IFormatProvider))

    End Function

    ''' <summary>
    ''' Returns the (double) value converted from a string. If convertion fails the defaultIfNotParsable will be returned
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="defaultIfNotParsable"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function FromWebsocketToDouble(ByVal value As String, Optional ByVal defaultIfNotParsable As Double = 0) As Double

        Dim res As Double = defaultIfNotParsable

        ' NumberStyles.Any allows thousands separators, and "." is the de-DE group separator,
        ' so "1.5" parses as 15 and "1,5" as 1.5.
        If Double.TryParse(value, NumberStyles.Any, DirectCast(_WebsocketCulture, IFormatProvider), res) Then

            Return res

        End If

        Return defaultIfNotParsable

    End Function

    <Extension()>
    Public Function FromWebsocketToDateTime(ByVal value As String, Optional ByVal defaultIfNotParsable As Date? = Nothing) As Date?

        ' TryParse overwrites res on failure, so the default is returned explicitly. With no
        ' default given, failure yields Nothing.
        Dim res As Date = defaultIfNotParsable.GetValueOrDefault()

        If System.DateTime.TryParse(value, CType(_WebsocketCulture, IFormatProvider), DateTimeStyles.None, res) Then

            Return res

        End If

        Return defaultIfNotParsable

    End Function

#End Region

End Module
