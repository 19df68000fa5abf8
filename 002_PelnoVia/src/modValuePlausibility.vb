' Checks whether text parses as the kind of value a DataKonfigTyp names; Nothing always fails.
Imports PelnoVia.clsDataKonfig

Public Module modValuePlausibility

    Public Function HasDKValueCorrectFormat(dkValueType As DataKonfigTyp, value As String) As Boolean
        If value Is Nothing Then Return False
        Select Case dkValueType
            Case DataKonfigTyp._Integer
                Return CBool(TryParseLong(value))
            Case DataKonfigTyp._Bool
                ' Bool is checked as an integer, so "1" or "0" pass but "True" fails.
                Return CBool(TryParseInteger(value))
            Case DataKonfigTyp._Numeric
                Return CBool(TryParseDouble(value))
            ' String and XAML accept any text that is not Nothing.
            Case DataKonfigTyp._String, DataKonfigTyp._XAML
                Return True
            Case DataKonfigTyp._nix
                Return False
        End Select
        ' Any type not listed above is rejected.
        Return False
    End Function

    ''' <summary>
    ''' Returns the TryParse result as Object, which CBool converts back; the parsed value is
    ''' discarded.
    ''' </summary>
    Private Function TryParseLong(value As String)
        Dim sourceString = value
        Dim result As Long = 0
        Return Long.TryParse(sourceString, result)
    End Function
    Private Function TryParseInteger(value As String)
        Dim sourceString = value
        Dim result As Integer = 0
        Return Integer.TryParse(sourceString, result)
    End Function
    Private Function TryParseDouble(value As String)
        Dim sourceString = value
        Dim result As Double = 0
        Return Double.TryParse(sourceString, result)
    End Function

End Module
