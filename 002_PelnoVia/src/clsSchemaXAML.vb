' Holds a named XAML schema as text plus a display label, and serves the change-notification,
' save-state and DevOps comparison interfaces. sName is the identifier: SetIdentifier renames it
' and moves bez along only while bez still equals the old name. Setting bXAML clears the cached
' myObjectBAML so that a user can rebuild it from the new text. The cache fields and the isStatic
' and HasUnsavedChanges flags are left out of JSON and XML serialization.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class clsSchemaXAML
    Implements INotifyPropertyChanged
    Implements ISavable
    Implements IDevOpsChangeable(Of clsSchemaXAML)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' When called without an argument, info stays Nothing, and a null property name in
    ''' PropertyChangedEventArgs tells binding listeners that all properties changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsSchemaXAML).GetIdentifier
        Return Me.sName
    End Function

    ''' <summary>
    ''' Only the first value is used, and null or empty input changes nothing. Example: with sName
    ''' "A" and bez "A", SetIdentifier("B") sets both to "B". With bez "Label", only sName changes.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsSchemaXAML).SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub

        Dim newSName = identifierValues(0)

        Dim oldSName = Me.sName
        Me.sName = newSName

        If String.Equals(Me.bez, oldSName) Then
            Me.bez = Me.sName
        End If

    End Sub

#Disable Warning IDE1006

    Private m_sName As String
    ''' <summary>Schema Name</summary>
    Public Property sName() As String
        Get
            Return m_sName
        End Get
        Set(ByVal value As String)
            m_sName = value
            Me.NotifyPropertyChanged()
        End Set
    End Property


    Private m_bXAML As String = ""
    ''' <summary>XAML</summary>
    <ShallowEqualProperty(True, True)>
    Public Property bXAML() As String
        Get
            Return m_bXAML
        End Get
        Set(ByVal value As String)
            m_bXAML = value
            ' Drops the object built from the previous text so that it does not outlive the XAML
            ' it came from.
            myObjectBAML = Nothing
            Me.NotifyPropertyChanged()
        End Set
    End Property

    Private m_bez As String = ""
    ''' <summary>Bezeichnung</summary>
    <ShallowEqualProperty(True, False)>
    Public Property bez() As String
        Get
            Return m_bez
        End Get
        Set(ByVal value As String)
            m_bez = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
#Enable Warning IDE1006

    <JsonIgnore>
    <XmlIgnore>
    Public myObjectBAML As Object

    <JsonIgnore>
    <XmlIgnore>
    Public myCachedXAML As String

    Private _isStatic As Integer
    <JsonIgnore>
    <XmlIgnore>
    Public Property isStatic() As Integer
        Get
            Return _isStatic
        End Get
        Set(ByVal value As Integer)
            _isStatic = value
        End Set
    End Property

    Private _HasUnsavedChanges As Boolean
    <JsonIgnore>
    <XmlIgnore>
    Public Property HasUnsavedChanges() As Boolean Implements ISavable.HasUnsavedChanges
        Get
            Return _HasUnsavedChanges
        End Get
        Set(ByVal value As Boolean)
            _HasUnsavedChanges = value
            ' The property name is passed explicitly here, unlike the other setters, which raise
            ' the event with a null name.
            Me.NotifyPropertyChanged("HasUnsavedChanges")
        End Set
    End Property

    ''' <summary>
    ''' The result comes from ShallowCompareHelper as either True or an UnequalPropertyValueInfo.
    ''' </summary>
    Public Function ShallowEquals(other As clsSchemaXAML) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsSchemaXAML).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsSchemaXAML)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsSchemaXAML).GetDevOpsSaveType
        Return DevOpsSaveType.XAML
    End Function
End Class
