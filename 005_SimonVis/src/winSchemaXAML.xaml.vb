Imports System.ComponentModel
Imports System.Windows
Imports System.Dynamic
Imports SiMon_CommonControls.WPF
Imports SiMon_CommonControls.WPF.Models
Imports PelnoVia

Public Class winSchemaXAML
    ''' <summary>
    ''' Every binding in the window resolves against the given schema.
    ''' </summary>
    Public Sub New(schema As clsSchemaXAML)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = schema
    End Sub

End Class
