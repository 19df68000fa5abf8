Partial Class simonDKSearcher
    Inherits Global.SimonVis.SimonControlBase

    Friend WithEvents Control As Global.SimonVis.simonDKSearcher

End Class
