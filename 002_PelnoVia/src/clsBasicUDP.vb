' Combines the serializable settings of a UDP link with its runtime resources. The runtime parts
' are the reader threads, the UdpClient list, a string buffer, a timer and reference lists, and
' all of them are excluded from XML. Most setters raise PropertyChanged so bound views update.
' Setting refsName also rebuilds RefstringList. The identifier is sName, and setting it goes
' through that setter, so it notifies as well. Equality is delegated to ShallowCompareHelper over
' the properties marked ShallowEqualProperty.
Imports System.Collections.ObjectModel
Imports System.Net.Sockets
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Xml.Serialization
Imports OneOf

Public Class clsBasicUDP
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsBasicUDP)

    ''' <summary>
    '''  Collection aller laufenden Threads
    ''' </summary>
    ''' <remarks></remarks>
    <XmlIgnoreAttribute()>
    Public MyReadThreads As New ObservableCollection(Of System.Threading.Thread)

    ''' <summary>
    ''' BlockingCollection is a thread-safe producer/consumer queue. By default it is first-in,
    ''' first-out, so strings can be added and taken from different threads.
    ''' </summary>
    <XmlIgnoreAttribute()>
    Public Puffer As New BlockingCollection(Of String)
    <XmlIgnoreAttribute()>
    Public PufferTimer As System.Timers.Timer


    ''' <summary>
    ''' Collection der UDPClients
    ''' </summary>
    ''' <remarks></remarks>
    <XmlIgnoreAttribute()>
    Public MyClients As New ObservableCollection(Of UdpClient)


    <XmlIgnoreAttribute()>
    Public MainDK As clsDataKonfig

#Region "Listen-Eigentschaften"
    ''' <summary>
    ''' Gibt an, ob der RS Listener Running aktiv ist
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Running As Boolean = True
    ''' <summary>
    ''' Running starts as True. It is neither marked for comparison nor announced through
    ''' PropertyChanged.
    ''' </summary>
    Public Property Running() As Boolean
        Get
            Return m_Running
        End Get
        Set(ByVal Value As Boolean)
            m_Running = Value
        End Set
    End Property

    ''' <summary>
    ''' IP-Adresse zum Senden von UDP Telegrammen (DatenDrehscheibe-Programm soll sie weiterleiten)
    ''' </summary>
    ''' <remarks></remarks>
    Private m_IP As String = "255.255.255.255"
    ''' <summary>
    ''' The default is the limited broadcast address, so sends reach every host on the local segment
    ''' until another IP is set.
    ''' </summary>
    <ShallowEqualProperty(True)>
    Public Property IP() As String
        Get
            Return m_IP
        End Get
        Set(ByVal Value As String)
            m_IP = Value
            NotifyPropertyChanged("IP")
        End Set
    End Property

    ''' <summary>
    ''' Concentrator Port (wird auch zum Senden verwendet)
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Port As Long = CType("18980", Long)
    ''' <summary>
    ''' The string "18980" is converted to a Long when the object is built. The setter stores any
    ''' Long without range checking.
    ''' </summary>
    <ShallowEqualProperty(True)>
    Public Property Port() As Long
        Get
            Return m_Port
        End Get
        Set(ByVal Value As Long)
            m_Port = Value
            NotifyPropertyChanged("Port")
        End Set
    End Property


    Private m_ID As Long
    Public Property ID() As Long
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Long)
            m_ID = Value
            NotifyPropertyChanged("ID")
        End Set
    End Property

    ''' <summary>
    ''' Interner Name der MS Access-Datenbank
    ''' </summary>
    ''' <remarks></remarks>
    Private m_sName As String
    Public Property sName() As String
        Get
            Return m_sName
        End Get
        Set(ByVal Value As String)
            m_sName = Value
            NotifyPropertyChanged("sName")
        End Set
    End Property

    ''' <summary>
    ''' '|' getrennte Liste aller der BASIC-UDP Strings die jeweils einen Hyperlink in Listview darstellen
    ''' </summary>
    ''' <remarks></remarks>
    Private m_refsName As String
    ''' <summary>
    ''' "A|B||C" becomes A, B, C, because empty pieces are dropped. Text without "|" becomes a
    ''' one-item list, and empty text gives a list holding one empty string. Nothing makes Contains
    ''' throw. The split branch replaces the list object, while the other branch refills the
    ''' existing one.
    ''' </summary>
    <ShallowEqualProperty(True)>
    Public Property refsName() As String
        Get
            Return m_refsName
        End Get
        Set(ByVal Value As String)
            m_refsName = Value

            If m_refsName.Contains("|") Then
                RefstringList = m_refsName.Split({"|"}, StringSplitOptions.RemoveEmptyEntries).ToList
            Else
                RefstringList.Clear()
                RefstringList.Add(m_refsName)
            End If
            NotifyPropertyChanged("refsName")
        End Set
    End Property

    ''' <summary>
    ''' Derived from refsName and not serialized. It is rebuilt when the XmlSerializer sets refsName
    ''' during loading.
    ''' </summary>
    <XmlIgnoreAttribute()>
    Public RefstringList As New List(Of String)

    ''' <summary>
    ''' Not filled or read by this class.
    ''' </summary>
    <XmlIgnoreAttribute()>
    Public RefList As New List(Of clsDataKonfig)


    ''' <summary>
    ''' Crypt-Typ 0=keine Verschlüsselung 1=AES-Verschlüsselung
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Crypt As Integer
    <ShallowEqualProperty(True)>
    Public Property Crypt() As Integer
        Get
            Return m_Crypt
        End Get
        Set(ByVal Value As Integer)
            m_Crypt = Value
            NotifyPropertyChanged("Crypt")
        End Set
    End Property

    ''' <summary>
    ''' Aktiv = 1 ; InAktiv = 0
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Aktiv As Integer = 1
    ''' <summary>
    ''' New objects start active, with a value of 1.
    ''' </summary>
    <ShallowEqualProperty(True)>
    Public Property Aktiv() As Integer
        Get
            Return m_Aktiv
        End Get
        Set(ByVal Value As Integer)
            m_Aktiv = Value
            NotifyPropertyChanged("Aktiv")
        End Set
    End Property

#End Region

#Region "INotifyPropertychanged"
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsBasicUDP).GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsBasicUDP).SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        ' Only the first value is used, and it is assigned through the sName setter, so
        ' PropertyChanged("sName") is raised.
        sName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsBasicUDP) As OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsBasicUDP).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsBasicUDP).GetDevOpsSaveType
        Return DevOpsSaveType.BasicUDP
    End Function

End Class
