' Lets the user pick a diagram type: a click handler reads the type from the clicked element's tag
' and, only when it differs from the currently selected type, raises ChangeDiagramType.
Imports System.Windows
Imports MahApps.Metro.Controls

Public Class simonDiagramChartTypeOption
    Inherits OptionBase

    Private ReadOnly _DiagramSettings As clsDiagramSettings

    Public Sub New(settings As clsDiagramSettings)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _DiagramSettings = settings
    End Sub

    Private Sub SetDiagramTypeHandler(sender As Object, e As RoutedEventArgs)
        Try
            Dim oldType = _DiagramSettings.SelectedDiagramType
            Dim newType = DiagramType.Line

            If sender IsNot Nothing AndAlso TypeOf sender Is FrameworkElement Then
                Dim tmpType = CType(sender, FrameworkElement).GetTag(Of DiagramType)
                ' A tag of 0 counts as no choice, so the type stays Line.
                If tmpType <> 0 Then newType = tmpType
            End If

            ' An unchanged type raises nothing; the settings object is never written here, this
            ' class only reports the choice.
            If oldType <> newType Then
                RaiseChangeDiagramType(newType)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Event ChangeDiagramType As EventHandler(Of DiagramType)

    Private Sub RaiseChangeDiagramType(newType As DiagramType)
        RaiseEvent ChangeDiagramType(Me, newType)
    End Sub

End Class
