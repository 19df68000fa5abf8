Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports PelnoVia
Imports SiMon_CommonControls.WPF.Business

''' <summary>
''' Helper class for using data of DK in a diagram
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class clsDiagramDataKonfig
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Name of DK. It will be autoloaded 
    ''' </summary>
    <JsonProperty()>
    Public Property DKSName As String
        Set(value As String)
            ' This name is the only link to the DK that gets saved. DK itself is not serialized,
            ' so it stays Nothing after loading until it is assigned.
            _DKSName = value
            RaisePropertyChanged()
        End Set
        Get
            Return _DKSName
        End Get
    End Property
    Private _DKSName As String

    ''' <summary>
    ''' DK itself
    ''' </summary>
    Public Property DK As clsDataKonfig
        Set(value As clsDataKonfig)
            ' Raises no PropertyChanged, so bindings to DK do not refresh when it is replaced.
            _DK = value
        End Set
        Get
            Return _DK
        End Get
    End Property
    Private _DK As clsDataKonfig


    ''' <summary>
    ''' Diagrame color of data of DK
    ''' </summary>
    Public Property DiagramColor As Color?
        Set(value As Color?)
            ' Assigning Nothing is ignored and the stored colour stays. Only DiagramColorString
            ' raises an event, so bindings to DiagramColor are not told of changes.
            If value.HasValue Then
                DiagramColorString = ColorParser.ParseColorToHex(value.Value)
            End If
        End Set
        Get
            ' The string is parsed again on every read. If it cannot be parsed, the result is
            ' black, so this getter never returns Nothing.
            Dim parsedColor As Color? = ColorParser.ParseStringColorToColor(DiagramColorString)
            If Not parsedColor.HasValue Then
                Return Colors.Black
            Else
                Return parsedColor
            End If
        End Get
    End Property

    ''' <summary>
    ''' Diagramm Color of DK-Data as string representation
    ''' </summary>
    <JsonProperty()>
    Public Property DiagramColorString As String
        Set(value As String)
            _DiagramColorString = value
            RaisePropertyChanged()
        End Set
        Get
            ' A blank value is stored but reads back as opaque black. Because JSON output uses the
            ' getter, a blank colour is saved as "#FF000000".
            If String.IsNullOrWhiteSpace(_DiagramColorString) Then
                Return "#FF000000"
            Else
                Return _DiagramColorString
            End If
        End Get
    End Property
    Private _DiagramColorString As String = "#FF000000"

    ''' <summary>
    ''' LineThickness of plot
    ''' </summary>
    <JsonProperty()>
    Public Property LineThickness As Double
        Set(value As Double)
            _LineThickness = value
            RaisePropertyChanged()
        End Set
        Get
            Return _LineThickness
        End Get
    End Property
    ''' <summary>
    ''' This value stays when the loaded JSON has no LineThickness field.
    ''' </summary>
    Private _LineThickness As Double = 1

    ''' <summary>
    ''' Is True, if data of DK is hidden
    ''' </summary>
    <JsonProperty()>
    Public Property IsHidden As Boolean
        Set(value As Boolean)
            _IsHidden = value
            RaisePropertyChanged()
        End Set
        Get
            Return _IsHidden
        End Get
    End Property
    Private _IsHidden As Boolean = False


    ''' <summary>
    ''' --------------------
    ''' CONSTRUCTOR
    ''' --------------------
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Creates a new instance of clsDiagramDataKonfig
    ''' </summary>
    ''' <param name="dk"></param>
    Public Sub New(dk As clsDataKonfig)
        ' The check runs before any assignment, so a failed call leaves no half-filled object. The
        ' parameterless constructor is the one for deserialization and leaves DK as Nothing.
        If dk Is Nothing Then Throw New ArgumentNullException(NameOf(dk))

        Me.DK = dk
        ' The name is copied once. If sName changes later, DKSName is not updated.
        DKSName = dk.sName
    End Sub

    ''' <summary>
    ''' --------------------
    ''' EVENTS
    ''' --------------------
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged-Event of clsDiagramDataKonfig
    ''' </summary>
    ''' <param name="propertyName"></param>
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        ' The event name is the calling property's own name, supplied by CallerMemberName.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
