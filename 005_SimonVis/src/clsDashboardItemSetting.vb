Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports SiMon_CommonControls.WPF.Business

''' <summary>
''' OptIn means only members marked JsonProperty are saved. BackgroundColor and BackgroundColorBrush
''' are not saved, so after loading they stay at their defaults until BackgroundColor is assigned.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class clsDashboardItemSetting
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Defines what type of content of dashbaord will be shown in the item
    ''' </summary>
    <JsonProperty()>
    Public Property ContentType As DashboardItemContentType
        Set(value As DashboardItemContentType)
            ' Every setter in this class raises PropertyChanged even when the new value equals the
            ' old one.
            _ContentType = value
            RaisePropertyChanged()
        End Set
        Get
            Return _ContentType
        End Get
    End Property
    Private _ContentType As DashboardItemContentType

    ''' <summary>
    ''' Name of XAML-View
    ''' </summary>
    <JsonProperty()>
    Public Property XAMLName As String
        Set(value As String)
            _XAMLName = value
            RaisePropertyChanged()
        End Set
        Get
            Return _XAMLName
        End Get
    End Property
    Private _XAMLName As String

    ''' <summary>
    ''' Defines all replacement 
    ''' </summary>
    <JsonProperty()>
    Public Property XAMLReplaces As String
        Set(value As String)
            _XAMLReplaces = value
            RaisePropertyChanged()
        End Set
        Get
            Return _XAMLReplaces
        End Get
    End Property
    Private _XAMLReplaces As String

    ''' <summary>
    ''' In Item-Header '$DK.XYZ....' can be used placeholders from DK-Data
    ''' </summary>
    <JsonProperty()>
    Public Property ItemHeader As String
        Set(value As String)
            _ItemHeader = value
            RaisePropertyChanged()
        End Set
        Get
            Return _ItemHeader
        End Get
    End Property
    Private _ItemHeader As String

    ''' <summary>
    ''' Background Color as string of dashboard item (in ARGB hex)
    ''' </summary>
    <JsonProperty()>
    Public Property BackgroundColorString As String
        Set(value As String)
            _BackgroundColorString = value
            RaisePropertyChanged()
        End Set
        Get
            Return _BackgroundColorString
        End Get
    End Property
    ''' <summary>
    ''' Starts as a colour name. Once BackgroundColor is set, it holds whatever ParseColorToHex
    ''' returns.
    ''' </summary>
    Private _BackgroundColorString As String = "Transparent"

    ''' <summary>
    ''' Background Color as Color of dashboard item
    ''' </summary>
    Public Property BackgroundColor As Color
        Set(value As Color)
            _BackgroundColor = value
            ' Assigning BackgroundColor raises three events, in this order: BackgroundColorString,
            ' BackgroundColorBrush, then BackgroundColor. The sync runs only this way. Setting
            ' BackgroundColorString directly does not update BackgroundColor or the brush.
            BackgroundColorString = ColorParser.ParseColorToHex(value)
            BackgroundColorBrush = ColorParser.ColorToSolidColorBrush(value)
            RaisePropertyChanged()
        End Set
        Get
            Return _BackgroundColor
        End Get
    End Property
    Private _BackgroundColor As Color

    ''' <summary>
    ''' Create from BackgroundColor a Brush for the Background-Property of the Item (faster)
    ''' </summary>
    Public Property BackgroundColorBrush As SolidColorBrush
        Set(value As SolidColorBrush)
            _BackgroundColorBrush = value
            RaisePropertyChanged()
        End Set
        Get
            Return _BackgroundColorBrush
        End Get
    End Property
    Private _BackgroundColorBrush As SolidColorBrush

    ''' <summary>
    ''' Item Height
    ''' </summary>
    <JsonProperty()>
    Public Property Height As Double
        Set(value As Double)
            _Height = value
            RaisePropertyChanged()
        End Set
        Get
            Return _Height
        End Get
    End Property
    Private _Height As Double

    ''' <summary>
    ''' Item Width
    ''' </summary>
    <JsonProperty()>
    Public Property Width As Double
        Set(value As Double)
            _Width = value
            RaisePropertyChanged()
        End Set
        Get
            Return _Width
        End Get
    End Property
    Private _Width As Double

    ''' <summary>
    ''' Positon x for presentation of item in main canvas
    ''' </summary>
    <JsonProperty()>
    Public Property PosX As Double
        Set(value As Double)
            _PosX = value
            RaisePropertyChanged()
        End Set
        Get
            Return _PosX
        End Get
    End Property
    Private _PosX As Double

    ''' <summary>
    ''' Positon y for presentation of item in main canvas
    ''' </summary>
    <JsonProperty()>
    Public Property PosY As Double
        Set(value As Double)
            _PosY = value
            RaisePropertyChanged()
        End Set
        Get
            Return _PosY
        End Get
    End Property
    Private _PosY As Double

    ''' <summary>
    ''' Positon z for presentation of item in main canvas
    ''' </summary>
    <JsonProperty()>
    Public Property ZIndex As Integer
        Set(value As Integer)
            ' Layer order in the canvas. Items with a higher value are drawn above items with a
            ' lower value.
            _ZIndex = value
            RaisePropertyChanged()
        End Set
        Get
            Return _ZIndex
        End Get
    End Property
    Private _ZIndex As Integer

    ''' <summary>
    ''' --------------------
    ''' EVENTS
    ''' --------------------
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged-Event of clsDashboardItemSetting
    ''' </summary>
    ''' <param name="propertyName"></param>
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        ' CallerMemberName fills in the name of the calling property. Renaming a property
        ' therefore changes the name sent in the event, and any binding or listener that uses the
        ' old name stops getting updates.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
