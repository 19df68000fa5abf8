' Viewer image control that takes all of its behaviour from ImageViewerBase.
Imports SiMon_CommonControls.WPF

Public Class clsBildViewer
    Inherits ImageViewerBase
End Class
