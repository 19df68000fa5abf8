' A WPF control that starts a data export when the left mouse button is released and saves the
' returned files into a folder. Ctrl+click shows an info window built from TargetDataKonfig, Von,
' Bis and SingleFile instead of exporting. Otherwise, a non-empty TargetExport requests a named
' export after asking for a folder, and an empty one builds a clsExport from the dependency
' properties, asking for a folder only when Pfad is not an existing directory. Both paths send a
' blocking request through CacheInstance.WebsocketSender on a pool thread, then hand the answer
' string to WriteExportDataToFile, which decodes it into files. Exceptions are logged and never
' rethrown.
Imports OxyPlot
Imports OxyPlot.Annotations
Imports OxyPlot.Axes
Imports OxyPlot.Series
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports PelnoVia

Public Class simonExport
    Inherits SimonControlBase

#Region "Dependency Properties"

    ''' <summary>
    ''' Holds one or more configuration names joined by "|". Shadows hides any same-named member
    ''' inherited from SimonControlBase, so code typed as the base class does not see this
    ''' registration.
    ''' </summary>
    Public Shared Shadows ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfig",
                                                                                        GetType(String), GetType(simonExport),
                                                                                        New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TargetDataKonfigChanged)))

    Public Property TargetDataKonfig() As String
        Get
            Return GetValue(TargetDataKonfigProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Empty, like every change callback here: a new value has no side effect beyond the re-render
    ''' requested by AffectsRender, and values are only read when the control is clicked.
    ''' </summary>
    Private Shared Sub TargetDataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' When non-empty, a click exports by this name and the remaining export properties are
    ''' ignored.
    ''' </summary>
    Public Shared Shadows ReadOnly TargetExportProperty As DependencyProperty = DependencyProperty.Register("TargetExport",
                                                                                        GetType(String), GetType(simonExport),
                                                                                        New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TargetExportChanged)))

    Public Property TargetExport() As String
        Get
            Return GetValue(TargetExportProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TargetExportProperty, value)
        End Set
    End Property

    Private Shared Sub TargetExportChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Default "1"; copied unchanged as a string into clsExport.singleFile.
    ''' </summary>
    Public Shared ReadOnly SingleFileProperty As DependencyProperty = DependencyProperty.Register("SingleFile",
                                                                                          GetType(String), GetType(simonExport),
                                                                                          New FrameworkPropertyMetadata("1", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf SingleFileChanged)))

    Public Property SingleFile() As String
        Get
            Return GetValue(SingleFileProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SingleFileProperty, value)
        End Set
    End Property

    Private Shared Sub SingleFileChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub


    Public Shared ReadOnly VonProperty As DependencyProperty = DependencyProperty.Register("Von",
                                                                                          GetType(String), GetType(simonExport),
                                                                                          New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf VonChanged)))

    Public Property Von() As String
        Get
            Return GetValue(VonProperty)
        End Get
        Set(ByVal value As String)
            SetValue(VonProperty, value)
        End Set
    End Property

    Private Shared Sub VonChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub


    Public Shared ReadOnly BisProperty As DependencyProperty = DependencyProperty.Register("Bis",
                                                                                           GetType(String), GetType(simonExport),
                                                                                           New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf BisChanged)))

    Public Property Bis() As String
        Get
            Return GetValue(BisProperty)
        End Get
        Set(ByVal value As String)
            SetValue(BisProperty, value)
        End Set
    End Property

    Private Shared Sub BisChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub


    Public Shared ReadOnly VorlageProperty As DependencyProperty = DependencyProperty.Register("Vorlage",
                                                                                            GetType(String), GetType(simonExport),
                                                                                            New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf VorlageChanged)))

    Public Property Vorlage() As String
        Get
            Return GetValue(VorlageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(VorlageProperty, value)
        End Set
    End Property

    Private Shared Sub VorlageChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub


    ''' <summary>
    ''' Default "csv"; copied unchanged into clsExport.DateiTyp.
    ''' </summary>
    Public Shared ReadOnly DateitypProperty As DependencyProperty = DependencyProperty.Register("Dateityp",
                                                                                            GetType(String), GetType(simonExport),
                                                                                            New FrameworkPropertyMetadata("csv", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf DateitypChanged)))

    Public Property Dateityp() As String
        Get
            Return GetValue(DateitypProperty)
        End Get
        Set(ByVal value As String)
            SetValue(DateitypProperty, value)
        End Set
    End Property

    Private Shared Sub DateitypChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub


    ''' <summary>
    ''' Default "1"; GetPropertyExportItem converts it with CInt, so a non-numeric value throws
    ''' there, and DoExportByProperties logs the exception and sends no request.
    ''' </summary>
    Public Shared ReadOnly ExporttypProperty As DependencyProperty = DependencyProperty.Register("Exporttyp",
                                                                                            GetType(String), GetType(simonExport),
                                                                                            New FrameworkPropertyMetadata("1", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ExporttypChanged)))

    Public Property Exporttyp() As String
        Get
            Return GetValue(ExporttypProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ExporttypProperty, value)
        End Set
    End Property

    Private Shared Sub ExporttypChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub


    ''' <summary>
    ''' Used as the target folder only if it names an existing directory; otherwise the user is
    ''' asked for a folder on each click.
    ''' </summary>
    Public Shared ReadOnly PfadProperty As DependencyProperty = DependencyProperty.Register("Pfad",
                                                                                            GetType(String), GetType(simonExport),
                                                                                            New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf PfadChanged)))

    Public Property Pfad() As String
        Get
            Return GetValue(PfadProperty)
        End Get
        Set(ByVal value As String)
            SetValue(PfadProperty, value)
        End Set
    End Property

    Private Shared Sub PfadChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub


    Public Shared ReadOnly FilenameProperty As DependencyProperty = DependencyProperty.Register("Filename",
                                                                                            GetType(String), GetType(simonExport),
                                                                                            New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf FilenameChanged)))

    Public Property Filename() As String
        Get
            Return GetValue(FilenameProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FilenameProperty, value)
        End Set
    End Property

    Private Shared Sub FilenameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub



#End Region

#Region "Local Variables"
    Private m_TargetDataKonfig As String
    Private m_TargetExport As String
    Private m_SingleFile As String
    Private m_Von As String
    Private m_Bis As String
    Private m_Vorlage As String
    Private m_Dateityp As String
    Private m_Exporttyp As String
    Private m_Pfad As String
    Private m_Filename As String
#End Region

#Region "Methods"

    ''' <summary>
    ''' Displays a simple on screen information.
    ''' </summary>
    Private Sub ShowInformationInToolTipWindow()

        Try
            Dim strb = New Text.StringBuilder


            ' Splitting on the char keeps empty entries, unlike the split in
            ' GetPropertyExportItem. For example, "A||B" lists three blocks, one with an empty
            ' name, and the default "" still yields one block with an empty name.
            Dim targetDataKonfigs = TargetDataKonfig.Split("|"c)
            For Each dataKonfig In targetDataKonfigs
                strb.Append("DataKonfig: ").AppendLine(dataKonfig)
                strb.Append(vbTab).AppendLine(SiMon_Languages.Resources.entry_channels)
                ' Channel text comes from the cache per configuration name and is appended as its
                ' own line under the indented heading.
                strb.AppendLine(CacheInstance.DKInputChannels(dataKonfig))
            Next
            strb.Append(SiMon_Languages.Resources.[from]).AppendLine(Von)
            strb.Append(SiMon_Languages.Resources.[to]).AppendLine(Bis)
            strb.Append("SingleFile: ").AppendLine(SingleFile)


            ' GetPosition returns coordinates relative to this control, and PointToScreen converts
            ' them to screen coordinates, so the info window opens at the cursor.
            Dim position As System.Windows.Point = MyBase.PointToScreen(Input.Mouse.GetPosition(Me))
            ShowSimonInfoWithText(strb.ToString, position)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
#End Region

#Region "Export controls"

    ''' <summary>
    ''' Assembles a clsExport from property values from the UI to be used during the export process.
    ''' </summary>
    Private Function GetPropertyExportItem() As clsExport
        Dim export = New clsExport()

        Dim exportPath = Me.Pfad

        ' A bad Pfad falls back to the folder dialog. A second failure (cancel or a non-existing
        ' folder) returns Nothing, which DoExportByProperties treats as "do nothing".
        If Not IsValidExportPath(exportPath) Then
            exportPath = AskForExportPath()
            If Not IsValidExportPath(exportPath) Then
                Return Nothing
            End If
        End If

        export.pfad = exportPath
        export.bis = Me.Bis
        export.von = Me.Von
        export.Vorlage = Me.Vorlage
        export.singleFile = SingleFile
        export.DateiTyp = Me.Dateityp
        ' Throws for non-numeric Exporttyp; the exception is caught in DoExportByProperties.
        export.Typ = CInt(Me.Exporttyp)
        export.filename = Me.Filename

        ' RemoveEmptyEntries drops blank names, so "A||B|" gives entries A and B only. An empty
        ' TargetDataKonfig gives an empty collection.
        Dim targetDataKonfigs = TargetDataKonfig.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        export.TargetDataKonfigs = New ObservableCollection(Of clsExportDataKonfigs)

        For Each dataKonfig In targetDataKonfigs
            ' Each entry gets ID 0 and an empty refExport; only sName differs between entries.
            export.TargetDataKonfigs.Add(New clsExportDataKonfigs() With {.ID = 0, .refExport = "", .sName = dataKonfig})
        Next

        Return export
    End Function

    Private Shared Function IsValidExportPath(exportPath As String) As Boolean
        ' AndAlso short-circuits, so Directory.Exists is never called for null or blank input.
        Return Not String.IsNullOrWhiteSpace(exportPath) AndAlso Directory.Exists(exportPath)
    End Function

    Private Shared Function AskForExportPath() As String
        ' A WinForms folder dialog shown modally from WPF. Any result other than OK returns
        ' Nothing, which fails IsValidExportPath in every caller.
        Dim dialog = New System.Windows.Forms.FolderBrowserDialog
        Dim result = dialog.ShowDialog()

        If result = System.Windows.Forms.DialogResult.OK Then
            Return dialog.SelectedPath
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Writes the given Base-64-encoded export data using the given file path.
    ''' </summary>
    ''' <param name="exportData">Contains a Base-64 encoded string of the data</param>
    ''' <param name="exportFilePath"></param>
    Friend Shared Sub WriteExportDataToFile(exportData As String, exportFilePath As String)
        ' Both a blank answer and the literal text "nothing" mean no data, and no file is written.
        If String.IsNullOrWhiteSpace(exportData) OrElse exportData.Equals("nothing") Then
            Exit Sub
        End If

        Try
            ' One tick-based prefix is shared by all files from a single answer, so they sort
            ' together and differ only by their index.
            Dim exportFilePrefix = DateTime.Now.Ticks.ToString()
            Dim tokens = exportData.Split(New String() {"|simonsplit|"}, StringSplitOptions.RemoveEmptyEntries)

            ' Answer format: Base64 payloads separated by "|simonsplit|", with the file extension
            ' as the last token. For example, "AAA|simonsplit|BBB|simonsplit|pdf" gives three
            ' tokens and writes "<ticks>_0.pdf" and "<ticks>_1.pdf". Exactly two tokens take the
            ' else branch. A single token makes tokens(1) throw, and the exception is logged.
            If tokens.Length > 2 Then

                ' if there are more than 2 tokens, for-loop this (n-1) times (the file extension is in the last token)
                For i = 0 To tokens.Length - 2

                    ' token[i] now contains a base64 encoded byte array
                    Dim exportDataBytes = System.Convert.FromBase64String(tokens(i))
                    ' as they are in the same order from the request, consecutively number the exports
                    Dim exportFileName = $"{exportFilePrefix}_{i}.{tokens(tokens.Length - 1)}"

                    ' The loop stops at Length - 2, so the extension token is never
                    ' Base64-decoded. If a later token is not valid Base64, FromBase64String
                    ' throws, files already written stay on disk, and the rest are skipped.
                    File.WriteAllBytes(GetExportFileFullPath(exportFilePath, exportFileName), exportDataBytes)
                Next
            Else

                ' token[0] now contains a base64 encoded byte array
                Dim exportDataBytes = System.Convert.FromBase64String(tokens(0))
                ' Reads the clock again instead of using exportFilePrefix and adds no index, so
                ' the single-file name is "<ticks>.<ext>".
                Dim exportFileName = $"{DateTime.Now.Ticks}.{tokens(1)}"

                File.WriteAllBytes(GetExportFileFullPath(exportFilePath, exportFileName), exportDataBytes)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Combines the export folder and the file name and makes sure the result lies inside the export folder.
    ''' </summary>
    Private Shared Function GetExportFileFullPath(exportFilePath As String, exportFileName As String) As String
        ' GetFullPath resolves relative parts and "..", so the prefix comparison below works on
        ' normalized paths.
        Dim baseFolder = Path.GetFullPath(exportFilePath)
        ' The trailing separator keeps "C:\exp" from matching a sibling such as "C:\export2\..."
        ' in the StartsWith check.
        If Not baseFolder.EndsWith(Path.DirectorySeparatorChar) AndAlso Not baseFolder.EndsWith(Path.AltDirectorySeparatorChar) Then
            baseFolder &= Path.DirectorySeparatorChar
        End If
        Dim fullPath = Path.GetFullPath(Path.Combine(baseFolder, exportFileName))
        ' The extension comes from the answer string, so a name like "1_0.x\..\..\y" could resolve
        ' outside the folder. This throws instead, and WriteExportDataToFile logs the exception.
        ' The comparison ignores case.
        If Not fullPath.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException($"Export file name '{exportFileName}' does not lie inside the export folder.")
        End If
        Return fullPath
    End Function

#End Region

#Region "Export via name/properties"

    ''' <summary>
    ''' An Async Sub event handler has no caller that can observe exceptions, so everything awaited
    ''' here is wrapped in a try block. Or evaluates both key checks, and either Ctrl key selects
    ''' the info window.
    ''' </summary>
    Private Async Sub userControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            If (Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl)) Then
                ShowInformationInToolTipWindow()

            ElseIf Not String.IsNullOrEmpty(TargetExport) Then
                Await DoExportByExportName(TargetExport)
            Else
                Await DoExportByProperties()
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Initializes an export via the given <paramref name="exportName"/> and waits for an answer with the export file. The file is then saved at the target pathbased on the actor export id.
    ''' </summary>
    ''' <param name="exportName"></param>
    ''' <returns></returns>
    Private Async Function DoExportByExportName(exportName As String) As Task
        Try
            ' Task.Run() seems to fix the hanging export, somehow
            Dim exportPath = AskForExportPath()
            If IsValidExportPath(exportPath) Then
                ' The sender is read from the cache on the calling thread, and the lambda captures
                ' this local.
                Dim websocketSender As IViewerWebsocketSender = CacheInstance.WebsocketSender
                ' The blocking request runs on a thread-pool thread so the UI stays responsive.
                ' After Await, execution returns to the UI thread's context, where the file is
                ' written.
                Dim exportData = Await Task.Run(Function() websocketSender.RequestExportByNameAndWaitForAnswer(exportName, exportPath, Nothing, 60))
                WriteExportDataToFile(exportData, exportPath)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Function

#End Region

#Region "Export via properties"

    ''' <summary>
    ''' Initializes an export via the <see cref="GetPropertyExportItem()"/>-function and waits for the export file. The file is then saved to the target path based on the actor export id.
    ''' </summary>
    ''' <returns></returns>
    Private Async Function DoExportByProperties() As Task
        Try
            ' Returns Nothing when no usable folder was chosen, so no request is sent.
            Dim export = GetPropertyExportItem()
            If export Is Nothing Then
                Exit Function
            End If
            ' Either the validated Pfad or the folder picked in the dialog; the same folder is
            ' passed to the request and used for writing the files.
            Dim exportPath = export.pfad
            ' Task.Run() seems to fix the hanging export, somehow
            Dim websocketSender As IViewerWebsocketSender = CacheInstance.WebsocketSender
            ' Same pattern as the named export: the blocking call runs on a pool thread, and
            ' writing resumes after Await.
            Dim exportData = Await Task.Run(Function() websocketSender.RequestExportAndWaitForAnswer(export, exportPath, Nothing, 60))
            WriteExportDataToFile(exportData, exportPath)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Function

#End Region
End Class
