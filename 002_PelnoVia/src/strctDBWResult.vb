''' <summary>
''' Holds a Boolean outcome with a reason and extra text; each Set method changes one field and
''' returns a copy of the structure, so chained calls build up the returned copy.
''' </summary>
Public Structure strctDBWResult
    Public Result As Boolean
    Public AdditionalInfo As String
    Public Reason As String

    Public Function SetReasonAndReturn(input As String) As strctDBWResult
        Reason = input
        Return Me
    End Function

    Public Function SetResultAndReturn(input As Boolean) As strctDBWResult
        Result = input
        Return Me
    End Function

    Public Function SetAdditionalInfoAndReturn(input As String) As strctDBWResult
        AdditionalInfo = input
        Return Me
    End Function
End Structure
