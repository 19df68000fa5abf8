' Describes one stored image. The image file sits at a relative path under the common application
' data folder, while the decoded image and its dimensions live only at runtime and are not
' serialized. Its identifier is Orgname, and only Bez is marked for shallow comparison.
' HasUnsavedChanges comes from ISavable and raises PropertyChanged like the display properties.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports OneOf

Public Class clsBilder
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsBilder)
    Implements ISavable

    Public Const myProgramDataSubDir = "SIMON"

    Private m_LoadedImage As Object
    <XmlIgnore>
    Public Property LoadedImage() As Object
        Get
            Return m_LoadedImage
        End Get
        Set(ByVal Value As Object)
            m_LoadedImage = Value
            NotifyPropertyChanged("LoadedImage")
        End Set
    End Property

    Private m_Dimensions As String
    <XmlIgnore>
    Public Property Dimensions() As String
        Get
            Return m_Dimensions
        End Get
        Set(ByVal Value As String)
            m_Dimensions = Value
            NotifyPropertyChanged("Dimensions")
        End Set
    End Property


    Private m_ID As Long
    Public Property ID() As Long
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Long)
            m_ID = Value
        End Set
    End Property


    Private m_pfad As String = ""
    Public Property pfad() As String
        Get
            Return m_pfad
        End Get
        Set(ByVal Value As String)
            m_pfad = Value
        End Set
    End Property

    Public ReadOnly Property realpfad() As String
        Get
            ' VB string literals have no escape sequences, so each "\\" inserts two backslashes.
            ' If CommonApplicationData is "C:\ProgramData" and pfad is "img\a.png", the result is
            ' "C:\ProgramData\\SIMON\\img\a.png". An empty pfad leaves the path ending in the
            ' separators after SIMON.
            Dim tmp As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\\" & myProgramDataSubDir & "\\" & m_pfad

            Return tmp
        End Get
    End Property

    Public ReadOnly Property dateiname() As String
        Get
            ' Only the last part of pfad is returned. "img\a.png" gives "a.png", and an empty pfad
            ' gives empty text.
            dateiname = Path.GetFileName(m_pfad)
        End Get
    End Property

    Private m_Orgname As String
    Public Property Orgname() As String
        Get
            Return m_Orgname
        End Get
        Set(ByVal Value As String)
            m_Orgname = Value
        End Set
    End Property

    Private m_Bez As String
    <ShallowEqualProperty(True)>
    Public Property Bez() As String
        Get
            Return m_Bez
        End Get
        Set(ByVal Value As String)
            m_Bez = Value
            NotifyPropertyChanged("Bez")
        End Set
    End Property

    Private m_Binary() As Byte
    Public Property Binary() As Byte()
        Get
            Return m_Binary
        End Get
        Set(ByVal Value As Byte())
            m_Binary = Value
        End Set
    End Property

    Private m_istOnline As Long
    Public Property istOnline() As Long
        Get
            Return m_istOnline
        End Get
        Set(ByVal Value As Long)
            m_istOnline = Value
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsBilder).GetIdentifier
        ' Interpolation turns a Nothing Orgname into empty text, not Nothing.
        Return $"{Orgname}"
    End Function

    ''' <summary>
    ''' Does nothing: Orgname is only changed through its own property.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsBilder).SetIdentifier
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsBilder).GetDevOpsSaveType
        Return DevOpsSaveType.Images
    End Function

    Public Function ShallowEquals(other As clsBilder) As OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsBilder).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Private _HasUnsavedChanges As Boolean
    ''' <summary>
    ''' Excluded from XML, so a freshly loaded object reads False until it is set.
    ''' </summary>
    <XmlIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges
        Get
            Return _HasUnsavedChanges
        End Get
        Set(ByVal Value As Boolean)
            _HasUnsavedChanges = Value
            NotifyPropertyChanged("HasUnsavedChanges")
        End Set
    End Property

End Class
