' Hosts a WebView2 browser that shows the bound Url, or a fallback address when Url is blank. The
' constructor marks the control busy and starts InitializeAsync without waiting. Once the core is
' ready, InitializeAsync calls LoadLocalUrl for the first navigation. Loaded only resolves Url
' into LoadedUrl, while the refresh button resolves and navigates again. LoadUrl skips navigation
' while CoreWebView2 is still Nothing.
Imports System.Windows
Imports Microsoft.Web.WebView2.Core

Public Class simonBrowser
    Inherits SimonControlBase

    ''' <summary>
    ''' Used when Url is empty or whitespace, and as the starting value of LoadedUrl.
    ''' </summary>
    Private Const _FallbackUrl As String = "https://www.bing.com"
    ''' <summary>
    ''' Bindable Url with a default of empty string. Because the default is empty, TrySettingUrl
    ''' swaps in the fallback until a real value is bound.
    ''' </summary>
    Public Shared ReadOnly UrlProperty As DependencyProperty =
        DependencyProperty.Register("Url", GetType(String), GetType(simonBrowser), New PropertyMetadata(""))

    Public Sub New()
        'Init
        MyBase.New()

        InitializeComponent()

        With WebView2Control
            ' Without the WebView2 control, no handler is wired, busy is never set and no
            ' initialization or navigation happens.
            If Not IsNothing(WebView2Control) Then
                'Subscribe to start events
                AddHandler .NavigationStarting, AddressOf Webview_NavigationStarting

                'Set loading text
                BusyMessage = SiMon_Languages.Resources.loading_please_wait

                'Set us as busy
                CurrentlyBusy = True

                'Kick off the async Init
                InitializeAsync()
            End If
        End With
    End Sub

    Private Sub Webview_NavigationStarting(ByVal sender As Object, ByVal args As CoreWebView2NavigationStartingEventArgs)
    End Sub

    ''' <summary>
    ''' Only resolves LoadedUrl and does not navigate, because LoadUrl would skip navigation anyway
    ''' if the core is not ready yet.
    ''' </summary>
    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        'Load url
        TrySettingUrl()
    End Sub

#Region "MiniMenu"
    Private Sub ManualRefresh_Button_Click(sender As Object, e As RoutedEventArgs)
        'User pressed a manual refresh
        Trace.WriteLine(SiMon_Languages.Resources.simon_browser_manually_refreshed)
        LoadLocalUrl()
    End Sub

#End Region

#Region "Url"
    ''' <summary>
    ''' Re-reads Url on each call, so a Url changed after startup is picked up on refresh.
    ''' </summary>
    Private Sub LoadLocalUrl()
        TrySettingUrl()
        LoadUrl(LoadedUrl)
    End Sub

    Private Sub TrySettingUrl()
        'Set url
        Dim myUrl = Url

        'Check url
        If String.IsNullOrWhiteSpace(myUrl) Then myUrl = _FallbackUrl

        'Set Url to load
        LoadedUrl = myUrl
    End Sub

    ''' <summary>
    ''' Sets busy, navigates if the core exists, then clears busy in Finally. Navigate returns
    ''' before the page finishes loading, so CurrentlyBusy is True only for the duration of this
    ''' call. Exceptions are logged, not rethrown.
    ''' </summary>
    Private Sub LoadUrl(urlToLoad As String)
        Try
            Trace.WriteLine(String.Format(SiMon_Languages.Resources.loading_url, urlToLoad))
            BusyMessage = SiMon_Languages.Resources.loading_please_wait
            CurrentlyBusy = True

            ' Before EnsureCoreWebView2Async completes, CoreWebView2 is Nothing, so the navigation
            ' is skipped without an error.
            If Not IsNothing(WebView2Control) AndAlso
               Not IsNothing(WebView2Control.CoreWebView2) Then
                WebView2Control.CoreWebView2.Navigate(urlToLoad)
            End If
        Catch myException As Exception
            LogError(myException)
        Finally
            CurrentlyBusy = False

            Trace.WriteLine(SiMon_Languages.Resources.loading_finished)
        End Try
    End Sub
#End Region

#Region "Webview Init"
    ''' <summary>
    ''' Passing Nothing uses the default WebView2 environment. The first navigation only happens
    ''' after the await, through LoadLocalUrl.
    ''' </summary>
    Private Async Sub InitializeAsync()
        'Ensure init
        Trace.WriteLine(SiMon_Languages.Resources.initializing_webview)
        Await WebView2Control.EnsureCoreWebView2Async(Nothing)

        'Init is finished

        'Set browser content
        LoadLocalUrl()
    End Sub
#End Region

#Region "Properties"
    Private _CurrentlyBusy As Boolean
    ''' <summary>
    ''' Indicates to other parts of Simon, that it is too busy to handle the current action
    ''' </summary>
    Public Property CurrentlyBusy As Boolean
        Get
            Return _CurrentlyBusy
        End Get
        Set(value As Boolean)
            _CurrentlyBusy = value
            RaisePropertyChanged("CurrentlyBusy")
        End Set
    End Property

    Private _BusyMessage As String = ""
    Public Property BusyMessage As String
        Get
            Return _BusyMessage
        End Get
        Set(value As String)
            _BusyMessage = value
            RaisePropertyChanged("BusyMessage")
        End Set
    End Property

    Private _IsMiniMenuOpen As Boolean
    Public Property IsMiniMenuOpen As Boolean
        Get
            Return _IsMiniMenuOpen
        End Get
        Set(value As Boolean)
            _IsMiniMenuOpen = value
            RaisePropertyChanged("IsMiniMenuOpen")
        End Set
    End Property

    ''' <summary>
    ''' Starts at the fallback, so bindings see an address even before Url is resolved.
    ''' </summary>
    Private _LoadedUrl As String = _FallbackUrl
    Public Property LoadedUrl As String
        Get
            Return _LoadedUrl
        End Get
        Set(value As String)
            _LoadedUrl = value
            RaisePropertyChanged("LoadedUrl")
        End Set
    End Property

    Public Property Url As String
        Get
            Return CStr(GetValue(UrlProperty))
        End Get
        Set(value As String)
            SetValue(UrlProperty, value)
        End Set
    End Property


#End Region
End Class
