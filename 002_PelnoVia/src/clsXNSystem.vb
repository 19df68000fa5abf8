' Holds one BEZ-keyed entry with text and numeric values and an IsCrypted flag, for the DevOps
' change machinery. BEZ is both its identifier and what picks its save type, so SetIdentifier can
' move an entry to another save type. Every setter raises PropertyChanged with no property name.
Imports System.ComponentModel

Public Class clsXNSystem
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsXNSystem)

#Region "Notify Changes"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region


    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return BEZ
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' Takes only the first value; null or empty input is ignored.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        BEZ = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsXNSystem) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsXNSystem).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsXNSystem)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        ' Blank or Nothing BEZ gives XNSystem. "MacroCode" or "MACROCODE" gives CommonMacroCode,
        ' since the test ignores case. " macrocode" with a leading space does not match and gives
        ' XNSystem.
        If String.IsNullOrWhiteSpace(BEZ) Then Return DevOpsSaveType.XNSystem

        If String.Equals(BEZ, "macrocode", StringComparison.InvariantCultureIgnoreCase) Then Return DevOpsSaveType.CommonMacroCode

        Return DevOpsSaveType.XNSystem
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

    ''' <summary>
    ''' Starts as an empty string, so a new instance has a blank identifier and the XNSystem save
    ''' type.
    ''' </summary>
    Private m_BEZ As String = ""
    Public Property BEZ As String
        Get
            Return m_BEZ
        End Get
        Set(value As String)
            m_BEZ = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_WERTTEXT As String = ""
    <ShallowEqualProperty(True, True)>
    Public Property WERTTEXT As String
        Get
            Return m_WERTTEXT
        End Get
        Set(value As String)
            m_WERTTEXT = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_WERTNR As Long
    Public Property WERTNR As Long
        Get
            Return m_WERTNR
        End Get
        Set(value As Long)
            m_WERTNR = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' A plain flag: setting it raises PropertyChanged but leaves WERTTEXT as it is.
    ''' </summary>
    Private _IsCrypted As Boolean = False
    Public Property IsCrypted As Boolean
        Get
            Return _IsCrypted
        End Get
        Set(value As Boolean)
            _IsCrypted = value
            NotifyPropertyChanged()
        End Set
    End Property

End Class
