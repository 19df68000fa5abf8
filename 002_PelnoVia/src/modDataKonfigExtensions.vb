Option Explicit On
Option Strict On

Public Module modDataKonfigExtensions

    ''' <summary>
    ''' Überprüft, ob Wert für den DK-Typ im korrekten Format übergeben wurde.
    ''' </summary>
    ''' <param name="value">Zu überprüfender Wert</param>
    ''' <returns>TRUE -> Wert hat das korrekte Format; FALSE -> Wert hat das inkorrekte Format</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function HasValueCorrectFormat(ByRef dk As clsDataKonfig, value As String) As Boolean
        If value Is Nothing Then Return False
        If dk Is Nothing Then Return False

        Return modValuePlausibility.HasDKValueCorrectFormat(dk.valuetyp, value)

    End Function

End Module
