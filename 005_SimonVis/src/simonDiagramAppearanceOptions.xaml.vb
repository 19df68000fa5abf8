Imports MahApps.Metro.Controls

Public Class simonDiagramAppearanceOptions
    Inherits OptionBase

    ''' <summary>
    ''' Pickers and text box bind two-way to these settings directly.
    ''' </summary>
    Public Sub New(settings As clsDiagramSettings)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        MyBase.DataContext = settings

    End Sub

End Class
