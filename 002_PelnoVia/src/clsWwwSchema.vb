' Holds one entry that the DevOps change machinery saves under DevOpsSaveType.HTML, with sName as
' its identifier. ShallowEquals delegates to ShallowCompareHelper. Every property setter raises
' PropertyChanged with no property name, which WPF bindings read as all properties changed.
Imports System.ComponentModel

Public Class clsWWWSchema
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsWWWSchema)

#Region "Notify Changes"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    ''' <summary>
    ''' Only the first value is used, and a null or empty array leaves sName unchanged. Renaming
    ''' here changes what GetIdentifier returns and raises PropertyChanged.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        sName = identifierValues(0)
    End Sub

    ''' <summary>
    ''' Returns OneOf True when the helper finds the two objects shallow-equal, otherwise an
    ''' UnequalPropertyValueInfo, so callers can match on either case.
    ''' </summary>
    Public Function ShallowEquals(other As clsWWWSchema) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsWWWSchema).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsWWWSchema)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.HTML
    End Function

    Private m_ID As Long
    Public Property ID As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_sName As String
    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_bHTML As String
    <ShallowEqualProperty(True, True)>
    Public Property bHTML As String
        Get
            Return m_bHTML
        End Get
        Set(value As String)
            m_bHTML = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_bez As String
    <ShallowEqualProperty(True, False)>
    Public Property bez As String
        Get
            Return m_bez
        End Get
        Set(value As String)
            m_bez = value
            NotifyPropertyChanged()
        End Set
    End Property
End Class
