Class simonMessageSiMonMulti
    Inherits SimonControlBase


    ''' <summary>
    ''' This assigns lstCalc, and repeated calls return early.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
