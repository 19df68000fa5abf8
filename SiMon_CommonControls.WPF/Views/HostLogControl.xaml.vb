Imports PelnoVia
Imports SiMon_CommonControls.WPF.Services

Namespace Views

    ''' <summary>
    ''' Lists the log lines the host sent (the cache's HostLogs), clears them, and switches the
    ''' host's log sending through its data point cache.xNetPushHostLogs ("1" on, "0" off); the
    ''' switch is disabled while the cache does not know that data point.
    ''' </summary>
    Partial Public Class HostLogControl

        Private ReadOnly _Cache As clsCacheBase
        Private ReadOnly _PushService As DataKonfigPushService

        Public Sub New(cache As clsCacheBase, pushService As DataKonfigPushService)
            InitializeComponent()

            _Cache = cache
            _PushService = pushService
            HostLogs_ListBox.ItemsSource = cache.HostLogs

            Dim pushHostLogs = cache.xNetPushHostLogs
            PushHostLogs_CheckBox.IsEnabled = pushHostLogs IsNot Nothing
            PushHostLogs_CheckBox.IsChecked = pushHostLogs IsNot Nothing AndAlso pushHostLogs.LastValue = "1"
        End Sub

        Private Sub PushHostLogs_CheckBox_Click(sender As Object, e As RoutedEventArgs)
            Try
                Dim pushHostLogs = _Cache.xNetPushHostLogs
                If pushHostLogs Is Nothing Then Return
                _PushService.PushValue(pushHostLogs.sName, If(PushHostLogs_CheckBox.IsChecked = True, "1", "0"))
            Catch ex As Exception
                LogError(ex)
            End Try
        End Sub

        Private Sub Clear_Button_Click(sender As Object, e As RoutedEventArgs)
            Try
                _Cache.ClearHostLogMessages()
            Catch ex As Exception
                LogError(ex)
            End Try
        End Sub

    End Class

End Namespace
