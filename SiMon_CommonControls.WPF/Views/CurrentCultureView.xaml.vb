Imports SiMon_CommonControls.WPF.ViewModels

Namespace Views

    ''' <summary>
    ''' Shows the viewer's UI culture.
    ''' </summary>
    Partial Public Class CurrentCultureView

        Public Sub New(viewModel As CurrentCultureViewModel)
            InitializeComponent()
            ' The XAML's bindings resolve against the view model passed in.
            DataContext = viewModel
        End Sub

        Public Sub CleanUp()
            ' Clearing the DataContext makes the bindings let go of the view model when the view
            ' is discarded.
            DataContext = Nothing
        End Sub

    End Class

End Namespace
