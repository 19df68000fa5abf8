Option Strict On
Option Explicit On


Partial Public Class simonDiagramAppearanceOptions
    Inherits SimonVis.OptionBase
End Class
