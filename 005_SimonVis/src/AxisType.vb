''' <summary>
''' Two axis identifiers, XAxis and YAxis, for picking a chart axis.
''' </summary>
Public Enum AxisType
    XAxis
    YAxis
End Enum
