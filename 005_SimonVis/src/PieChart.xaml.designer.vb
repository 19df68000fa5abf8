Option Strict On
Option Explicit On

Partial Public Class PieChart
    Inherits SimonVis.DiagramBase
End Class
