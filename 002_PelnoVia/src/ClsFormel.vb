' Holds one formula record as a bindable object: its setters store the value and raise
' PropertyChanged so bound views refresh. Its IDevOpsChangeable members identify it by sName,
' compare it with another formula through ShallowCompareHelper, and file it under
' DevOpsSaveType.Formulas. The members marked XmlIgnore hold runtime state: the error list, the
' error colour, the temporary result, the unsaved flag and the assembly type. XmlSerializer
' therefore writes only ID, sName, bez, formel, istOnline and IstAktiv.
Imports System.ComponentModel
Imports OneOf

Public Class clsFormel
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsFormel)
    Implements ISavable

    Public Sub New()

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The setters here call this without an argument, so the event carries a Nothing property
    ''' name. WPF binding reads a Nothing name as every property of this object having changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Me.sName
    End Function

    ''' <summary>
    ''' Only the first value becomes the new sName, and any extra values are ignored, so
    ''' SetIdentifier("A", "B") sets sName to "A". A Nothing or empty array leaves sName unchanged.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues IsNot Nothing AndAlso identifierValues.Length > 0 Then
            Me.sName = identifierValues(0)
        End If
    End Sub

    ''' <summary>
    ''' Returns either True or an UnequalPropertyValueInfo from
    ''' ShallowCompareHelper.AreShallowEqual. Of the properties here, only bez, formel and IstAktiv
    ''' carry ShallowEqualProperty, and only formel's attribute sets includeValue:=True.
    ''' </summary>
    Public Function ShallowEquals(other As clsFormel) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsFormel).ShallowEquals
        Dim propEqualsResult = ShallowCompareHelper.AreShallowEqual(Me, other)
        Return propEqualsResult
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.Formulas
    End Function

    <Xml.Serialization.XmlIgnore>
    Public CalcAssembly As Type

    ''' <summary>
    ''' Replacing the whole collection raises PropertyChanged. Adding or removing entries fires only
    ''' the collection's own CollectionChanged event.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property Fehler As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return m_Fehler
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of String))
            m_Fehler = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_Fehler As New System.Collections.ObjectModel.ObservableCollection(Of String)

    <Xml.Serialization.XmlIgnore>
    Public Property FehlerFarbe As String
        Get
            Return m_FehlerFarbe
        End Get
        Set(value As String)
            m_FehlerFarbe = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_FehlerFarbe As String = "0"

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
    <Xml.Serialization.XmlIgnore>
    Public Property TempErg As String
        Get
            Return m_TempErg
        End Get
        Set(value As String)
            m_TempErg = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_TempErg As String
    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_sName As String
    <ShallowEqualProperty()>
    Public Property bez As String
        Get
            Return m_bez
        End Get
        Set(value As String)
            m_bez = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_bez As String
    <ShallowEqualProperty(includeValue:=True)>
    Public Property formel As String
        Get
            Return m_formel
        End Get
        Set(value As String)
            m_formel = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_formel As String
    ''' <summary>
    ''' Assigning istOnline raises no PropertyChanged, unlike the other setters in this class.
    ''' </summary>
    Public Property istOnline As Long
        Get
            Return m_istOnline
        End Get
        Set(value As Long)
            m_istOnline = value
        End Set
    End Property
    Private m_istOnline As Long
    <ShallowEqualProperty()>
    Public Property IstAktiv As Long
        Get
            Return m_IstAktiv
        End Get
        Set(value As Long)
            m_IstAktiv = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_IstAktiv As Long

    ''' <summary>
    ''' Setting the flag raises PropertyChanged even when the value does not change. Nothing in this
    ''' class sets the flag, so its owner decides when edits count as unsaved.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges
        Get
            Return _HasUnsavedChanges
        End Get
        Set(value As Boolean)
            _HasUnsavedChanges = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private _HasUnsavedChanges As Boolean


    <Xml.Serialization.XmlIgnore>
    Public UsedDKColl As New System.Collections.ObjectModel.ObservableCollection(Of String)
End Class
