' Configuration for one HTTP CGI source: its address, CGI name, interval, credentials and whether
' the XNET variant applies. Each instance also carries runtime-only members marked XmlIgnore: a
' BackgroundWorker, one HttpClient, a cancel flag and a counter. These are not written to XML and
' are created fresh whenever an instance is constructed, including on load. Setting cgi recomputes
' doXNETcgi, so the order in which the two are assigned decides the result. Identity for saving is
' the numeric ID, and change detection is delegated to ShallowCompareHelper.
Option Explicit On
Option Strict On
Option Infer On


Public Class clsConfigCMICGINET
    Implements IDevOpsChangeable(Of clsConfigCMICGINET)

    ''' <summary>
    ''' The worker, client and cancel flag belong to the running instance. The HttpClient is
    ''' ReadOnly, so it is tied to this object for its whole life.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public CGI_Read_BackGroundWorker As New System.ComponentModel.BackgroundWorker
    <Xml.Serialization.XmlIgnore>
    Public ReadOnly myHTTPclient As New System.Net.Http.HttpClient
    <Xml.Serialization.XmlIgnore>
    Public ShallCancel As Boolean = False
    Private _ID As Integer
    Private _interval As Integer
    Private _counter As Integer
    Private _bez As String
    Private _ip As String
    Private _cgi As String
    Private _doXNETcgi As Integer

    Private _username As String
    Private _pass As String
    ''' <summary>
    ''' ID has no ShallowEqualProperty attribute, unlike the settings below, and serves as the
    ''' identifier instead.
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return Me._ID
        End Get
        Set(ByVal Value As Integer)
            Me._ID = Value
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property interval() As Integer
        Get
            Return Me._interval
        End Get
        Set(ByVal Value As Integer)
            Me._interval = Value
        End Set
    End Property

    ''' <summary>
    ''' läuft der timer?
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property counter() As Integer
        Get
            Return Me._counter
        End Get
        Set(ByVal Value As Integer)
            Me._counter = Value
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property bez() As String
        Get
            Return Me._bez
        End Get
        Set(ByVal Value As String)
            Me._bez = Value
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property ip() As String
        Get
            Return Me._ip
        End Get
        Set(ByVal Value As String)
            Me._ip = Value

        End Set

    End Property

    <ShallowEqualProperty>
    Public Property cgi() As String
        Get
            Return Me._cgi
        End Get
        Set(ByVal Value As String)
            Me._cgi = Value
            ' Only the exact text "xnet_simon.cgi" gives 1, and every other value, Nothing
            ' included, gives 0.
            If Me._cgi = "xnet_simon.cgi" Then
                Me._doXNETcgi = 1
            Else
                Me._doXNETcgi = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Can also be set directly. Whichever of cgi and doXNETcgi is assigned last decides the stored
    ''' value, because a later cgi assignment overwrites an earlier direct one.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property doXNETcgi() As Integer
        ' if the cgi = xnet_simon.cgi then 1 else 0
        ' makes live easier
        Get
            doXNETcgi = _doXNETcgi
        End Get
        Set(ByVal Value As Integer)
            _doXNETcgi = Value
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property username() As String
        Get
            Return Me._username
        End Get
        Set(ByVal Value As String)
            Me._username = Value
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property pass() As String
        Get
            Return Me._pass
        End Get
        Set(ByVal Value As String)
            Me._pass = Value

        End Set
    End Property

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsConfigCMICGINET).GetIdentifier
        Return ID.ToString
    End Function

    ''' <summary>
    ''' The ID is never changed through this interface.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsConfigCMICGINET).SetIdentifier

    End Sub

    ''' <summary>
    ''' Returns True when the helper finds no difference, otherwise an UnequalPropertyValueInfo
    ''' describing the mismatch.
    ''' </summary>
    Public Function ShallowEquals(other As clsConfigCMICGINET) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigCMICGINET).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsConfigCMICGINET).GetDevOpsSaveType
        Return DevOpsSaveType.CMICGINet
    End Function
End Class
