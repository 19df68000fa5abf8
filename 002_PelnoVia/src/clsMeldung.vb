' Describes one notification: a name, a delivery type from MeldungTyp, a target string and up to
' five text lines. getFullText and getFullTextForEmail are computed views that join those lines
' through BuildFullText on every read, and their setters discard assignments. Setters raise
' PropertyChanged with no property name, and sName is the identifier for DevOps change tracking.
Imports System.Text
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports OneOf
Imports OneOf.Types

Public Class clsMeldung
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsMeldung)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Called without a name everywhere, so listeners receive a Nothing property name rather than
    ''' the member that changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsMeldung).GetIdentifier
        Return Me.sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsMeldung).SetIdentifier
        'Hinweis:
        'identifierValues sollte den Wert entsprechend der Implementierung von GetIdentifier() haben --> identifierValues(0) = m_sName
        If (identifierValues Is Nothing OrElse identifierValues.Length = 0) Then
            Exit Sub
        End If
        Me.sName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsMeldung) As OneOf(Of [True], UnequalPropertyValueInfo) _
        Implements IDevOpsChangeable(Of clsMeldung).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsMeldung)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsMeldung).GetDevOpsSaveType
        Return DevOpsSaveType.Notification
    End Function

    ''' <summary>
    ''' Unlike ID in the mail and macro template classes, assigning ID here does raise
    ''' PropertyChanged.
    ''' </summary>
    Public Property ID As Long
        Set(ByVal value As Long)
            m_ID = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_ID
        End Get
    End Property

    ''' <summary>
    ''' The empty setter drops any assigned value. Each read rebuilds the text from Text1 to Text5
    ''' and stores it in m_getFullText, which the next read overwrites.
    ''' </summary>
    <XmlIgnore()>
    Public Property getFullText As String
        Set(ByVal value As String)
        End Set
        Get
            m_getFullText = BuildFullText()
            Return m_getFullText
        End Get
    End Property
    ''' <summary>
    ''' Same pattern as getFullText, but for the email variant, which leaves out Text1.
    ''' </summary>
    <XmlIgnore()>
    Public Property getFullTextForEmail As String
        Set(ByVal value As String)
        End Set
        Get
            m_getFullTextForEmail = BuildFullText(True)
            Return m_getFullTextForEmail
        End Get
    End Property

    ''' <summary>
    ''' Appends each text followed by a separator. Normally the separator is Environment.NewLine and
    ''' all five texts are used. With forEmail, Text1 is skipped and the separator is the literal
    ''' text "Environment.NewLine" including its double quotes, not a line break. Example: Text2 =
    ''' "A" with Text3 to Text5 empty gives A"Environment.NewLine" followed by three more copies of
    ''' "Environment.NewLine". Every text, even an empty one, contributes its separator, so the
    ''' result always ends with one.
    ''' </summary>
    Friend Function BuildFullText(Optional forEmail As Boolean = False) As String
        Dim sb As New StringBuilder()

        Dim newLine = If(forEmail, """Environment.NewLine""", Environment.NewLine)
        If (forEmail = False) Then
            sb.Append(m_Text1).Append(newLine)
        End If
        sb.Append(m_Text2).Append(newLine)
        sb.Append(m_Text3).Append(newLine)
        sb.Append(m_Text4).Append(newLine)
        sb.Append(m_Text5).Append(newLine)

        Return sb.ToString()
    End Function

    Public Property sName As String
        Set(ByVal value As String)
            m_sName = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_sName
        End Get
    End Property

    <ShallowEqualProperty(True)>
    Public Property Typ As MeldungTyp
        Set(ByVal value As MeldungTyp)
            m_Typ = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_Typ
        End Get
    End Property

    <ShallowEqualProperty(True)>
    Public Property Ziel As String
        Set(ByVal value As String)
            m_Ziel = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_Ziel
        End Get
    End Property

    <ShallowEqualProperty(True)>
    Public Property Text1 As String
        Set(ByVal value As String)
            m_Text1 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_Text1
        End Get
    End Property

    <ShallowEqualProperty(True)>
    Public Property Text2 As String
        Set(ByVal value As String)
            m_Text2 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_Text2
        End Get
    End Property

    <ShallowEqualProperty(True)>
    Public Property Text3 As String
        Set(ByVal value As String)
            m_Text3 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_Text3
        End Get
    End Property

    <ShallowEqualProperty(True)>
    Public Property Text4 As String
        Set(ByVal value As String)
            m_Text4 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_Text4
        End Get
    End Property

    <ShallowEqualProperty(True)>
    Public Property Text5 As String
        Set(ByVal value As String)
            m_Text5 = value
            Me.NotifyPropertyChanged()
        End Set
        Get
            Return m_Text5
        End Get
    End Property

    ''' <summary>
    ''' istOnline raises no PropertyChanged and carries no ShallowEqualProperty attribute.
    ''' </summary>
    Public Property istOnline As Long
        Set(ByVal value As Long)
            m_istOnline = value
        End Set
        Get
            Return m_istOnline
        End Get
    End Property

    ''' <summary>
    ''' Each Description equals the member name without its leading underscore. Values follow
    ''' declaration order from 0, so _Email is 0 and _PUSH is 6, and an unset Typ is therefore
    ''' _Email.
    ''' </summary>
    Enum MeldungTyp
        <Description("Email")> _Email
        <Description("WCFInfo")> _WCFInfo
        <Description("WCFError")> _WCFError
        <Description("Alive")> _Alive
        <Description("FileLog")> _FileLog
        <Description("SMS")> _SMS
        <Description("PUSH")> _PUSH
    End Enum


    ''' <summary>
    ''' m_getFullText and m_getFullTextForEmail only hold the last built strings; nothing reads them
    ''' except the getters that have just written them.
    ''' </summary>
    Private m_ID As Long
    Private m_getFullText As String
    Private m_getFullTextForEmail As String
    Private m_sName As String = ""
    Private m_Typ As MeldungTyp
    Private m_Ziel As String = ""
    Private m_Text1 As String = ""
    Private m_Text2 As String = ""
    Private m_Text3 As String = ""
    Private m_Text4 As String = ""
    Private m_Text5 As String = ""
    Private m_istOnline As Long
End Class
