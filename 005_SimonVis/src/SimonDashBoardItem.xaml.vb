' Provides a dashboard tile that wraps arbitrary content with a header, an optional icon, a
' settings panel and a background color. The settings constructor places the tile by turning
' PosX/PosY into a top-left margin and builds a simonDashboardItemOptions panel for the same
' settings object. It also binds the tile to those settings through DataContext. Mouse presses on
' the header and the resize handle are re-raised as tile events with the tile itself as sender.
' Plain properties report their changes through RaisePropertyChanged so bindings refresh.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports SiMon_CommonControls.WPF.Business

''' <summary>
''' Child content written inside the element in XAML is stored in InnerContent rather than the
''' control's own Content.
''' </summary>
<ContentProperty("InnerContent")>
Public Class simonDashboardItem
    Inherits SimonControlBase


    Private _HeaderVisible As Boolean
    Private _SettingsVisible As Boolean
    Private _Settings As clsDashboardItemSetting
    Private _SettingsControl As UserControl
    Private _BackgroundColorString As String
    Private _BackgroundColor As Color
    Private _BackgroundColorBrush As SolidColorBrush

    Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' InitializeComponent must run first so the named elements exist before the properties and
    ''' DataContext are set.
    ''' </summary>
    Sub New(settings As clsDashboardItemSetting, content As Object)
        Me.InitializeComponent()
        Me.Settings = settings
        Me.SettingsControl = New simonDashboardItemOptions(settings)
        Me.InnerContent = content
        ' The tile is positioned by offsetting its margin, so PosX and PosY are distances from the
        ' container's top-left corner.
        Me.Margin = New Thickness(settings.PosX, settings.PosY, 0, 0)
        DataContext = settings
    End Sub

    ''' <summary>
    ''' The tile is passed as sender instead of the inner element, so handlers get the whole item,
    ''' whichever header part was clicked.
    ''' </summary>
    Private Sub Header_MouseDown(sender As Object, e As MouseButtonEventArgs)
        RaiseEvent HeaderMouseDown(Me, e)
    End Sub

    Public Event HeaderMouseDown As MouseButtonEventHandler

    Private Sub Resizer_MouseDown(sender As Object, e As MouseButtonEventArgs)
        RaiseEvent ResizerMouseDown(Me, e)
    End Sub

    Public Event ResizerMouseDown As MouseButtonEventHandler

    Public Event WantsToClose As EventHandler
    ''' <summary>
    ''' The only place the event is raised, so it fires only from within this class.
    ''' </summary>
    Private Sub RaiseWantsToClose()
        RaiseEvent WantsToClose(Me, EventArgs.Empty)
    End Sub

    Public Property Header As String
        Get
            Return CType(GetValue(HeaderProperty), String)
        End Get
        Set(value As String)
            SetValue(HeaderProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default is an empty string, and AffectsRender makes a new header trigger a re-render.
    ''' </summary>
    Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(String), GetType(simonDashboardItem), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf HeaderChanged)))
    Private Shared Sub HeaderChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property Icon As Control
        Get
            Return CType(GetValue(IconProperty), Control)
        End Get
        Set(value As Control)
            SetValue(IconProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.Register("Icon", GetType(Control), GetType(simonDashboardItem), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf IconChanged)))
    ''' <summary>
    ''' Dependency property changes don't go through RaisePropertyChanged on their own, so this
    ''' forwards Icon changes to PropertyChanged listeners.
    ''' </summary>
    Private Shared Sub IconChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If d IsNot Nothing AndAlso TypeOf d Is simonDashboardItem Then
            Dim item As simonDashboardItem = CType(d, simonDashboardItem)
            item.RaisePropertyChanged("Icon")
        End If
    End Sub

    Public Property InnerContent() As Object
        Get
            Return Me.GetValue(InnerContentProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(InnerContentProperty, value)
        End Set
    End Property
    Public Shared ReadOnly InnerContentProperty As DependencyProperty = DependencyProperty.Register("InnerContent", GetType(Object), GetType(simonDashboardItem))

    Public Property HeaderVisible As Boolean
        Get
            Return _HeaderVisible
        End Get
        Set(value As Boolean)
            _HeaderVisible = value
            RaisePropertyChanged("HeaderVisible")
        End Set
    End Property

    Public Property SettingsVisible As Boolean
        Get
            Return _SettingsVisible
        End Get
        Set(value As Boolean)
            _SettingsVisible = value
            RaisePropertyChanged("SettingsVisible")
        End Set
    End Property

    Public Property Settings As clsDashboardItemSetting
        Get
            Return _Settings
        End Get
        Set(value As clsDashboardItemSetting)
            _Settings = value
            RaisePropertyChanged("Settings")
        End Set
    End Property

    Public Property SettingsControl As UserControl
        Get
            Return _SettingsControl
        End Get
        Set(value As UserControl)
            _SettingsControl = value
            RaisePropertyChanged("SettingsControl")
        End Set
    End Property

    Public Property BackgroundColorString As String
        Get
            Return _BackgroundColorString
        End Get
        Set(value As String)
            _BackgroundColorString = value
            RaisePropertyChanged("BackgroundColorString")
        End Set
    End Property

    ''' <summary>
    ''' Setting the color also updates the brush and the hex string, each with its own notification,
    ''' before BackgroundColor itself is announced. Setting BackgroundColorString or
    ''' BackgroundColorBrush directly doesn't change the color.
    ''' </summary>
    Public Property BackgroundColor As Color
        Get
            Return _BackgroundColor
        End Get
        Set(value As Color)
            _BackgroundColor = value
            BackgroundColorBrush = ColorParser.ColorToSolidColorBrush(value)
            BackgroundColorString = ColorParser.ParseColorToHex(value)
            RaisePropertyChanged("BackgroundColor")
        End Set
    End Property

    Public Property BackgroundColorBrush As SolidColorBrush
        Get
            Return _BackgroundColorBrush
        End Get
        Set(value As SolidColorBrush)
            _BackgroundColorBrush = value
            RaisePropertyChanged("BackgroundColorBrush")
        End Set
    End Property

End Class
