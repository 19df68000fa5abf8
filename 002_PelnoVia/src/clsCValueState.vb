''' <summary>
''' Carries the input for the write functions, and in clsDateString a string paired with a time.
''' Each clsWriteAction_Input constructor fills one value slot, chosen by the argument's type, plus
''' the date and flags; the other slots keep their defaults.
''' </summary>
Public Class clsWriteAction_Input
    'alle Werte als Input für die Write - Funktionen
    Public Property InputValueString As String = ""
    Public Property InputValueNumeric As Double
    Public Property InputValueIntBool As Integer
    Public Property InputDate As Date
    Public Property IsFromUDP As Boolean
    Public Property DontTrigger As Boolean
    'not yet really active! 
    Public Property NormalWriteRoutine As Boolean
    ''' <summary>
    ''' The parameters are ByRef but are only read, so the caller's variables stay unchanged.
    ''' Passing a Double picks this overload and an Integer picks the Integer one; either way
    ''' InputValueString stays "" and the other numeric slot stays 0.
    ''' </summary>
    Public Sub New(ByRef inputValueNumeric As Double, ByRef inputDate As Date, ByRef isFromUDP As Boolean, ByRef dontTrigger As Boolean, Optional ByRef normalWriteRoutine As Boolean = True)
        Me.InputValueNumeric = inputValueNumeric
        Me.InputDate = inputDate
        Me.IsFromUDP = isFromUDP
        Me.DontTrigger = dontTrigger
        Me.NormalWriteRoutine = normalWriteRoutine
    End Sub
    Public Sub New(ByRef inputValueString As String, ByRef inputDate As Date, ByRef isFromUDP As Boolean, ByRef dontTrigger As Boolean, Optional ByRef normalWriteRoutine As Boolean = True)
        Me.InputValueString = inputValueString
        Me.InputDate = inputDate
        Me.IsFromUDP = isFromUDP
        Me.DontTrigger = dontTrigger
        Me.NormalWriteRoutine = normalWriteRoutine
    End Sub
    Public Sub New(ByRef inputValueIntBool As Integer, ByRef inputDate As Date, ByRef isFromUDP As Boolean, ByRef dontTrigger As Boolean, Optional ByRef normalWriteRoutine As Boolean = True)
        Me.InputValueIntBool = inputValueIntBool
        Me.InputDate = inputDate
        Me.IsFromUDP = isFromUDP
        Me.DontTrigger = dontTrigger
        Me.NormalWriteRoutine = normalWriteRoutine
    End Sub

End Class

Public Class clsDateString
    Public ReadOnly Property Timestamp As DateTime
    Public ReadOnly Property StringValue As String
    Public Sub New(stringValue As String, Optional timestamp As DateTime? = Nothing)
        ' A missing timestamp becomes DateTime.Now at construction time, not at the time of use.
        Me.Timestamp = If(timestamp, DateTime.Now)
        Me.StringValue = stringValue
    End Sub
End Class
