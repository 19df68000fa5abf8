' Describes one export of data over a time span as a bindable object: each setter stores its value
' and raises PropertyChanged. Its IDevOpsChangeable members identify the export by sName, compare
' it with another export through ShallowCompareHelper, and file it under DevOpsSaveType.Exports.
' The bounds von and bis, the path, the filename, the template and the file type are all held as
' text. Nothing in this class parses or checks them. TargetDataKonfigs holds the
' clsExportDataKonfigs entries attached to the export.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports OneOf

Public Class clsExport
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsExport)


    'exports sind immer von - bis, d.h. es wird immer ein Zeitraum verarbeitet
    'exports können über die paras der Simons gestartet werden 
    'oder über einen Job mit timetrigger
    'es können z.B. per timetrigger Jobs erstellt werden die für folgende tages-,wochen-, monats- jahresgrenzen exporte auslösen


    'Exporte müssen auch über die DBase erstellt und verwaltet werden können, alle bearbeitungsmöglichkeiten wie beim Simon!
    'Liste der auszugebenden Dataggonfigs erstellen über Suche in den Editorphrasen

    'PARAs:
    'Export.TypeExport;Kennung;Startdatum;Enddatum
    '(f)->T[TypeExport]->K[Kennung]->S[Startdatum]->E[Enddatum]
    'WENN die Parameter einzeln bis  angegeben werden müssen, z.B: von['01.01.2021 08:30:00']bis['07.01.2021 11:55:45']
    'analog: Vorlage[filenname]
    'optional: bis[-1] von[-1]!
    'analog: pfad['']


    Public Sub New()

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Setters call this without a name, so listeners receive a Nothing property name and must
    ''' refresh every property of the export.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Property ID As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_ID As Long
    ''' <summary>
    ''' DateiTyp, Typ, Vorlage, von, bis, singleFile, pfad and filename carry ShallowEqualProperty.
    ''' ID, sName and TargetDataKonfigs do not.
    ''' </summary>
    <ShallowEqualProperty()>
    Public Property DateiTyp As String
        Get
            Return m_DateiTyp
        End Get
        Set(value As String)
            m_DateiTyp = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_DateiTyp As String = ""
    ''' <summary>
    ''' Until Typ is set, it holds the enumExportTyp member whose value is 0.
    ''' </summary>
    <ShallowEqualProperty()>
    Public Property Typ As enumExportTyp
        Get
            Return m_Typ
        End Get
        Set(value As enumExportTyp)
            m_Typ = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_Typ As enumExportTyp
    <ShallowEqualProperty()>
    Public Property Vorlage As String
        Get
            Return m_Vorlage
        End Get
        Set(value As String)
            m_Vorlage = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_Vorlage As String

    ''' <summary>
    ''' This is a public field rather than a property, so it raises no PropertyChanged and carries
    ''' no ShallowEqualProperty mark. Adding or removing entries fires only the collection's
    ''' CollectionChanged event.
    ''' </summary>
    Public TargetDataKonfigs As New ObservableCollection(Of clsExportDataKonfigs)

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Me.sName
    End Function

    ''' <summary>
    ''' Only the first value becomes sName. A Nothing or empty array keeps the current name, which
    ''' starts out empty.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues IsNot Nothing AndAlso identifierValues.Length > 0 Then
            Me.sName = identifierValues(0)
        End If
    End Sub

    Public Function ShallowEquals(other As clsExport) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsExport).ShallowEquals
        Dim propEqualsResult = ShallowCompareHelper.AreShallowEqual(Me, other)
        Return propEqualsResult
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.Exports
    End Function

    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_sName As String = ""
    ''' <summary>
    ''' The bounds are plain text with an empty default. This class neither parses them nor checks
    ''' that von lies before bis.
    ''' </summary>
    <ShallowEqualProperty()>
    Public Property von As String
        Get
            Return m_von
        End Get
        Set(value As String)
            m_von = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_von As String = ""
    <ShallowEqualProperty()>
    Public Property bis As String
        Get
            Return m_bis
        End Get
        Set(value As String)
            m_bis = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_bis As String = ""
    ''' <summary>
    ''' Stored as a Long with a default of 0; this class gives its values no meaning.
    ''' </summary>
    <ShallowEqualProperty()>
    Public Property singleFile As Long
        Get
            Return m_singleFile
        End Get
        Set(value As Long)
            m_singleFile = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_singleFile As Long
    <ShallowEqualProperty()>
    Public Property pfad As String
        Get
            Return m_pfad
        End Get
        Set(value As String)
            m_pfad = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_pfad As String = ""
    <ShallowEqualProperty()>
    Public Property filename As String
        Get
            Return m_filename
        End Get
        Set(value As String)
            m_filename = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_filename As String = ""
End Class
