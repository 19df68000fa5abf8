' Exports a diagram's data to a semicolon-separated CSV file. The directory, file name and
' timestamp option each call UpdateResultingPath, which keeps ResultingFilePath current for
' display. The export button checks the path again with GetValidExportFilepath on the UI thread.
' On a background task, GetExportData then reads the series from the cache's diagram data storage
' and joins all timestamps into one sorted row set, with one column per configuration. SaveData
' writes the file, and the busy state is raised around this work and cleared in Finally.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports PelnoVia

Public Class simonDiagramDataExport
	Inherits OptionBase

	''' <summary>
	''' Assigned once in the constructor. GetExportData reads it to reach the diagram data storage.
	''' </summary>
	Private ReadOnly _Cache As clsCache

	Public Property Diagram As simonDiagramm2
		Set(value As simonDiagramm2)
			_Diagram = value
			RaisePropertyChanged(NameOf(Diagram))
		End Set
		Get
			Return _Diagram
		End Get
	End Property
	Private _Diagram As simonDiagramm2

	Public Property ExportDirectory As String
		Set(value As String)
			_ExportDirectory = value
			RaisePropertyChanged(NameOf(ExportDirectory))
			' Recomputes the preview path, so it tracks every change of directory.
			UpdateResultingPath()
		End Set
		Get
			Return _ExportDirectory
		End Get
	End Property
	Private _ExportDirectory As String

	Public Property ExportFileName As String
		Set(value As String)
			_ExportFileName = value
			RaisePropertyChanged(NameOf(ExportFileName))
			UpdateResultingPath()
		End Set
		Get
			Return _ExportFileName
		End Get
	End Property
	Private _ExportFileName As String

	Public Property ResultingFilePath As String
		Set(value As String)
			_ResultingFilePath = value
			RaisePropertyChanged(NameOf(ResultingFilePath))
		End Set
		Get
			Return _ResultingFilePath
		End Get
	End Property
	Private _ResultingFilePath As String

	Public Property AppendTimestamp As Boolean
		Set(value As Boolean)
			_AppendTimestamp = value
			RaisePropertyChanged(NameOf(AppendTimestamp))
			UpdateResultingPath()
		End Set
		Get
			Return _AppendTimestamp
		End Get
	End Property
	''' <summary>
	''' Defaults to True, so new exports get a time prefix unless the user turns it off.
	''' </summary>
	Private _AppendTimestamp As Boolean = True

    Public Property OverwriteIfExists As Boolean
        Set(value As Boolean)
            _OverwriteIfExists = value
            RaisePropertyChanged(NameOf(OverwriteIfExists))
        End Set
        Get
            Return _OverwriteIfExists
        End Get
    End Property
    ''' <summary>
    ''' When False, GetValidExportFilepath refuses a target file that already exists.
    ''' </summary>
    Private _OverwriteIfExists As Boolean = True

    Public Property FillMissingValues As Boolean
        Set(value As Boolean)
            _FillMissingValues = value
            RaisePropertyChanged(NameOf(FillMissingValues))
        End Set
        Get
            Return _FillMissingValues
        End Get
    End Property
    ''' <summary>
    ''' When True, empty cells repeat the column's most recent real value.
    ''' </summary>
    Private _FillMissingValues As Boolean

    Public Property OnlyExportVisibleItems As Boolean
        Set(value As Boolean)
            _OnlyExportVisibleItems = value
            RaisePropertyChanged(NameOf(OnlyExportVisibleItems))
        End Set
        Get
            Return _OnlyExportVisibleItems
        End Get
    End Property
    ''' <summary>
    ''' Passed to GetAdvancedDiagramData to limit which configurations become columns.
    ''' </summary>
    Private _OnlyExportVisibleItems As Boolean = True

    ''' <summary>
    ''' Null parts are treated as empty. The timestamp comes from DateTime.Now when this runs, so
    ''' the preview can show a different second than the path built when export starts.
    ''' </summary>
    Private Sub UpdateResultingPath()
        Dim directory As String = Me.ExportDirectory
        If directory Is Nothing Then
            directory = ""
        End If
        Dim filename As String = Me.ExportFileName
        If filename Is Nothing Then
            filename = ""
        End If
        filename = GetTimestampedFileName(filename)
        ' ChangeExtension replaces any extension the user typed, so "data.txt" becomes "data.csv"
        ' and "report" becomes "report.csv".
        filename = Path.ChangeExtension(filename, ".csv")
        Dim resultingPath = Path.Combine(directory, filename)
        Me.ResultingFilePath = resultingPath
    End Sub

    ''' <summary>
    ''' InitializeComponent runs before any property is set. The diagram must not be Nothing,
    ''' because its Filename is read directly.
    ''' </summary>
    Public Sub New(diagram As simonDiagramm2, cache As clsCache)
        Me.InitializeComponent()
        Me._Cache = cache
        Me.Diagram = diagram
        If String.IsNullOrWhiteSpace(diagram.Filename) = False Then
            Me.ExportFileName = diagram.Filename
        End If

    End Sub


    ''' <summary>
    ''' Writes one "timestamp;value" line per item, using the culture-dependent DateTime.ToString.
    ''' If an exception occurs, it logs it and returns an empty string, because resString is only
    ''' assigned after the loop.
    ''' </summary>
    Private Function CreateDataString(dataColl As List(Of clsValueDate)) As String
        Dim resString As String = ""
        Try
            Dim stringBuilder As New StringBuilder()
            For Each dataItem In dataColl
                'Creation of Datastring
                Dim timestamp As DateTime = dataItem.Datum
                Dim timestampText As String = timestamp.ToString()
                Dim line As String = String.Format("{0};{1}", timestampText, dataItem.WertAsString)
                stringBuilder.Append(line)
                stringBuilder.AppendLine()
            Next
			resString = stringBuilder.ToString
		Catch ex As Exception
			Logging.LogError(ex)
		End Try
        Return resString
	End Function
    ''' <summary>
    ''' WriteAllText replaces an existing file. The rethrow makes the background task fail, so the
    ''' click handler logs the error and shows no success toast.
    ''' </summary>
    Private Sub SaveData(location As String, dataString As String)
        Try
            IO.File.WriteAllText(location, dataString)
        Catch ex As Exception
            Logging.LogError(ex)
            Throw
        End Try
    End Sub

    Private Sub OpenExportDirectoryChooser_Button_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim dialog = New FolderBrowserDialog() With {
				.Description = SiMon_Languages.Resources.select_export_directory,
				.RootFolder = Environment.SpecialFolder.DesktopDirectory,
				.ShowNewFolderButton = True
			}
			' If the dialog is cancelled, the current directory is left unchanged.
			Dim result = dialog.ShowDialog()
			If result <> DialogResult.OK Then
				Exit Sub
			End If
			Me.ExportDirectory = dialog.SelectedPath
		Catch ex As Exception
			Logging.LogError(ex)
		End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the diagram, its model, the storage or the data is missing. StartExport
    ''' treats that as "not exported" and shows no message.
    ''' </summary>
    Private Function GetExportData(diagram As simonDiagramm2) As String
        If diagram Is Nothing Then
            Return Nothing
        End If
        If diagram.CurrentDiagramControl?.MyModel Is Nothing Then
            Return Nothing
        End If

        Dim storage As clsDiagramDataStorage = Me._Cache.DiagramDataStorage
        If storage Is Nothing Then
            Return Nothing
        End If
        Dim exportData = storage.GetAdvancedDiagramData(diagram, Me.OnlyExportVisibleItems)
        If exportData Is Nothing Then
            Return Nothing
        End If
        'Alle Einträge (konfigurationen und Dicionarys mit Zeit und Wert)
        Dim valueEntries = exportData.ToDictionary(
            Function(x) x.Key,
            Function(x) CreateValueDictionary(x.Value)
        )
        'Enthält alle gültigen Keys
        Dim combinedAndFormattedEntries = exportData.Select(Function(x) x.Value).SelectMany(Function(x) x).Select(Function(x) x.Datum).Distinct().OrderBy(Function(x) x)
        'Namen und Einhheiten
        Dim configurationCollection = exportData.Keys.ToList()
        ' Headers and row cells both follow the order of configurationCollection, so each header
        ' sits above its own values.
        Dim titlesAsString = String.Join(";", configurationCollection.Select(Function(x) x.DK.sName))
        Dim valueNamesAsString = String.Join(";", configurationCollection.Select(Function(x) x.DK.bez))
        ' With three configurations this gives "{1};{2};{3}", and lineFormat becomes
        ' "{0};{1};{2};{3}".
        Dim columnSelectAsString = String.Join(";", Enumerable.Range(1, configurationCollection.Count).Select(Function(x) $"{{{x}}}"))

        Dim lineFormat = $"{{0}};{columnSelectAsString}"
        ' NaN marks "no value seen yet". Cells before a column's first real value stay empty even
        ' when gap filling is on.
        Dim lastValue As Dictionary(Of clsDiagramDataKonfig, Double) = configurationCollection.ToDictionary(Function(x) x, Function(x) Double.NaN)

        ' The setting is read once, so the lambda uses one value for the whole background run.
        Dim fillGaps As Boolean = Me.FillMissingValues

        ' Example: a column has 5 at t1 and nothing at t2. With filling, the t2 cell is "5";
        ' without it, the cell is empty.
        Dim fillGap As Func(Of clsDiagramDataKonfig, String) =
        Function(title)
            If fillGaps AndAlso lastValue.ContainsKey(title) = True Then
                If Double.IsNaN(lastValue(title)) = False Then
                    Return lastValue(title).ToString()
                End If
            End If
            Return ""
        End Function

        Dim builder As New StringBuilder()
        ' There are two header lines starting with '#'. The first holds the sName values and the
        ' second the bez values of each configuration.
        builder.AppendLine($"#Date;{titlesAsString}")
        builder.AppendLine($"#Date;{valueNamesAsString}")

        For Each key In combinedAndFormattedEntries
            ' The "O" round-trip format is independent of culture. Values appended as Double use
            ' the current culture's decimal separator.
            builder.Append(key.ToString("O"))
            For Each title In configurationCollection
                builder.Append(";"c)

                ' valueEntries was built from the same keys as configurationCollection, so this
                ' lookup finds every title.
                Dim values = valueEntries(title)
                If values.ContainsKey(key) Then
                    Dim value = values(key)
                    builder.Append(value)

                    If lastValue.ContainsKey(title) Then
                        ' Only real values update the carry-forward state. Filled cells repeat the
                        ' latest actual value and never chain off other filled cells.
                        lastValue(title) = value
                    End If
                Else
                    Dim gap = fillGap(title)
                    builder.Append(gap)
                End If
            Next
            builder.AppendLine()
        Next

        Dim resString = builder.ToString()
        Return resString
    End Function

    ''' <summary>
    ''' Collapses duplicate timestamps into one entry, and the last item in list order wins. For
    ''' example, 1.0 then 2.0 at the same Datum gives 2.0. Every group holds at least one item, so
    ''' LastOrDefault always finds one.
    ''' </summary>
    Private Shared Function CreateValueDictionary(valueCollection As List(Of clsValueDate)) As Dictionary(Of Date, Double)
        Dim groupedValues = valueCollection.GroupBy(Function(x) x.Datum)
        Dim resDict As Dictionary(Of Date, Double) = groupedValues.ToDictionary(Function(x) x.Key, Function(x) x.LastOrDefault().WertNumeric)
        Return resDict
    End Function

    ''' <summary>
    ''' Checks the directory, then the file name, then whether the file exists. The first failure
    ''' shows an error box and returns Nothing.
    ''' </summary>
    Private Function GetValidExportFilepath() As String
        Dim directory As String = Me.ExportDirectory
        Dim filename As String = Me.ExportFileName
        Dim filepath As String = Nothing
        If IsValidDirectory(directory) = False Then
            System.Windows.MessageBox.Show(SiMon_Languages.Resources.export_directory_part_not_valid,
                            SiMon_Languages.Resources.no_valid_export_directory_path,
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Return Nothing
        End If

        Dim invalidFileNameChars = Path.GetInvalidFileNameChars()
        ' Only characters that are invalid in a file name are rejected. Path separators in the
        ' name therefore fail here instead of creating subfolders.
        If String.IsNullOrWhiteSpace(filename) OrElse filename.IndexOfAny(invalidFileNameChars) > -1 Then
            'string is invalid
            System.Windows.MessageBox.Show(SiMon_Languages.Resources.file_name_not_valid,
                            SiMon_Languages.Resources.no_valid_file_name,
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Return Nothing
        End If

        filename = GetTimestampedFileName(filename)
        'Here as the filename could still have gotten a .csv extension by the user which 
        'would result in .csv.csv if not resetted
        filepath = Path.Combine(directory, filename)
        ' The extension is changed on the full path after the timestamp prefix is added, so the
        ' prefix is kept and only the final extension becomes .csv.
        filepath = Path.ChangeExtension(filepath, ".csv")
        ' This runs after timestamping. With AppendTimestamp on, a clash only happens for the same
        ' name within the same second.
        If Me.OverwriteIfExists = False AndAlso File.Exists(filepath) = True Then
            System.Windows.MessageBox.Show(SiMon_Languages.Resources.file_already_exists_cannot_continue,
                            SiMon_Languages.Resources.file_already_exists,
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Return Nothing
        End If
        Return filepath
    End Function

    Private Function GetTimestampedFileName(filename As String) As String
        Dim resultingFilename As String = filename
        If Me.AppendTimestamp Then
            ' The prefix is sortable, down to the second, using local time.
            Dim timestamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            resultingFilename = $"{timestamp}_{filename}"
        End If
        Return resultingFilename
    End Function

    Private Function IsValidDirectory(directoryPath As String) As Boolean
        If String.IsNullOrWhiteSpace(directoryPath) Then
            Return False
        End If
        ' Whitespace-only paths are rejected before any file system query.
        Return Directory.Exists(directoryPath)
    End Function

    Private Sub OpenContainingFolder_Button_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim dir As String
			If IsValidDirectory(Me.ExportDirectory) Then
				dir = Me.ExportDirectory
			Else
				' Falls back to the process working directory when no valid export directory is
				' set.
				dir = "."
			End If
			Process.Start("explorer.exe", dir)
		Catch ex As Exception
			Logging.LogError(ex)
		End Try
	End Sub

    ''' <summary>
    ''' The path is checked on the UI thread because validation shows message boxes. Early exits
    ''' still pass through Finally, so RaiseBusy(False) runs even when busy was never set.
    ''' </summary>
    Private Async Sub StartExport_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim filepath As String = Me.GetValidExportFilepath()
            If filepath Is Nothing Then
                Exit Sub
            End If
            Me.RaiseBusy(True, SiMon_Languages.Resources.wait_exporting)
            ' Data gathering and writing run off the UI thread. Exceptions come back through Await
            ' into the Catch below.
            Dim exported As Boolean = Await Task.Run(Function()
                                                         Dim dataString As String = Me.GetExportData(Me.Diagram)
                                                         If dataString Is Nothing Then
                                                             Return False
                                                         End If
                                                         Me.SaveData(filepath, dataString)
                                                         Return True
                                                     End Function)
            ' There is no toast when no data was produced, and no message either.
            If exported Then
                Me.RaiseToastNotification(SiMon_Languages.Resources.succesfully_exported)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        Finally
            Me.RaiseBusy(False, "")
        End Try
    End Sub

End Class
