' Declares a WPF UserControl subclass that adds no members of its own.
Imports System.Windows.Controls

Public Class ChartCurrentlyLoadingControl
    Inherits UserControl
End Class
