Namespace Controls

    ''' <summary>
    ''' Holds a text shown as a tooltip-like hint (005's ViewerControl places one for the connection
    ''' status); the text goes into Content.
    ''' </summary>
    Public Class TextToolTipControl
        Inherits ContentControl
    End Class

End Namespace
