''' <summary>
''' Gets and sets string parameter values addressed by an integer parameter ID.
''' </summary>
Public Interface IParamName
    Function GetParamValue(paramID As Integer) As String

    Sub SetParamValue(paramID As Integer, paramValue As String)

End Interface
