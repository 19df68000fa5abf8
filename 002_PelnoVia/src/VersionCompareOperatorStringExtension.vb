' Maps operator strings to VersionCompareOperator members, and compares System.Version values over
' a chosen number of components. The operator table is built on the first lookup by reading the
' VersionOperatorAttribute of each enum member through GetVersionOperator.
' GetVersionCompareOperator then looks a string up in that table. The six comparison extensions
' all reduce to the sign of CompareVersions, which checks Major, Minor, Build and Revision in
' turn.
Imports System.Runtime.CompilerServices

Public Module VersionCompareOperatorStringExtension

    ''' <summary>
    ''' Lazy's default mode builds the table once, even under concurrent first calls. If the factory
    ''' throws, for example because two members list the same operator string and Add fails, that
    ''' exception is cached and rethrown on every later lookup.
    ''' </summary>
    Private ReadOnly _OperatorTable As New Lazy(Of Dictionary(Of String, VersionCompareOperator))(AddressOf CreateOperatorDictionary)
    Private Function CreateOperatorDictionary() As Dictionary(Of String, VersionCompareOperator)
        Dim Value As New Dictionary(Of String, VersionCompareOperator)
        For Each EnumValue In [Enum].GetValues(GetType(VersionCompareOperator)).OfType(Of VersionCompareOperator)
            Dim VersionOperatorList = EnumValue.GetVersionOperator
            ' A member without the attribute gets an empty array from GetVersionOperator, so it
            ' adds nothing and cannot be found by string.
            If VersionOperatorList Is Nothing OrElse VersionOperatorList.Length = 0 Then Continue For

            For Each VersionOperator In VersionOperatorList
                Value.Add(VersionOperator, EnumValue)
            Next
        Next
        Return Value
    End Function

    <Extension>
    Public Function GetVersionOperator(EnumConstant As [Enum]) As String()
        ' The constant must be a single named member, because its ToString name is used to find
        ' the field. Only the first VersionOperatorAttribute found is read.
        Dim fi As System.Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Dim attr() As VersionOperatorAttribute = DirectCast(fi.GetCustomAttributes(GetType(VersionOperatorAttribute), False), VersionOperatorAttribute())
        If attr.Length > 0 Then
            Return attr.First.Operators
        Else
            Return {}
        End If
    End Function

    Public Function GetVersionCompareOperator(operatorValue As String) As VersionCompareOperator?
        ' Blank input and unknown strings both yield Nothing. The match uses the dictionary's
        ' default comparer, so it is exact and case-sensitive, with no trimming.
        If String.IsNullOrWhiteSpace(operatorValue) Then Return Nothing

        Dim OperatorTable = _OperatorTable.Value
        If OperatorTable Is Nothing Then Return Nothing

        Dim Result As VersionCompareOperator = VersionCompareOperator.Equal
        If Not OperatorTable.TryGetValue(operatorValue, Result) Then Return Nothing
        Return Result
    End Function

    ''' <summary>
    ''' Each of these extensions passes significantParts straight to CompareVersions and only tests
    ''' the sign of its result.
    ''' </summary>
    <Extension>
    Public Function IsEqualTo(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) = 0
    End Function

    <Extension>
    Public Function IsNotEqualTo(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) <> 0
    End Function

    <Extension>
    Public Function IsLessOrEqualThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) <= 0
    End Function

    <Extension>
    Public Function IsLessThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) < 0
    End Function

    <Extension>
    Public Function IsGreaterThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) > 0
    End Function

    <Extension>
    Public Function IsGreaterOrEqualThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) >= 0
    End Function

    ''' <summary>
    ''' Checks components in order and returns at the first difference. For 1.2.3 against 1.2.5, two
    ''' parts give 0 (equal) and three give -1. A value of 0 or less always gives 0, and anything
    ''' above 4 acts as 4. Unset Build and Revision read as -1, so 1.2 is less than 1.2.0 with three
    ''' parts.
    ''' </summary>
    Private Function CompareVersions(v1 As Version, v2 As Version, significantParts As Integer) As Integer
        If significantParts >= 1 Then
            If v1.Major <> v2.Major Then
                Return If(v1.Major > v2.Major, 1, -1)
            End If
        End If
        If significantParts >= 2 Then
            If v1.Minor <> v2.Minor Then
                Return If(v1.Minor > v2.Minor, 1, -1)
            End If
        End If
        If significantParts >= 3 Then
            If v1.Build <> v2.Build Then
                Return If(v1.Build > v2.Build, 1, -1)
            End If
        End If
        If significantParts >= 4 Then
            If v1.Revision <> v2.Revision Then
                Return If(v1.Revision > v2.Revision, 1, -1)
            End If
        End If
        Return 0
    End Function

End Module
