Imports System.ComponentModel
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Markup
Imports System.Windows.Media.Media3D
Imports PelnoVia
Imports SiMon_CommonControls.WPF.Interfaces.Services

Namespace Views

    ''' <summary>
    ''' Shows one schema of the cache (the clsSchemaXAML whose sName is the schema name) as live
    ''' controls. Its stored XAML is resolved by XamlReplacer (version tags, replace tags,
    ''' includes, data point tags) and parsed by XamlReader, with the prefixes "", "x" and "SimonVis"
    ''' predefined; "SimonVis" is namespace SimonVis in the assembly of the cache's class (005's
    ''' clsCache), where the viewer controls live.
    ''' Bindings resolve against the cache's data point dictionary (NewDKCacheDictionary), so
    ''' "{Binding [Pump].LastValue}" follows that data point's value; the viewer controls get
    ''' CacheInstance, DialogService and IsPreviewView from here. Data points included as XAML
    ''' ("DK:name") show again when their value changes. In the schema, a command
    ''' "NavigationCommands.GoToPage" with the schema name as CommandParameter shows that schema here
    ''' and raises NavigationToSchema; "ApplicationCommands.Close" raises WantsToClose.
    ''' </summary>
    Public Class XamlDisplay
        Inherits UserControl

        Public Event NavigationToSchema As EventHandler(Of ChangeXamlEventArgs)
        Public Event WantsToClose As EventHandler

        Private ReadOnly _Cache As clsCacheBase
        Private ReadOnly _IsPreviewView As Boolean
        Private ReadOnly _DialogService As IDialogService
        ''' <summary>Applies to the constructor and doRefreshXAML, which have a caller to catch it.</summary>
        Private ReadOnly _ThrowOnError As Boolean
        Private ReadOnly _ShowDebugOnError As Boolean

        Private _SchemaName As String
        Private _ReplaceTags As String()
        Private _ResolvedXaml As String = ""
        Private ReadOnly _Messages As New List(Of String)
        Private ReadOnly _IncludedDataKonfigs As New List(Of clsDataKonfig)

        ''' <param name="cache">cache holding the schemas and data points</param>
        ''' <param name="schemaName">sName of the schema to show</param>
        ''' <param name="replaceTags">search/replacement pairs applied to the schema's XAML, or Nothing</param>
        ''' <param name="allowNavigation">GoToPage commands of the schema show the target schema here</param>
        ''' <param name="isPreviewView">passed to the viewer controls as IsPreviewView</param>
        ''' <param name="dialogService">passed to the viewer controls as DialogService</param>
        ''' <param name="bindingSource">what the schema's bindings resolve against; Nothing for the cache's data points</param>
        ''' <param name="throwOnError">rethrow when the schema cannot be shown, instead of only logging it</param>
        ''' <param name="showDebugOnError">open ShowDebug's window when the schema cannot be shown</param>
        Public Sub New(cache As clsCacheBase,
                       schemaName As String,
                       replaceTags As String(),
                       allowNavigation As Boolean,
                       isPreviewView As Boolean,
                       dialogService As IDialogService,
                       bindingSource As Object,
                       throwOnError As Boolean,
                       showDebugOnError As Boolean)
            _Cache = cache
            _SchemaName = schemaName
            _ReplaceTags = replaceTags
            _IsPreviewView = isPreviewView
            _DialogService = dialogService
            _ThrowOnError = throwOnError
            _ShowDebugOnError = showDebugOnError

            DataContext = If(bindingSource, cache.NewDKCacheDictionary)
            CommandBindings.Add(New CommandBinding(ApplicationCommands.Close, AddressOf Close_Executed, AddressOf Command_CanExecute))
            If allowNavigation Then
                CommandBindings.Add(New CommandBinding(NavigationCommands.GoToPage, AddressOf GoToPage_Executed, AddressOf Command_CanExecute))
            End If
            AddHandler Loaded, AddressOf XamlDisplay_Loaded

            ShowSchema(throwOnError)
        End Sub

        ''' <summary>
        ''' Reads the schema from the cache again and shows it anew.
        ''' </summary>
        Public Sub doRefreshXAML()
            ShowSchema(_ThrowOnError)
        End Sub

        ''' <summary>
        ''' Opens a window with the messages of the last showing (missing schemas or data points,
        ''' parse error) and the resolved XAML.
        ''' </summary>
        Public Sub ShowDebug(ownerWindow As Window)
            Dim text As New TextBox With {
                .IsReadOnly = True,
                .AcceptsReturn = True,
                .FontFamily = New FontFamily("Consolas"),
                .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                .Text = String.Join(Environment.NewLine, _Messages) & Environment.NewLine & Environment.NewLine & _ResolvedXaml
            }
            Dim debugWindow As New Window With {.Title = $"Schema {_SchemaName}", .Width = 800, .Height = 600, .Content = text, .Owner = ownerWindow}
            debugWindow.Show()
        End Sub

        ''' <summary>
        ''' Releases what this display subscribed: the included data points, its Loaded handler and
        ''' its commands, and lets go of the shown controls.
        ''' </summary>
        Public Sub CleanUp()
            DetachIncludedDataKonfigs()
            RemoveHandler Loaded, AddressOf XamlDisplay_Loaded
            CommandBindings.Clear()
            Content = Nothing
            DataContext = Nothing
        End Sub

        Private Sub ShowSchema(rethrow As Boolean)
            DetachIncludedDataKonfigs()
            _Messages.Clear()
            _ResolvedXaml = ""
            Content = Nothing
            Try
                Dim schema = _Cache.CachedSchemaXAML.FirstOrDefault(Function(s) s.sName IsNot Nothing AndAlso s.sName.Equals(_SchemaName))
                If schema Is Nothing Then Throw New KeyNotFoundException($"Schema {_SchemaName} does not exist.")

                Dim replacer As New XamlReplacer(_Cache)
                Dim maybeStatic = 1
                _ResolvedXaml = replacer.ReplaceForXaml(schema.bXAML, maybeStatic, _ReplaceTags)
                _ResolvedXaml = replacer.ReplaceSDKInXamlWithRegex(replacer.ReplaceSimonDKInXamlWithRegex(_ResolvedXaml))
                _Messages.AddRange(replacer.GetErrorMessages())
                ' 0: a data point was included as XAML.
                If maybeStatic = 0 Then AttachIncludedDataKonfigs(schema.bXAML)

                Content = XamlReader.Parse(_ResolvedXaml, CreateParserContext())
                PassHostValues(TryCast(Content, DependencyObject), New HashSet(Of DependencyObject))
            Catch ex As Exception
                LogError(ex)
                _Messages.Add(ex.Message)
                If rethrow Then Throw
                If _ShowDebugOnError Then ShowDebug(Nothing)
            End Try
        End Sub

        Private Function CreateParserContext() As ParserContext
            Dim context As New ParserContext
            context.XmlnsDictionary.Add("", "http://schemas.microsoft.com/winfx/2006/xaml/presentation")
            context.XmlnsDictionary.Add("x", "http://schemas.microsoft.com/winfx/2006/xaml")
            context.XmlnsDictionary.Add("SimonVis", $"clr-namespace:SimonVis;assembly={_Cache.GetType().Assembly.GetName().Name}")
            Return context
        End Function

        ''' <summary>
        ''' Once loaded, the template parts exist too (e.g. the content of 005's simonZoom), so the
        ''' controls in them get the host values as well. Loaded reaches this display before its
        ''' children.
        ''' </summary>
        Private Sub XamlDisplay_Loaded(sender As Object, e As RoutedEventArgs)
            PassHostValues(TryCast(Content, DependencyObject), New HashSet(Of DependencyObject))
        End Sub

        ''' <summary>
        ''' Sets CacheInstance, DialogService and IsPreviewView on every element below that has such
        ''' writable properties (005's SimonControlBase, which this library cannot name).
        ''' </summary>
        Private Sub PassHostValues(element As DependencyObject, visited As HashSet(Of DependencyObject))
            If element Is Nothing OrElse Not visited.Add(element) Then Return

            SetPropertyIfPresent(element, "CacheInstance", _Cache)
            SetPropertyIfPresent(element, "DialogService", _DialogService)
            SetPropertyIfPresent(element, "IsPreviewView", _IsPreviewView)

            For Each child In LogicalTreeHelper.GetChildren(element).OfType(Of DependencyObject)()
                PassHostValues(child, visited)
            Next
            If TypeOf element Is Visual OrElse TypeOf element Is Visual3D Then
                For i = 0 To VisualTreeHelper.GetChildrenCount(element) - 1
                    PassHostValues(VisualTreeHelper.GetChild(element, i), visited)
                Next
            End If
        End Sub

        Private Shared Sub SetPropertyIfPresent(target As Object, propertyName As String, value As Object)
            Dim prop = target.GetType().GetProperty(propertyName, BindingFlags.Public Or BindingFlags.Instance)
            If prop Is Nothing OrElse Not prop.CanWrite Then Return
            If value Is Nothing OrElse prop.PropertyType.IsInstanceOfType(value) Then prop.SetValue(target, value)
        End Sub

        ''' <summary>
        ''' Follows the includes of the XAML as XamlReplacer does and subscribes the data points
        ''' included as XAML ("DK:name"), whose values the shown schema holds.
        ''' </summary>
        Private Sub AttachIncludedDataKonfigs(xaml As String)
            For Each include As Match In Regex.Matches(If(xaml, ""), "IncludeSchema=""([^""]*)""")
                Dim name = include.Groups(1).Value
                If Not name.Contains("DK:") Then
                    AttachIncludedDataKonfigs(_Cache.CachedSchemaXAML.FirstOrDefault(Function(s) s.sName IsNot Nothing AndAlso s.sName.Equals(name))?.bXAML)
                    Continue For
                End If
                Dim dataKonfig As clsDataKonfig = Nothing
                If Not _Cache.NewDKCacheDictionary.TryGetValue(name.Replace("DK:", ""), dataKonfig) OrElse _IncludedDataKonfigs.Contains(dataKonfig) Then Continue For
                AddHandler dataKonfig.PropertyChanged, AddressOf IncludedDataKonfig_PropertyChanged
                _IncludedDataKonfigs.Add(dataKonfig)
                AttachIncludedDataKonfigs(dataKonfig.LastValue)
            Next
        End Sub

        Private Sub DetachIncludedDataKonfigs()
            For Each dataKonfig In _IncludedDataKonfigs
                RemoveHandler dataKonfig.PropertyChanged, AddressOf IncludedDataKonfig_PropertyChanged
            Next
            _IncludedDataKonfigs.Clear()
        End Sub

        ''' <summary>
        ''' Values arrive on the websocket's thread; the schema is shown anew on the UI thread, unless
        ''' the data point was detached (CleanUp, another showing) in between.
        ''' </summary>
        Private Sub IncludedDataKonfig_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName <> NameOf(clsDataKonfig.LastValue) Then Return
            Dispatcher.BeginInvoke(Sub()
                                       If _IncludedDataKonfigs.Contains(sender) Then ShowSchema(False)
                                   End Sub)
        End Sub

        Private Sub Command_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
        End Sub

        Private Sub Close_Executed(sender As Object, e As ExecutedRoutedEventArgs)
            e.Handled = True
            RaiseEvent WantsToClose(Me, EventArgs.Empty)
        End Sub

        Private Sub GoToPage_Executed(sender As Object, e As ExecutedRoutedEventArgs)
            Dim targetSchema = TryCast(e.Parameter, String)
            If String.IsNullOrWhiteSpace(targetSchema) Then Return
            e.Handled = True

            _SchemaName = targetSchema.Trim()
            _ReplaceTags = Nothing
            ShowSchema(False)
            RaiseEvent NavigationToSchema(Me, New ChangeXamlEventArgs(_SchemaName, Nothing, Nothing))
        End Sub

    End Class

End Namespace
