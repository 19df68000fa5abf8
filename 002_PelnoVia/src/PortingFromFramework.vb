''' <summary>
''' Supplies date-arithmetic and value-check helpers as plain module functions: DateDiff and DateAdd
''' switch on DateInterval, using TimeSpan totals or Add methods for seconds through days and
''' calendar fields for months and years.
''' </summary>
Public Module PortingFromFramework

    Enum DateInterval
        Second
        Minute
        Hour
        Day
        Month
        Year
    End Enum

    Function DateDiff(ByVal Interval As DateInterval, ByVal StartDate As Date, ByVal EndDate As Date) As Long

        Dim LngDateDiffValue As Long = 0

        Dim TS As System.TimeSpan = EndDate.Subtract(StartDate)

        Select Case Interval
            Case DateInterval.Second
                ' TimeSpan totals are fractional, and CType to Long rounds to nearest with ties to
                ' even: 90 seconds gives 2 minutes, and 150 seconds also gives 2. An EndDate
                ' before StartDate gives a negative count.
                LngDateDiffValue = CType(TS.TotalSeconds, Long)
            Case DateInterval.Minute
                LngDateDiffValue = CType(TS.TotalMinutes, Long)
            Case DateInterval.Hour
                LngDateDiffValue = CType(TS.TotalHours, Long)
            Case DateInterval.Day
                LngDateDiffValue = CType(TS.TotalDays, Long)
            Case DateInterval.Month
                ' Counts month boundaries only and ignores days, so Jan 31 to Feb 1 gives 1;
                ' Math.Abs makes months and years unsigned, unlike the time-based cases.
                LngDateDiffValue = Math.Abs(((EndDate.Year - StartDate.Year) * 12) + (EndDate.Month - StartDate.Month))
            Case DateInterval.Year
                LngDateDiffValue = Math.Abs(EndDate.Year - StartDate.Year)
            Case Else
                LngDateDiffValue = 0
        End Select

        Return LngDateDiffValue

    End Function


    Function DateAdd(ByVal Interval As DateInterval, ByVal Count As Integer, ByVal StartDate As Date) As Date

        Dim DtReturnDate As Date

        Select Case Interval
            Case DateInterval.Second
                DtReturnDate = StartDate.AddSeconds(Count)
            Case DateInterval.Minute
                DtReturnDate = StartDate.AddMinutes(Count)
            Case DateInterval.Hour
                DtReturnDate = StartDate.AddHours(Count)
            Case DateInterval.Day
                DtReturnDate = StartDate.AddDays(Count)
            Case DateInterval.Month
                DtReturnDate = StartDate.AddMonths(Count)
            Case DateInterval.Year
                DtReturnDate = StartDate.AddYears(Count)
            Case Else
                DtReturnDate = StartDate
        End Select

        Return DtReturnDate

    End Function


    Function IsNothing(sender As Object) As Boolean

        Return sender Is Nothing

    End Function

    Function IsDBNull(sender As Object) As Boolean

        ' Calls Equals on sender, so sender must not be Nothing.
        Return sender.Equals(DBNull.Value)

    End Function

    Function IsNumeric(value As String) As Boolean
        ' Parses with the current culture; Nothing or empty text gives False.
        Return Double.TryParse(value, Nothing)
    End Function

End Module
