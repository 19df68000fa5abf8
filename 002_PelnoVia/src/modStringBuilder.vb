' Lists an object's numbered properties as aligned name/value lines, found by reflection.
Imports System.Text

Module modStringBuilder

    Function GetFormattedParamValues(item As IParamName, paramNameFormat As String, maxParamCount As Integer) As String
        Dim sb As New StringBuilder
        Dim rowFormat As String = "{0, -20}: {1}"

        Dim t = item.GetType
        If t Is Nothing Then Return ""

        ' With paramNameFormat "Param{0}" and maxParamCount 3, this looks up Param1 to Param3.
        ' Absent properties are skipped, blank values print "<no value>", and names are
        ' left-aligned in 20 characters.
        For index = 1 To maxParamCount
            Dim paramName = String.Format(paramNameFormat, index)
            Dim paramNameInfo = t.GetProperty(paramName)
            If paramNameInfo IsNot Nothing Then
                Dim paramValueAsString = paramNameInfo.GetValue(item)?.ToString()

                paramValueAsString = If(String.IsNullOrWhiteSpace(paramValueAsString), "<no value>", paramValueAsString)
                sb.AppendFormat(rowFormat, paramName, paramValueAsString).AppendLine()
            End If
        Next
        Return sb.ToString
    End Function

End Module
