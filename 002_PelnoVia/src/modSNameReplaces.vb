Public Module modSNameReplaces

    ''' <summary>
    ''' substitutes decimal point usage "." with underscore "_".
    ''' this will e.g. remedy URL usage
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    Public Function ReplaceDotWithUnderscore(input As String) As String
        ' Every dot is replaced, e.g. "a.b.c" becomes "a_b_c". Nothing throws.
        Return input.Replace(".", "_")
    End Function


End Module
