' Lets the user enter a new value and timestamp for a cache entry found by name, then logs the
' change and posts it through the cache's websocket sender. The constructor prefills the text box
' with the entry's last value unless a new value is requested, and sets the date and time pickers
' to the current moment. OK builds the timestamp from the pickers, while Cancel only closes the
' window. The Enter and Escape keys call those same handlers. The name is kept in a field because
' the OK handler looks the entry up again.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports MahApps.Metro.Controls
Imports System.Windows.Threading
Imports MahApps.Metro.IconPacks
Imports SiMon.Connection.Server

Partial Public Class winSimonTextChange
    Private ReadOnly _Cache As clsCache
    Private mainSName As String = ""
    Private mainMultiLine As Boolean = False

    Public Sub New(cache As clsCache, sName As String, IsNewValue As Boolean, Optional multiLine As Boolean = False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        Try

            InitializeComponent()
            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            _Cache = cache
            mainSName = sName
            mainMultiLine = multiLine
            Dim newData As PelnoVia.clsDataKonfig = Nothing
            ' The box is prefilled only when an existing value is being edited and the name is
            ' found; a new value or an empty name leaves the box blank.
            If Not IsNewValue And (Not String.IsNullOrEmpty(sName) AndAlso cache.NewDKCacheDictionary.TryGetValue(mainSName, newData)) Then
                tbMain.Text = newData.LastValue
            Else
                tbMain.Text = ""
            End If

            If multiLine Then
                tbMain.AcceptsReturn = True
                tbMain.AcceptsTab = True
                tbMain.TextWrapping = TextWrapping.Wrap
            End If
            ' Because the pickers start at the current time, pressing OK without changes stamps
            ' the value with the moment the window opened, to the second.
            rdHour.Value = Now.Hour
            rdMin.Value = Now.Minute
            rdSec.Value = Now.Second()
            dpDate.SelectedDate = Now.Date

            tbMain.Focus()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btAbbruch_Click(sender As Object, e As RoutedEventArgs) Handles btAbbruch.Click
        Try
            Me.Close()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btOk_Click(sender As Object, e As RoutedEventArgs) Handles btOk.Click
        Try
            Dim cache = _Cache
            Dim sender1 As IViewerWebsocketSender = cache.WebsocketSender
            Dim newData As PelnoVia.clsDataKonfig = Nothing

            Dim newValue = tbMain.Text

            ' With no date selected the timestamp is DateTime.Now; an empty hour, minute or second
            ' field counts as 0, so a cleared hour with 30 minutes and 5 seconds gives 00:30:05 on
            ' the chosen date.
            Dim newDate = If(dpDate.SelectedDate.HasValue, New Date(dpDate.SelectedDate.Value.Year,
                                                                    dpDate.SelectedDate.Value.Month,
                                                                    dpDate.SelectedDate.Value.Day,
                                                         If(rdHour.Value.HasValue, CInt(rdHour.Value.Value), 0),
                                                         If(rdMin.Value.HasValue, CInt(rdMin.Value.Value), 0),
                                                         If(rdSec.Value.HasValue, CInt(rdSec.Value.Value), 0)), DateTime.Now)

            ' If the name is no longer in the cache, nothing is logged or posted, but the window
            ' still closes.
            If cache.NewDKCacheDictionary.TryGetValue(mainSName, newData) Then
                ' The old LastValue goes into the log message before the new value is posted.
                Dim logMsg = String.Format(SiMon_Languages.Resources.user_dk_changes, cache.UserName, newData.sName,
                                           newData.LastValue, tbMain.Text)
                cache.TryDKLog(logMsg)
                sender1.PostDKToWebsocket(newData, newValue, newDate.ToString())
            End If

            Me.Close()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub Window_KeyUp(sender As Object, e As KeyEventArgs)
        Try
            Select Case e.Key
                Case Key.Enter
                    ' In multi-line mode Enter is left to the text box, which accepts returns, so
                    ' it adds a line break instead of confirming.
                    If Not mainMultiLine Then
                        btOk_Click(New Object, New RoutedEventArgs)
                    End If

                Case Key.Escape
                    btAbbruch_Click(New Object, New RoutedEventArgs)
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
End Class
