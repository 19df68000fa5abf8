Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.Collections.ObjectModel
''' <summary>
''' Diagram element with position, style and display rules. Layout and style setters raise
''' PropertyChanged; ID and the value fields (WertText, Bez, Dezimalen, Einheit, Datum, istOnline)
''' do not.
''' </summary>
Public Class clsSchemaDetail
    Implements INotifyPropertyChanged


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Setters call this without a name, so the event carries a null PropertyName. Bindings read
    ''' that as "all properties changed" and re-read every property of the element.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub


    ''' <summary>Property backing ID </summary>
    Private m_ID As Int64
    ''' <summary>ID/Primary Key </summary>
    Public Property ID() As Int64
        Get
            Return m_ID
        End Get
        Set(ByVal value As Int64)
            ' Unlike the other layout setters, this one raises no change event, so bindings
            ' holding ID are not refreshed when it is set.
            m_ID = value
        End Set
    End Property

#Disable Warning IDE1006

    ''' <summary>Property backing refAuswKonfigSub </summary>
    Private m_refAuswKonfigSub As Int64
    ''' <summary>ID of the container</summary>
    Public Property refAuswKonfigSub As Int64
        Get
            Return m_refAuswKonfigSub
        End Get
        Set(ByVal value As Int64)
            m_refAuswKonfigSub = value
            ' All notifying setters here pass no name, so a listener cannot tell which property
            ' changed and must re-read everything it shows.
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing refDataKonfig </summary>
    Private m_refDataKonfig As Int64
    ''' <summary>DatenKonfigurations-ID</summary>
    Public Property refDataKonfig As Int64
        Get
            Return m_refDataKonfig
        End Get
        Set(ByVal value As Int64)
            m_refDataKonfig = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing x </summary>
    Private m_x As Double
    ''' <summary>Die x-Position im Schema</summary>
    Public Property x As Double
        Get
            Return m_x
        End Get
        Set(ByVal value As Double)
            m_x = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing y </summary>
    Private m_y As Double
    ''' <summary>Die y-Position im Schema</summary>
    Public Property y As Double
        Get
            Return m_y
        End Get
        Set(ByVal value As Double)
            m_y = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing schriftgroesse </summary>
    Private m_schriftgroesse As Int64 = 20
    ''' <summary>Schriftgröße</summary>
    Public Property schriftgroesse As Int64
        Get
            ' Defaults to 20 when the stored row gives no other value. The setter accepts any
            ' Int64, including zero and negatives.
            Return m_schriftgroesse
        End Get
        Set(ByVal value As Int64)
            m_schriftgroesse = value
            Me.NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>Property backing marginLinks </summary>
    Private m_marginLinks As Double
    ''' <summary>Der linke Abstand zu x, in unserem KS (Einheiten analog x)</summary>
    Public Property marginLinks As Double
        Get
            ' Same units as x. This is an offset from x, not an absolute position, so moving x
            ' also moves the element's left edge.
            Return m_marginLinks
        End Get
        Set(ByVal value As Double)
            m_marginLinks = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing marginOben </summary>
    Private m_marginOben As Double
    ''' <summary>Der obere Abstand zu y, in unserem KS (Einheiten analog x)</summary>
    Public Property marginOben As Double
        Get
            Return m_marginOben
        End Get
        Set(ByVal value As Double)
            m_marginOben = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing farbe </summary>
    Private m_farbe As String = "#000000"
    ''' <summary>Schrift/Rahmenfarbe des Elementes: &apos;#123456&apos;</summary>
    Public Property farbe As String
        Get
            ' Defaults to "#000000". The setter stores any string as given, with no format check.
            Return m_farbe
        End Get
        Set(ByVal value As String)
            m_farbe = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing zeigeBez </summary>
    Private m_zeigeBez As Int64
    ''' <summary>Boolean (0/1), soll die BEZEICHNUNG vom DatenPunkt angezeigt werden</summary>
    Public Property zeigeBez As Int64
        Get
            ' A 0/1 flag held as Int64 rather than Boolean. The setter does not clamp, so any
            ' non-zero value can reach consumers.
            Return m_zeigeBez
        End Get
        Set(ByVal value As Int64)
            m_zeigeBez = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing zeigeEinheit </summary>
    Private m_zeigeEinheit As Int64
    ''' <summary>Boolean (0/1), soll die EINHEIT vom DatenPunkt angezeigt werden</summary>
    Public Property zeigeEinheit As Int64
        Get
            Return m_zeigeEinheit
        End Get
        Set(ByVal value As Int64)
            m_zeigeEinheit = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing standardBild </summary>
    Private m_standardBild As Int64
    ''' <summary>Das Hintergrundbild, welches per Standard angezeigt werden soll</summary>
    Public Property standardBild As Int64
        Get
            Return m_standardBild
        End Get
        Set(ByVal value As Int64)
            m_standardBild = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing standardBildBool </summary>
    Private m_standardBildBool As Int64
    ''' <summary>Altlast</summary>
    Public Property standardBildBool As Int64
        Get
            Return m_standardBildBool
        End Get
        Set(ByVal value As Int64)
            m_standardBildBool = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>property backing targetID </summary>
    Private m_targetID As Integer
    ''' <summary>Link to any layer in targetTable</summary>
    Public Property targetID As Integer
        Get
            ' Declared Integer while the other references are Int64, so it cannot hold an ID above
            ' Integer.MaxValue.
            Return m_targetID
        End Get
        Set(value As Integer)
            m_targetID = value
            Me.NotifyPropertyChanged
        End Set
    End Property

    ''' <summary>Property backing typ </summary>
    Private m_typ As Integer = 1
    ''' <summary>Der Typ, bzw target (Datenpunkt/Formel/Regel/Makro)</summary>
    Public Property typ As Integer
        Get
            ' Defaults to 1 for a new element.
            Return m_typ
        End Get
        Set(ByVal value As Integer)
            m_typ = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing Wert </summary>
    Private m_Wert As Double
    ''' <summary>WertPunkt</summary>
    Public Property Wert As Double
        Get
            Return m_Wert
        End Get
        Set(ByVal value As Double)
            m_Wert = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Property backing WertText </summary>
    Private m_WertText As String
    ''' <summary>WertPunkt (Text)</summary>
    Public Property WertText As String
        Get
            Return m_WertText
        End Get
        Set(ByVal value As String)
            ' Raises no change event. Because notifications carry a null name, the new text is
            ' only picked up when another notifying setter fires afterwards, for example setting
            ' Wert after WertText.
            m_WertText = value
        End Set
    End Property

    ''' <summary>Property backing Bez </summary>
    Private m_Bez As String
    ''' <summary>Dateneigenschaften-Bezeichnung</summary>
    Public Property Bez As String
        Get
            Return m_Bez
        End Get
        Set(ByVal value As String)
            m_Bez = value
        End Set
    End Property

    ''' <summary>Property backing Dezimalen </summary>
    Private m_Dezimalen As Integer
    ''' <summary>Anzahl der Nachkommastellen für Wert</summary>
    Public Property Dezimalen As Integer
        Get
            Return m_Dezimalen
        End Get
        Set(ByVal value As Integer)
            m_Dezimalen = value
        End Set
    End Property

    ''' <summary>Property backing Einheit </summary>
    Private m_Einheit As String
    ''' <summary>Einheit</summary>
    Public Property Einheit As String
        Get
            Return m_Einheit
        End Get
        Set(ByVal value As String)
            m_Einheit = value
        End Set
    End Property

    ''' <summary>Property backing Datum </summary>
    Private m_Datum As Date
    ''' <summary>Datum</summary>
    Public Property Datum As Date
        Get
            Return m_Datum
        End Get
        Set(ByVal value As Date)
            m_Datum = value
        End Set
    End Property

    ''' <summary>Property backing istOnline </summary>
    Private m_istOnline As Int64
    ''' <summary>Online Status</summary>
    Public Property istOnline As Int64
        Get
            Return m_istOnline
        End Get
        Set(ByVal value As Int64)
            m_istOnline = value
        End Set
    End Property
#Enable Warning IDE1006

    ''' <summary>
    ''' Public field, created per instance. Changes to items raise the collection's
    ''' CollectionChanged event, not this class's PropertyChanged.
    ''' </summary>
    Public Regeln As New ObservableCollection(Of clsSchemaDetailRegel)

End Class


''' <summary>
''' Condition rule for showing an element. It implements INotifyPropertyChanged, but none of its
''' setters raise the event.
''' </summary>
Public Class clsSchemaDetailRegel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#Disable Warning IDE1006

    ''' <summary>Property backing ID </summary>
    Private m_ID As Int64
    ''' <summary>ID/Primary Key </summary>
    Public Property ID() As Int64
        Get
            Return m_ID
        End Get
        Set(ByVal value As Int64)
            m_ID = value
        End Set
    End Property

    ''' <summary>Property backing refAusKonfigSub2DataKonfig </summary>
    Private m_refAusKonfigSub2DataKonfig As Int64
    ''' <summary>MOMENTAN OHNE FUNKTION! Für einen bedingten Anzeigen der Objekte, sollen auch Regeln definierbar sein mit &quot;refAuswKonfigSub&quot; als Container. a) {&lt;?&gt; = &lt;Datapoint.Bezeichnung&gt;, &lt;Datapoint.WUrz.Value&gt;}</summary>
    Public Property refAusKonfigSub2DataKonfig As Int64
        Get
            Return m_refAusKonfigSub2DataKonfig
        End Get
        Set(ByVal value As Int64)
            m_refAusKonfigSub2DataKonfig = value
        End Set
    End Property

    ''' <summary>Property backing operatorstring </summary>
    Private m_operatorstring As String
    ''' <summary>Der Operator, welcher auf value angewandt wird für: &quot;=, !=, &gt;, &lt;, &gt;=, &lt;=&quot;</summary>
    Public Property operatorstring As String
        Get
            Return m_operatorstring
        End Get
        Set(ByVal value As String)
            m_operatorstring = value
        End Set
    End Property

    ''' <summary>Property backing wert </summary>
    Private m_wert As Double
    ''' <summary>Der operator wird auf value angewandt: a) {&quot;=&quot;, &quot;innerhalb&quot;, Value, 1} ist gleich oder b) {&quot;=l&quot;, &quot;innerhalb&quot;, &lt;Datapoint.Bezeichnung&gt;[-1] , 1}</summary>
    Public Property wert As Double
        Get
            Return m_wert
        End Get
        Set(ByVal value As Double)
            m_wert = value
        End Set
    End Property

    ''' <summary>Property backing refposBild </summary>
    Private m_refposBild As Int64
    ''' <summary>Bei erfüllter Bedingung, tritt das unter &quot;refposBild&quot; definierte Element in Kraft (XML-Pfad)</summary>
    Public Property refposBild As Int64
        Get
            Return m_refposBild
        End Get
        Set(ByVal value As Int64)
            m_refposBild = value
        End Set
    End Property

    ''' <summary>Property backing position </summary>
    Private m_position As Int64
    ''' <summary>Die Position an der die Regel abgearbeitet wird</summary>
    Public Property position As Int64
        Get
            Return m_position
        End Get
        Set(ByVal value As Int64)
            ' Gives the processing order. This class does not sort, so consumers must order rules
            ' by this value themselves.
            m_position = value
        End Set
    End Property

    ''' <summary>Property backing istOnline </summary>
    Private m_istOnline As Int64
    ''' <summary>Wenn mind ein Datenpunkt der Regel online ist, dann True</summary>
    Public Property istOnline As Int64
        Get
            Return m_istOnline
        End Get
        Set(ByVal value As Int64)
            m_istOnline = value
        End Set
    End Property
#Enable Warning IDE1006

End Class
