Namespace Views

    ''' <summary>
    ''' Tells which schema a XamlDisplay has navigated to (XamlDisplay.NavigationToSchema).
    ''' </summary>
    Public Class ChangeXamlEventArgs
        Inherits EventArgs

        Public Sub New(targetSchema As String)
            Me.TargetSchema = targetSchema
        End Sub

        Public ReadOnly Property TargetSchema As String
    End Class

End Namespace
