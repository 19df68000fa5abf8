Option Strict On
Option Explicit On


Partial Public Class simonDiagramChartTypeOption
    Inherits SimonVis.OptionBase
End Class
