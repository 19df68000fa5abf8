' Stores one mail server configuration (name, server, user, password, SSL flag and port) for data
' binding and DevOps change tracking. Setters raise PropertyChanged with their explicit property
' name. The identifier used for tracking is sName, which SetIdentifier overwrites from the first
' array element.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports OneOf
Imports OneOf.Types

Public Class clsMail
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsMail)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName would fill in the calling property's name automatically, but every setter
    ''' here passes the name explicitly, which gives the same string.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional info As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsMail).GetIdentifier
        Return Me.sName
    End Function

    ''' <summary>
    ''' Nothing or an empty array changes nothing, and only element 0 is used. Unlike the macro
    ''' template's SetIdentifier, no other data is rebuilt after the rename.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsMail).SetIdentifier
        'Hinweis:
        'identifierValues sollte den Wert entsprechend der Implementierung von GetIdentifier() haben --> identifierValues(0) = m_sName
        If (identifierValues Is Nothing OrElse identifierValues.Length = 0) Then
            Exit Sub
        End If
        Me.sName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsMail) As OneOf(Of [True], UnequalPropertyValueInfo) _
        Implements IDevOpsChangeable(Of clsMail).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsMail)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsMail).GetDevOpsSaveType
        Return DevOpsSaveType.Mail
    End Function

    ''' <summary>
    ''' ID raises no PropertyChanged. ID and sName are the only properties here without a
    ''' ShallowEqualProperty attribute.
    ''' </summary>
    Public Property ID As Long
        Set(ByVal value As Long)
            m_ID = value
        End Set
        Get
            Return m_ID
        End Get
    End Property

    Public Property sName As String
        Set(ByVal value As String)
            m_sName = value
            Me.NotifyPropertyChanged("sName")
        End Set
        Get
            Return m_sName
        End Get
    End Property

    <ShallowEqualProperty(True)>
    Public Property Server As String
        Set(ByVal value As String)
            m_Server = value
            Me.NotifyPropertyChanged("Server")
        End Set
        Get
            Return m_Server
        End Get
    End Property

    <ShallowEqualProperty(True)>
    Public Property Username As String
        Set(ByVal value As String)
            m_Username = value
            Me.NotifyPropertyChanged("Username")
        End Set
        Get
            Return m_Username
        End Get
    End Property

    <ShallowEqualProperty(True)>
    Public Property Passwort As String
        Set(ByVal value As String)
            m_Passwort = value
            Me.NotifyPropertyChanged("Passwort")
        End Set
        Get
            Return m_Passwort
        End Get
    End Property

    ''' <summary>
    ''' This is only a flag stored next to Passwort; this class never reads it and never changes
    ''' Passwort itself.
    ''' </summary>
    <ShallowEqualProperty(True)>
    Public Property PwIsCrypted As Boolean
        Set(ByVal value As Boolean)
            _PwIsCrypted = value
            Me.NotifyPropertyChanged("PwIsCrypted")
        End Set
        Get
            Return _PwIsCrypted
        End Get
    End Property

    <ShallowEqualProperty(True)>
    Public Property SSL As Boolean
        Set(ByVal value As Boolean)
            m_SSL = value
            Me.NotifyPropertyChanged("SSL")
        End Set
        Get
            Return m_SSL
        End Get
    End Property
    <ShallowEqualProperty(True)>
    Public Property Port As Integer
        Set(ByVal value As Integer)
            m_Port = value
            Me.NotifyPropertyChanged("Port")
        End Set
        Get
            Return m_Port
        End Get
    End Property

    ''' <summary>
    ''' Only PwIsCrypted has an initializer. Strings therefore start as Nothing, SSL as False and
    ''' Port as 0 until they are assigned.
    ''' </summary>
    Private m_ID As Long
    Private m_sName As String
    Private m_Server As String
    Private m_Username As String
    Private m_Passwort As String
    Private _PwIsCrypted As Boolean = False
    Private m_SSL As Boolean
    Private m_Port As Integer
End Class
