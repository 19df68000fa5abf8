' Developer-facing options panel that turns the current diagram settings into a XAML snippet for
' an embeddable diagram element, copies that snippet to the clipboard, and empties the diagram
' data store of the cache. The settings and cache arrive through the constructor and are never
' reassigned. The generate handler reads the settings and builds attribute dictionaries for the
' root element and for one child element per data configuration. It publishes the result through
' ConfigXAMLString with a change notification. The copy handler only reads that property, so it
' copies an empty string until generation has run, and each handler logs and swallows its own
' exceptions.
Option Explicit On
Option Strict On

Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization


Partial Public Class simonDiagramDev
    Inherits OptionBase

#Region "Private Fields"

    Private ReadOnly _Cache As clsCache

    Private ReadOnly _Settings As clsDiagramSettings


#End Region ' Private Fields

#Region "Constructor"

    Public Sub New(settings As clsDiagramSettings,
                   cache As clsCache)

        ' InitializeComponent runs before the fields are assigned; the handlers wired in XAML only
        ' read the fields on clicks, which come after construction.
        Me.InitializeComponent()

        Me._Cache = cache
        Me._Settings = settings

    End Sub

#End Region ' Constructor

#Region "Properties"

    Private _ConfigXAMLString As String

    Public Property ConfigXAMLString As String
        Get
            Return Me._ConfigXAMLString
        End Get
        Set(value As String)
            Me._ConfigXAMLString = value
            ' The notification lets a bound text field show each newly generated snippet.
            Call RaisePropertyChanged(NameOf(ConfigXAMLString))
        End Set
    End Property

#End Region ' Properties

#Region "Events & Eventhandlers"

    Private Sub CopyXAMLStringToClipboard_Button_Click(sender As Object, e As RoutedEventArgs)

        Try

            ' Before any generation the property is Nothing, which is replaced here with an empty
            ' string.
            Clipboard.SetText(If(Me.ConfigXAMLString, ""))

        Catch ex As Exception
            Call Logging.LogError(ex)
        End Try

    End Sub

    Private Sub GenerateXAMLString_Button_Click(sender As Object, e As RoutedEventArgs)

        Try

            Dim settings = Me._Settings

            ' Without settings nothing is generated and ConfigXAMLString keeps its previous value.
            If settings Is Nothing Then Return

            '<SimonVis:simonDiagramm2 Filename="simonDiagram_2020-05-28-10-21-04.simonDiagram2" Border="0" x:Class="simonDiagramm2" xmlns:SimonVis="clr-namespace:SimonVis" >
            Dim mainTemplate = $"<{NameOf(SimonVis)}:{NameOf(simonDiagramm2)} {{0}}>{Environment.NewLine}{vbTab}{{1}}{Environment.NewLine}</{NameOf(SimonVis)}:{NameOf(simonDiagramm2)}>"

            'DataKonfig
            Dim datakonfigTemplate = $"<{NameOf(SimonVis)}:{NameOf(simonDiagramm2)}.{NameOf(simonDiagramm2.TargetDataKonfigs)}>{Environment.NewLine}{vbTab}{vbTab}{{0}}{Environment.NewLine}{vbTab}</{NameOf(SimonVis)}:{NameOf(simonDiagramm2)}.{NameOf(simonDiagramm2.TargetDataKonfigs)}>"

            'Child1
            Dim dkTemplate = $"<{NameOf(SimonVis)}:{NameOf(clsDiagramDataKonfig)} {{0}}/>"

            ' Each key/value pair is inserted with the value XML-escaped, e.g. LineThickness
            ' and 2 give LineThickness="2".
            Dim attributeTemplate = "{0}=""{1}"""

            ' Turns a dictionary into space-separated name="value" pairs. Keys are not escaped, so
            ' they must already be valid attribute names. Values are passed as format arguments,
            ' so braces inside them are not read as placeholders.
            Dim buildAttributeString = Function(dict As Dictionary(Of String, String))

                                           Return String.Join(" ",
                                                              dict.Select(Function(x) String.Format(attributeTemplate, x.Key, System.Security.SecurityElement.Escape(x.Value))))

                                       End Function '/buildAttributeString

            Dim attDict As New Dictionary(Of String, String)
            ' Filename is always emitted with an empty value.
            attDict.Add("Filename", "")

            attDict.Add("ChartType", settings.SelectedDiagramType.ToString)

            '-----------------------------------------------------------
            'Datakonfig
            Dim dataKonfigString As String = ""
            ' Parsed as (Count = 0) = False, so the block runs only for a non-empty collection and
            ' otherwise leaves dataKonfigString empty.
            If settings.DatakonfigCollection.Count = 0 = False Then

                Dim dkStringList As New List(Of String)

                For Each konfig In settings.DatakonfigCollection

                    'Den string für ein datakonfig-element bauen
                    Dim dkDict As New Dictionary(Of String, String)
                    dkDict.Add(NameOf(clsDiagramDataKonfig.DKSName), konfig.DKSName)
                    dkDict.Add(NameOf(clsDiagramDataKonfig.DiagramColorString), konfig.DiagramColorString)
                    dkDict.Add(NameOf(clsDiagramDataKonfig.IsHidden), CStr(konfig.IsHidden))
                    ' Invariant culture keeps a '.' decimal separator, so 1.5 is written as 1.5
                    ' whatever the user's culture is; LegendWidth and the Y-axis limits below use
                    ' the same rule.
                    dkDict.Add(NameOf(clsDiagramDataKonfig.LineThickness), Convert.ToString(konfig.LineThickness, CultureInfo.InvariantCulture))

                    Dim attributeString = buildAttributeString(dkDict)
                    Dim dkString = String.Format(dkTemplate, attributeString)

                    'hinzufügen
                    dkStringList.Add(dkString)

                Next '/konfig

                'Dann die elemente aller dks auf eine zeile bauen
                If dkStringList.Count > 0 Then
                    ' With two configurations A and B the block reads: opening tag, newline, two
                    ' tabs, A, newline, two tabs, B, newline, one tab, closing tag. This puts
                    ' every child at the same depth.
                    Dim joinDelimiterString = $"{Environment.NewLine}{vbTab}{vbTab}"
                    Dim dksSting = String.Join(joinDelimiterString, dkStringList)

                    dataKonfigString = String.Format(datakonfigTemplate, dksSting)
                End If

            End If

            '-----------------------------------------------------------

            'Eigenschaften für das Diagramm
            attDict.Add("Von", settings.FromDateString)
            attDict.Add("Bis", settings.ToDateString)

            ' The refresh attributes are written only as a pair and only when a timer was set.
            ' MaxDataCount and the static Y-axis limits below follow the same pattern, so unset
            ' values stay out of the markup.
            If settings.RefreshTimerHasBeenSet = True Then

                attDict.Add("RefreshBehaviour", settings.RefreshTimerBehaviour.ToString)
                attDict.Add("RefreshTimer", CStr(settings.RefreshTimerValue))

            End If

            attDict.Add(NameOf(clsDiagramSettings.ShowLiveChanges), CStr(settings.ShowLiveChanges))

            attDict.Add("AxisBorderColor", settings.AxisLineColorString)
            attDict.Add("FontColor", settings.FontColorString)
            attDict.Add("LegendBackgroundColor", settings.LegendBackgroundColorString)
            attDict.Add("LegendFontColor", settings.LegendFontColorString)
            attDict.Add(NameOf(clsDiagramSettings.LegendPlacement), settings.LegendPlacement.ToString)
            attDict.Add(NameOf(clsDiagramSettings.LegendWidth), Convert.ToString(settings.LegendWidth, CultureInfo.InvariantCulture))

            If settings.MaxDataLimitHasBeenSet Then attDict.Add("MaxDataCount", settings.MaxDataLimit.ToString)

            attDict.Add(NameOf(clsDiagramSettings.ShowLegend), CStr(settings.ShowLegend))

            ' ShowMiniMenu is always True here, independent of the settings.
            attDict.Add("ShowMiniMenu", True.ToString)
            attDict.Add(NameOf(clsDiagramSettings.ShowXAxis), CStr(settings.ShowXAxis))
            attDict.Add(NameOf(clsDiagramSettings.ShowYAxis), CStr(settings.ShowYAxis))
            attDict.Add(NameOf(clsDiagramSettings.ShowZoomBar), CStr(settings.ShowZoomBar))

            If settings.MaxYAxisLimitSet Then attDict.Add("StaticYAxis_Max", Convert.ToString(settings.MaxYAxisLimit, CultureInfo.InvariantCulture))
            If settings.MinYAxisLimitSet Then attDict.Add("StaticYAxis_Min", Convert.ToString(settings.MinYAxisLimit, CultureInfo.InvariantCulture))

            Dim attString = buildAttributeString(attDict)

            ' The doubled braces in the templates survive interpolation as literal {0} and {1}
            ' placeholders. Here {0} takes the root attributes and {1} the data-configuration
            ' block, which is empty when there are no configurations.
            Dim mainString = String.Format(mainTemplate, attString, dataKonfigString)

            Me.ConfigXAMLString = mainString

        Catch ex As Exception
            Call Logging.LogError(ex)
        End Try

    End Sub

    Private Sub ClearLocalCache_Button_Click(sender As Object, e As RoutedEventArgs)

        Try
            ' The ?. operator skips clearing when the cache has no diagram data storage.
            Me._Cache.DiagramDataStorage?.ClearDiagramData()
        Catch ex As Exception
            Call Logging.LogError(ex)
        End Try

    End Sub

#End Region ' Events & Eventhandlers


End Class '/simonDiagramDev
