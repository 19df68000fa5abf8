''' <summary>
''' Base of the viewer's image controls (005's clsBildViewer): an Image, so a schema sets Source,
''' Stretch and the like on it.
''' </summary>
Public Class ImageViewerBase
    Inherits Image
End Class
