' Enums for date-range settings: absolute or relative mode, which endpoint is meant, the relative
' starting time and the offset unit. Description attributes give display labels.
Imports System.ComponentModel

''' <summary>
''' Unset has value zero, so it is what an uninitialized DateRange holds.
''' </summary>
Public Enum DateRange
    Unset
    Absolute
    Relative
End Enum

Public Enum DateIdentifier
    FromDate
    ToDate
End Enum

Public Enum RelativeStartingTime
    <Description("Heute")>
    Today
    <Description("Jetzt")>
    Now
End Enum

Public Enum OffsetUnit
    <Description("Minuten")>
    Minutes
    <Description("Stunden")>
    Hours
    <Description("Tage")>
    Days
    <Description("Monate")>
    Months
    <Description("Jahre")>
    Years
End Enum
