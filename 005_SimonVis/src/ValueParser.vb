' Turns pipe-separated date expressions of the form base|offset|unit into concrete dates, readable
' preview text or clsDiagramDate objects. The base is matched case-insensitively against the
' descriptions of RelativeStartingTime.Today and RelativeStartingTime.Now, and is otherwise parsed
' as an absolute date with DateTime.TryParse. The optional offset is a number, and the optional
' unit is one of the OffsetUnit descriptions, with hours as the default. ParseDateStringToDate
' resolves an expression to a DateTime, ParseDateStringToPreviewDateString renders it through
' GetReadableDate and the two GetReadableOffset overloads, and ParseDateStringToDiagramDate only
' classifies it. Each public function logs exceptions through LogError and returns a default
' value.
Imports System.Text
Imports PelnoVia

Public Module ValueParser

  ''' <summary>
  ''' Absolute dates in previews are shown as two-digit day and month, four-digit year and a 24-hour
  ''' time with seconds, whatever form the input had.
  ''' </summary>
  Private ReadOnly _DisplayDateTimeStringFormat As String = "dd.MM.yyyy HH:mm:ss"

  ''' <summary>
  ''' Parst <see cref="String"/> in <see cref="DateTime"/>-Wert.
  ''' </summary>
  ''' <param name="dateString">Ursprünglicher Textwert</param>
  ''' <param name="dateIdentifier">Kennzeichnung für Start- oder Endwert</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ParseDateStringToDate(dateString As String, dateIdentifier As DateIdentifier) As DateTime

    ' Empty or unusable input means no limit: a start bound becomes DateTime.MinValue, and any
    ' other identifier becomes DateTime.MaxValue.
    Dim defaultDate As DateTime = If(dateIdentifier = DateIdentifier.FromDate, DateTime.MinValue, DateTime.MaxValue)
    Dim today = DateTime.Now
    ' The clock is read here once per call, so the lambda below compares against one fixed
    ' instant.
    Dim now = DateTime.Now
    Dim startOfDay = now.Date
    Dim fallbackDateFunc As Func(Of DateTime) = Function() defaultDate

    If String.IsNullOrWhiteSpace(dateString) Then
      Return fallbackDateFunc.Invoke
    End If

    Dim baseDate As DateTime = DateTime.Now
    baseDate = baseDate.Date
    baseDate.AddHours(DateTime.Now.Hour)
    Dim valueString As String = dateString.ToLower
    ' Resolves only the base part. For an end bound, today means the start of tomorrow, so the
    ' whole current day is included. For example, called at 14:30, a start bound gives today 00:00
    ' and an end bound gives tomorrow 00:00. Text that matches neither keyword and is not a
    ' parseable date yields the fallback.
    Dim getDateFromStringFunc As Func(Of String, DateTime) = Function(startDateString As String)

                                                               Dim relativeDate = startDateString.ToLower
                                                               Dim absoluteDate As DateTime = DateTime.MinValue

                                                               If relativeDate.Equals(RelativeStartingTime.Today.GetEnumDescription.ToLower) Then        ' heute
                                                                 Return If(dateIdentifier = DateIdentifier.ToDate, startOfDay.AddDays(1), startOfDay)
                                                               ElseIf relativeDate.Equals(RelativeStartingTime.Now.GetEnumDescription.ToLower) Then  ' jetzt
                                                                 Return now
                                                               ElseIf DateTime.TryParse(relativeDate, absoluteDate) Then                                    ' absolutes Datum
                                                                 Return absoluteDate
                                                               Else                                                                                         ' Null-Datum
                                                                 Return fallbackDateFunc.Invoke
                                                               End If

                                                             End Function

    Try

      ' Without a pipe, the whole lowercased text is the base and no offset is applied.
      If valueString.Contains("|"c) Then

        Dim dateStringSplit = valueString.Split("|"c)
        Dim absoluteDate As Nullable(Of DateTime) = DateTime.MinValue

        absoluteDate = getDateFromStringFunc.Invoke(dateStringSplit(0))

        ' Hours is the offset unit unless a recognised unit follows; GetReadableOffset uses the
        ' same default for previews.
        Dim offsetFunc As Func(Of DateTime, Double, DateTime) = Function(fOffsetDate, fOffset) fOffsetDate.AddHours(fOffset)

        Dim dOffsetValue As Double = 0.0

        If dateStringSplit.Count > 1 Then

          ' If the offset is not numeric, TryParse leaves 0, so the base date comes back
          ' unchanged.
          Double.TryParse(dateStringSplit(1), dOffsetValue)

          If dateStringSplit.Count > 2 Then

            Dim sOffsetUnitString = dateStringSplit(2).ToLower

            ' Units are compared with the lowercased enum descriptions; an unknown unit keeps the
            ' hours default.
            If sOffsetUnitString = OffsetUnit.Minutes.GetEnumDescription.ToLower Then
              offsetFunc = Function(fOffsetDate, fOffset) fOffsetDate.AddMinutes(fOffset)
            ElseIf sOffsetUnitString = OffsetUnit.Hours.GetEnumDescription.ToLower Then
              offsetFunc = Function(fOffsetDate, fOffset) fOffsetDate.AddHours(fOffset)
            ElseIf sOffsetUnitString = OffsetUnit.Days.GetEnumDescription.ToLower Then
              offsetFunc = Function(fOffsetDate, fOffset) fOffsetDate.AddDays(fOffset)
            ElseIf sOffsetUnitString = OffsetUnit.Months.GetEnumDescription.ToLower Then
              offsetFunc = Function(fOffsetDate, fOffset) fOffsetDate.AddMonths(fOffset)
            ElseIf sOffsetUnitString = OffsetUnit.Years.GetEnumDescription.ToLower Then
              offsetFunc = Function(fOffsetDate, fOffset) fOffsetDate.AddYears(fOffset)
            End If

          End If

        End If

        If absoluteDate.HasValue Then
          ' Example: a base equal to the Today description, offset -2 and the Days description, as
          ' a start bound, give midnight two days before today. The offset is also added to a
          ' fallback date. A positive offset on MaxValue therefore throws
          ' ArgumentOutOfRangeException; the handler logs it, and the fallback is returned.
          Return If(offsetFunc IsNot Nothing, offsetFunc.Invoke(absoluteDate.Value, dOffsetValue), absoluteDate.Value)
        End If

      Else

        Dim relDate = DateTime.MinValue
        Return getDateFromStringFunc.Invoke(valueString)

      End If

    Catch ex As Exception

      LogError(ex)

    End Try

    ' falls irgendein Fehler auftritt: Fallback-Wert
    Return (fallbackDateFunc.Invoke)

  End Function

  ''' <summary>
  ''' Builds the display text as the readable base, followed by a space and the signed offset when
  ''' the offset is not zero. For example, now|3 gives the Now description, then + 3, then the Hours
  ''' description, because a missing unit counts as hours. Empty input returns the no-limit text.
  ''' </summary>
  Public Function ParseDateStringToPreviewDateString(dateString As String) As String

    Dim _NodeString As New StringBuilder
    Dim _NodeStringDefault As String = "Kein Limit (alle Werte)"

    If String.IsNullOrWhiteSpace(dateString) Then Return _NodeStringDefault

    Dim valueString As String = dateString.ToLower

    Try

      Dim dateParts = valueString.Split("|"c)
      Dim sBaseDate = dateParts.First
      Dim sOffset As Double = 0
      Dim sOffsetString As String
      Dim sUnitString As String = Nothing

      ' An unreadable base is written as the no-limit text, yet a following offset is still
      ' appended to it.
      _NodeString.Append(GetReadableDate(sBaseDate, _NodeStringDefault))

      If dateParts.Length > 1 Then

        ' A non-numeric offset becomes 0, which GetReadableOffset renders as an empty string, so
        ' nothing is appended.
        If Not Double.TryParse(dateParts.ElementAt(1), sOffset) Then
          sOffset = 0
        End If

        If dateParts.Length > 2 Then
          ' The unit text is already lowercase here, which is required to match the lowercase Case
          ' labels in the string overload.
          sUnitString = dateParts.ElementAt(2)
        End If

      End If

      sOffsetString = GetReadableOffset(sOffset, sUnitString)

      If Not String.IsNullOrWhiteSpace(sOffsetString) Then
        _NodeString.Append(" "c).Append(sOffsetString)
      End If

      Return _NodeString.ToString()

    Catch ex As Exception

      LogError(ex)

    End Try

    Return _NodeStringDefault

  End Function

  Private Function GetReadableDate(value As String, defaultValue As String) As String

    Dim valueLower As String = value.ToLower
    Dim parsedDate As DateTime = Nothing

    ' The relative keywords are returned in their original description casing rather than as the
    ' lowercased input; only absolute dates are reformatted.
    If valueLower.Equals(RelativeStartingTime.Today.GetEnumDescription.ToLower) Then
      Return RelativeStartingTime.Today.GetEnumDescription
    ElseIf valueLower.Equals(RelativeStartingTime.Now.GetEnumDescription.ToLower) Then
      Return RelativeStartingTime.Now.GetEnumDescription
    ElseIf DateTime.TryParse(valueLower, parsedDate) Then
      Return parsedDate.ToString(_DisplayDateTimeStringFormat)
    Else
      Return defaultValue
    End If

  End Function

  ''' <summary>
  ''' Maps a unit string to OffsetUnit. Nothing or an unknown string leaves the unit empty, and the
  ''' other overload then uses hours.
  ''' </summary>
  Private Function GetReadableOffset(value As Double, Optional unitString As String = Nothing) As String

    Dim unit? As OffsetUnit = Nothing

    If unitString IsNot Nothing Then

      Select Case unitString
        Case OffsetUnit.Minutes.GetEnumDescription.ToLower
          unit = OffsetUnit.Minutes
        Case OffsetUnit.Hours.GetEnumDescription.ToLower
          unit = OffsetUnit.Hours
        Case OffsetUnit.Days.GetEnumDescription.ToLower
          unit = OffsetUnit.Days
        Case OffsetUnit.Months.GetEnumDescription.ToLower
          unit = OffsetUnit.Months
        Case OffsetUnit.Years.GetEnumDescription.ToLower
          unit = OffsetUnit.Years
      End Select

    End If

    Return GetReadableOffset(value, unit)

  End Function

  Private Function GetReadableOffset(value As Double, unit As OffsetUnit?) As String
    Dim selectedUnit As OffsetUnit = If(unit, OffsetUnit.Hours)
    Dim offsetUnitString = selectedUnit.GetEnumDescription()
    Dim offsetSign = Math.Sign(value)

    ' Math.Sign selects the sign character, and zero gets none. The magnitude follows after a
    ' space, so -2 becomes "- 2".
    Dim offsetSignString As String =
      If(offsetSign > 0, "+",
      If(offsetSign < 0, "-",
      ""))

    Dim offsetValue As Double = Math.Abs(value)

    ' A magnitude of 0 returns an empty string. A magnitude of exactly 1 drops the last character
    ' of the unit description to form the singular, so the descriptions must end in a one-letter
    ' plural ending. For example, 1.5 keeps the full description, while -1 shows "- 1" and the
    ' shortened one.
    Select Case offsetValue
      Case 0
        Return ""
      Case 1
        Dim offsetUnitStringSingular = offsetUnitString.Substring(0, offsetUnitString.Length - 1)
        Return $"{offsetSignString} {offsetValue} {offsetUnitStringSingular}"
      Case Else
        Return $"{offsetSignString} {offsetValue} {offsetUnitString}"
    End Select
  End Function

  ''' <summary>
  ''' Versucht einen neuen DiagramDate-Wert aus dem <paramref name="dateString"/> zu generieren
  ''' </summary>
  ''' <param name="dateString">Hier muss ein Datum im (IsDate) oder Ausdruck von <see cref="RelativeStartingTime"/> stehen</param>
  ''' <returns>Gibt ein Datum zurück, welches aus dem übergebenen String generiert wurde oder Nothing</returns>
  ''' <remarks></remarks>
  Public Function ParseDateStringToDiagramDate(dateString As String) As clsDiagramDate

    Dim now = DateTime.Now()
    Dim today = now.Date

    ' The fallback keeps the original, not lowercased, text with DateRange.Unset, so the entered
    ' expression is still available to the caller.
    Dim defaultValueFunc As Func(Of clsDiagramDate) = Function()
                                                        Return New clsDiagramDate(dateString, DateRange.Unset)
                                                      End Function

    If String.IsNullOrWhiteSpace(dateString) Then
      Return defaultValueFunc.Invoke()
    End If

    Dim valueString = dateString.ToLower

    Try

      Dim dRangeType As DateRange = DateRange.Unset
      Dim iRelativeTime As RelativeStartingTime = RelativeStartingTime.Now
      Dim dOffset As Double = 0.0
      Dim iOffsetUnit As OffsetUnit = OffsetUnit.Hours

      Dim dtAbsoluteDate As DateTime = New DateTime()

      ' Split always yields at least one part, so the base is always classified.
      Dim periodItems() = valueString.Split("|"c)

      If periodItems.Length > 0 Then

        Dim relativeStartValue = periodItems(0).ToLower
        Dim absoluteDate As DateTime = DateTime.MinValue

        If relativeStartValue.Equals(RelativeStartingTime.Today.GetEnumDescription.ToLower) Then            ' heute
          dRangeType = DateRange.Relative
          iRelativeTime = RelativeStartingTime.Today
        ElseIf relativeStartValue.Equals(RelativeStartingTime.Now.GetEnumDescription.ToLower) Then          ' jetzt
          dRangeType = DateRange.Relative
          iRelativeTime = RelativeStartingTime.Now
        ElseIf DateTime.TryParse(relativeStartValue, absoluteDate) Then                                     ' absolutes Datum
          dRangeType = DateRange.Absolute
          dtAbsoluteDate = absoluteDate
        Else                                                                                                ' Null-Datum
          dRangeType = DateRange.Unset
        End If

      End If

      ' Offset and unit are read only for relative bases; any further parts after an absolute date
      ' are ignored.
      If dRangeType = DateRange.Relative Then

        If periodItems.Length > 1 Then

          ' An unparseable offset stays 0.
          Double.TryParse(periodItems(1), dOffset)

          If periodItems.Length > 2 Then

            Dim offsetUnitString = periodItems(2).ToLower

            If offsetUnitString = OffsetUnit.Minutes.GetEnumDescription.ToLower Then
              iOffsetUnit = OffsetUnit.Minutes
            ElseIf offsetUnitString = OffsetUnit.Hours.GetEnumDescription.ToLower Then
              iOffsetUnit = OffsetUnit.Hours
            ElseIf offsetUnitString = OffsetUnit.Days.GetEnumDescription.ToLower Then
              iOffsetUnit = OffsetUnit.Days
            ElseIf offsetUnitString = OffsetUnit.Months.GetEnumDescription.ToLower Then
              iOffsetUnit = OffsetUnit.Months
            ElseIf offsetUnitString = OffsetUnit.Years.GetEnumDescription.ToLower Then
              iOffsetUnit = OffsetUnit.Years
            Else
              ' An unknown unit falls back to hours, the same default ParseDateStringToDate and
              ' the preview use.
              iOffsetUnit = OffsetUnit.Hours
            End If

          End If

        End If

      End If

      ' Prozessor
      Select Case dRangeType

        Case DateRange.Unset
          Return defaultValueFunc.Invoke()

        Case DateRange.Absolute
          ' Absolute expressions carry the parsed date. For relative ones, no DateTime is computed
          ' here; the keyword, unit and offset are passed on as they are.
          Return New clsDiagramDate(dateString, dRangeType, dtAbsoluteDate)

        Case DateRange.Relative
          Return New clsDiagramDate(dateString, dRangeType, iRelativeTime, iOffsetUnit, dOffset)

      End Select

    Catch ex As Exception

      ' Exceptions are logged and end in the same Unset result as unrecognised input.
      LogError(ex)

    End Try

    Return defaultValueFunc.Invoke()

  End Function

End Module
