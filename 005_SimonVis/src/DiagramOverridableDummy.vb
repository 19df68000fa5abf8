' Derives from DiagramBase and overrides a set of its overridable members, each only calling the
' base version, so it behaves exactly like DiagramBase. It serves as a template showing which
' hooks a concrete diagram can fill.
Imports OxyPlot
Imports System.ComponentModel
Imports System.Windows.Media
Imports PelnoVia
''' <summary>
''' this is just a dummy implementation of DiagramBase so you can see what could/should be added to the diagrambase class. and when overridng nothing new need to be added
''' </summary>
''' <remarks></remarks>
Public Class DiagramOverridableDummy

    Inherits DiagramBase

    ''' <summary>
    ''' Calling MyBase.Init keeps the fixed order of model, BeforeBaseInit, axes and series. An
    ''' override that skips it must also add the change subscriptions that CleanUp expects to
    ''' remove.
    ''' </summary>
    Public Overrides Sub Init(settings As clsDiagramSettings)
        MyBase.Init(settings)
    End Sub

    Public Overrides Sub BeforeBaseInit(settings As clsDiagramSettings)
        MyBase.BeforeBaseInit(settings)
    End Sub

    Public Overrides Sub InitAxes(settings As clsDiagramSettings)
        MyBase.InitAxes(settings)
    End Sub

    Public Overrides Sub AddSeries(settings As clsDiagramSettings, diagdk As clsDiagramDataKonfig)
        MyBase.AddSeries(settings, diagdk)
    End Sub

    Public Overrides Sub SetHighlights(pos As ScreenPoint)
        MyBase.SetHighlights(pos)
    End Sub

    Public Overrides Sub UpdateData(Optional dksname As String = Nothing, Optional data As List(Of clsValueDate) = Nothing, Optional appendData As Boolean = False)
        MyBase.UpdateData(dksname, data, appendData)
    End Sub

    ''' <summary>
    ''' An override that does not call the base handler takes over handling the four settings names,
    ''' including logging any exceptions.
    ''' </summary>
    Protected Overrides Sub DiagramSettingsChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramSettingsChangedHandler(sender, e)
    End Sub

    Protected Overrides Sub DiagramDKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramDKPropertyChangedHandler(sender, e)
    End Sub

    Protected Overrides Sub ChangeSeriesColor(seriesWrapper As clsDiagramSeriesWrapper, colorString As String)
        MyBase.ChangeSeriesColor(seriesWrapper, colorString)
    End Sub

    Protected Overrides Sub ChangeHighlightItemColor(seriesWrapper As clsDiagramSeriesWrapper, colorBrush As SolidColorBrush)
        MyBase.ChangeHighlightItemColor(seriesWrapper, colorBrush)
    End Sub

    Protected Overrides Sub SwitchSeriesVisibility(seriesWrapper As clsDiagramSeriesWrapper, isHidden As Boolean)
        MyBase.SwitchSeriesVisibility(seriesWrapper, isHidden)
    End Sub


    Protected Overrides Function IsDataPointVisible(dp As DataPoint) As Boolean
        Return MyBase.IsDataPointVisible(dp)
    End Function

    ''' <summary>
    ''' An override must still call MyBase.CleanUp so the handlers added in Init are removed and the
    ''' model is emptied.
    ''' </summary>
    Public Overrides Sub CleanUp()
        MyBase.CleanUp()
    End Sub


End Class
