' A UIElement subclass that adds only a free-text Info property.
Imports System.Windows

Public Class EUIElement
    Inherits UIElement
    Property Info As String
End Class
