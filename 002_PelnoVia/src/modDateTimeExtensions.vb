' Tells whether start plus duration lies strictly before the given date, so the exact end moment
' does not count as up yet.
Option Explicit On
Option Strict On

Public Module modDateTimeExtensions

    <Runtime.CompilerServices.Extension()>
    Public Function TimeIsUp(startingTime As Date, time As TimeSpan, upConditionDate As Date) As Boolean

        Return startingTime + time < upConditionDate

    End Function

End Module
