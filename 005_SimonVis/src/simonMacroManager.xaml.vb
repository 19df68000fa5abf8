' On load, the control finds the cached macro whose sName equals TargetMacro and shows its name.
' It then finds the template whose sName equals the macro's refMacroVorlage, parses that
' template's XAML at runtime and places it in gdMacManMain, bound to the macro. The save button
' sends the Macro field through CacheInstance.WebsocketSender, carrying whatever the template's
' bindings have edited. Releasing the left button while F7 or F8 is held shows diagnostic text
' near the cursor, and every handler logs exceptions rather than rethrowing them.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports PelnoVia

Public Class simonMacroManager
    Inherits SimonControlBase

#Region "Properties"
    Private m_TargetMacro As String


#Region "TargetMacro"

    ''' <summary>
    ''' Defaults to an empty string; outside its own getter, the value is read only in the Loaded
    ''' and mouse-up handlers, so it must be set before the control loads to pick a macro.
    ''' </summary>
    Public Shared ReadOnly TargetMacroProperty As DependencyProperty =
    DependencyProperty.Register("TargetMacro", GetType(String), GetType(simonMacroManager),
    New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender,
    New PropertyChangedCallback(AddressOf TargetMacroChanged)))

    Public Property TargetMacro() As String
        Get
            Return CStr(GetValue(TargetMacroProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TargetMacroProperty, value)
        End Set
    End Property
#End Region

#End Region

#Region "Properties for internal Data"
    Dim Macro As clsMacro = Nothing
    Dim LoadedVorlage As UIElement = Nothing
#End Region

#Region "Mouse Handling"

    Private Shared Sub TargetMacroChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub
#End Region

#Region "Methods"

    Private Sub userControl_Loaded(sender As Object, e As RoutedEventArgs) Handles userControl.Loaded
        Try

            ' Matching is exact string equality, and the first match wins on duplicate names; with
            ' no match nothing is shown and Macro keeps its earlier value.
            If CacheInstance.CachedMacros.Any(Function(x) x.sName = TargetMacro) Then
                'Read Name
                Macro = CacheInstance.CachedMacros.First(Function(x) x.sName = TargetMacro)
                lbName.Content = Macro.sName
                For Each MacroVorlage As clsMacroVorlage In CacheInstance.CachedMacroVorlagen
                    If MacroVorlage.sName = Macro.refMacroVorlage Then
                        ' Maps the default and x prefixes to the standard WPF XAML namespaces and
                        ' SimonVis to the viewer library, so stored template XAML can use these
                        ' prefixes without declaring them.
                        Dim pc As New ParserContext
                        pc.XmlnsDictionary.Add("", "http://schemas.microsoft.com/winfx/2006/xaml/presentation")
                        pc.XmlnsDictionary.Add("x", "http://schemas.microsoft.com/winfx/2006/xaml")
                        pc.XmlnsDictionary.Add("SimonVis", "clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary")
                        Dim StreamXaml As Stream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(MacroVorlage.MacroXAML))

                        ' Loaded can fire again when the control re-enters the visual tree;
                        ' removing the previous template first keeps copies from stacking in the
                        ' grid.
                        If LoadedVorlage IsNot Nothing Then gdMacManMain.Children.Remove(LoadedVorlage)
                        LoadedVorlage = CType(System.Windows.Markup.XamlReader.Load(StreamXaml, pc), UIElement)
                        gdMacManMain.Children.Add(LoadedVorlage)
                        ' The template's root must be a Grid, or this cast throws and is logged.
                        ' Bindings then edit the same object that saving sends.
                        CType(LoadedVorlage, Grid).DataContext = Macro
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    Private Sub btSpeichern_Click(sender As Object, e As RoutedEventArgs) Handles btSpeichern.Click
        Try
            ' If loading found no macro, the click sends nothing.
            Dim LocalMacro = Macro
            If LocalMacro Is Nothing Then Exit Sub
            CacheInstance.WebsocketSender.SendViewerMacro(LocalMacro)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            If Keyboard.IsKeyDown(Key.F7) Or Keyboard.IsKeyDown(Key.F8) Then
                Dim HelpText As String = ""
                HelpText = "TargetMacro: " & TargetMacro
                If CacheInstance.CachedMacros.Any(Function(x) x.sName = TargetMacro) Then
                    ' This also sets the Macro field, so a help click can give saving a macro even
                    ' when loading found none, though no template is shown for it.
                    Macro = CacheInstance.CachedMacros.First(Function(x) x.sName = TargetMacro)
                    HelpText &= Environment.NewLine & "MacroVorlage: " & Macro.refMacroVorlage
                    For Each MacroVorlage As clsMacroVorlage In CacheInstance.CachedMacroVorlagen
                        If MacroVorlage.sName = Macro.refMacroVorlage Then
                            HelpText &= Environment.NewLine & "Macro: " & Environment.NewLine & MacroVorlage.MacroText
                            HelpText &= Environment.NewLine & "MacroXAML: " & Environment.NewLine & MacroVorlage.MacroXAML
                            Exit For
                        End If
                    Next
                End If
                ' Despite the name, this is a screen coordinate: the cursor position relative to
                ' this control, converted by PointToScreen.
                Dim RelativPosition = PointToScreen(Mouse.GetPosition(Me))
                SimonControlBase.ShowSimonInfoWithText(HelpText, RelativPosition)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region
End Class
