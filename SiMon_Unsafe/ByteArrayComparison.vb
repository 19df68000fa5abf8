''' <summary>
''' Fast comparison of byte arrays: eight bytes at a time as Long, the rest byte by byte.
''' </summary>
Public NotInheritable Class ByteArrayComparison

    Private Sub New()
    End Sub

    ''' <summary>True when both arrays have the same length and the same bytes.</summary>
    Public Shared Function UnsafeLongByteComparison(first As Byte(), second As Byte()) As Boolean
        If first Is second Then Return True
        If first Is Nothing OrElse second Is Nothing OrElse first.Length <> second.Length Then Return False
        Dim i As Integer = 0
        While i + 8 <= first.Length
            If BitConverter.ToInt64(first, i) <> BitConverter.ToInt64(second, i) Then Return False
            i += 8
        End While
        While i < first.Length
            If first(i) <> second(i) Then Return False
            i += 1
        End While
        Return True
    End Function
End Class
