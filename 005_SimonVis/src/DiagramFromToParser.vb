' Turns a chart start or end setting into a DateTime relative to a supplied now. ParseFromToValue
' picks ParseFromValue or ParseToValue by DiagramFromTo. Both check for the keywords "heute",
' "stunde" and "jetzt" in that order, ignoring case, and otherwise try DateTime.TryParse. Each
' keyword helper reads an optional whole-number offset after a pipe. The To variant moves the day
' and hour keywords to the end of their period, so a From/To pair spans the whole day or hour.
Imports PelnoVia
Public Module DiagramFromToParser
    ''' <summary>
    ''' Resolves a chart start or end keyword relative to now. On an unknown dateType or any
    ''' exception the result is the start of now's hour.
    ''' </summary>
    Public Function ParseFromToValue(value As String, dateType As DiagramFromTo, now As DateTime) As DateTime
        Dim d = now.Date
        d = d.AddHours(now.Hour)
        Dim dtm As DateTime = d
        Try
            Select Case dateType
                Case DiagramFromTo.From
                    dtm = ParseFromValue(value, now)
                Case DiagramFromTo.To
                    dtm = ParseToValue(value, now)
                Case Else
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return dtm
    End Function

    ''' <summary>
    ''' A value containing several keywords is resolved by the first one checked. Text that matches
    ''' no keyword and does not parse falls back to midnight of now's date, not to the start of the
    ''' hour used by ParseFromToValue.
    ''' </summary>
    Friend Function ParseFromValue(value As String, now As DateTime) As DateTime
        Dim d = now.Date
        Dim dh = d.AddHours(now.Hour)
        Dim rDtm As DateTime = d
        If value.Contains("heute", StringComparison.OrdinalIgnoreCase) Then rDtm = GetHeute(value, d) : Return rDtm
        If value.Contains("stunde", StringComparison.OrdinalIgnoreCase) Then rDtm = GetStunde(value, dh) : Return rDtm
        If value.Contains("jetzt", StringComparison.OrdinalIgnoreCase) Then rDtm = GetJetzt(value, now) : Return rDtm
        Dim re As DateTime
        If DateTime.TryParse(value, re) Then rDtm = re : Return rDtm
        Return rDtm
    End Function
    ''' <summary>
    ''' For example, "heute|-2" gives midnight two days back plus one day, which is midnight at the
    ''' start of yesterday. "stunde" likewise gains one hour. "jetzt" is not shifted, so it returns
    ''' the same instant as in ParseFromValue.
    ''' </summary>
    Friend Function ParseToValue(value As String, now As DateTime) As DateTime
        Dim d = now.Date
        Dim dh = d.AddHours(now.Hour)
        Dim rDtm As DateTime = d
        If value.Contains("heute", StringComparison.OrdinalIgnoreCase) Then rDtm = GetHeute(value, d).AddDays(1) : Return rDtm
        If value.Contains("stunde", StringComparison.OrdinalIgnoreCase) Then rDtm = GetStunde(value, dh).AddHours(1) : Return rDtm
        If value.Contains("jetzt", StringComparison.OrdinalIgnoreCase) Then rDtm = GetJetzt(value, now) : Return rDtm
        Dim re As DateTime
        If DateTime.TryParse(value, re) Then rDtm = re : Return rDtm
        Return rDtm
    End Function

    ''' <summary>
    ''' Only the segment after the first pipe is read, as a day offset. Later segments are ignored.
    ''' A missing pipe or non-integer text leaves midnight of startDate.
    ''' </summary>
    Friend Function GetHeute(value As String, startDate As DateTime) As DateTime
        Dim neu = startDate.Date
        If Not value.Contains("|") Then Return neu
        Dim arr = value.Split("|", StringSplitOptions.None)
        Dim diff As Integer = 0
        If arr.Length > 1 Then
            If Integer.TryParse(arr(1), diff) Then
                neu = neu.AddDays(diff)
            End If
        End If
        Return neu
    End Function

    ''' <summary>
    ''' The result is truncated to the whole hour of startDate, and the pipe offset counts in hours.
    ''' For example, 14:37 with "stunde|-3" gives 11:00.
    ''' </summary>
    Friend Function GetStunde(value As String, startDate As DateTime) As DateTime
        Dim neu = startDate.Date.AddHours(startDate.Hour)
        If Not value.Contains("|") Then Return neu
        Dim arr = value.Split("|", StringSplitOptions.None)
        Dim diff As Integer = 0
        If arr.Length > 1 Then
            If Integer.TryParse(arr(1), diff) Then
                neu = neu.AddHours(diff)
            End If
        End If
        Return neu
    End Function

    ''' <summary>
    ''' The time of day is kept unchanged, and the pipe offset counts in days, not hours.
    ''' </summary>
    Friend Function GetJetzt(value As String, startDate As DateTime) As DateTime
        Dim neu = startDate
        If Not value.Contains("|") Then Return neu
        Dim arr = value.Split("|", StringSplitOptions.None)
        Dim diff As Integer = 0
        If arr.Length > 1 Then
            If Integer.TryParse(arr(1), diff) Then
                neu = neu.AddDays(diff)
            End If
        End If
        Return neu
    End Function

End Module
