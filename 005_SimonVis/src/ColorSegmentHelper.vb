''' <summary>
''' Turns a pipe-separated "start|color|end|color|end..." string into adjacent segments, each end
''' doubling as the next start: "0|red|5|blue|10" gives 0–5 red and 5–10 blue.
''' </summary>
Public Module ColorSegmentHelper
    Public Function ParseColorSegments(valueString As String) As List(Of ActiveColorSegment)
        Dim segments As New List(Of ActiveColorSegment)

        Dim ind As Integer = 0
        Dim start As Double = 0
        Dim color As String = ""
        Dim ending As Double = 0

        Try
            Dim segmentStrings = valueString.Split("|"c)

            ' Only an odd count of three or more keeps every color between two numbers; any other
            ' count gives an empty list.
            If segmentStrings.Count < 3 OrElse segmentStrings.Count Mod 2 = 0 Then Return segments

            Do
                start = Double.Parse(segmentStrings(ind + 0))
                color = segmentStrings(ind + 1)
                ending = Double.Parse(segmentStrings(ind + 2))
                segments.Add(New ActiveColorSegment() With {.StartValue = start, .EndValue = ending, .Color = color})
                ind = ind + 2
            Loop While (ind + 2 < segmentStrings.Count)
            Return segments
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return New List(Of ActiveColorSegment)
    End Function
End Module
