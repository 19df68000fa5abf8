' Describes one input filter as a bindable object that links a source Simon and a source sName to
' a target sName. Its setters raise PropertyChanged. Its IDevOpsChangeable members identify it by
' its numeric ID and compare it through ShallowCompareHelper, with ShallowEqualProperty on the
' three name properties. It is filed under DevOpsSaveType.FilterIN.
Imports System.ComponentModel
Imports OneOf

Public Class clsFilterIN
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsFilterIN)

    Public Sub New()

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' The identifier is the ID as text, so ID 42 gives "42", and a new filter whose ID is still 0
    ''' gives "0".
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Me.ID.ToString
    End Function

    ''' <summary>
    ''' The body is empty, so calls leave every property unchanged; the identifier changes only when
    ''' ID is set.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function ShallowEquals(other As clsFilterIN) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsFilterIN).ShallowEquals
        Dim propEqualsResult = ShallowCompareHelper.AreShallowEqual(Me, other)
        Return propEqualsResult
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.FilterIN
    End Function

    ''' <summary>
    ''' ID carries no ShallowEqualProperty, even though GetIdentifier is built from it.
    ''' </summary>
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
    <ShallowEqualProperty()>
    Public Property sourceSimon As String
        Get
            Return m_sourceSimon
        End Get
        Set(value As String)
            m_sourceSimon = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_sourceSimon As String
    <ShallowEqualProperty()>
    Public Property sourceSName As String
        Get
            Return m_sourceSName
        End Get
        Set(value As String)
            m_sourceSName = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_sourceSName As String
    <ShallowEqualProperty()>
    Public Property zielSName As String
        Get
            Return m_zielSName
        End Get
        Set(value As String)
            m_zielSName = value
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Private m_zielSName As String
End Class
