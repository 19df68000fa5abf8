' Represents an application user with a login name, password hash, schema and per-area rights, for
' binding and for the DevOps change machinery. Passwords enter through SetPassword. The text
' overload calls CryptPasswort, which draws a fresh salt into HashSalt and hashes with
' HashIterations. It then stores the bytes in PasswortHash and a space-joined text form in the
' Passwort field. HashSalt, HashIterations and PasswortHash belong together: a hash can only be
' reproduced with the salt and count saved beside it.
Imports System.ComponentModel
Imports SiMon_Logging

Public Class clsUser
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsUser), ISavable

    ''' <summary>
    ''' Values follow declaration order, User 0, Konfig 1, Admin 2; the Description texts are their
    ''' display names.
    ''' </summary>
    Public Enum UserTyp
        <System.ComponentModel.Description("User")> _User
        <System.ComponentModel.Description("Konfigurator")> _Konfig
        <System.ComponentModel.Description("Administrator")> _Admin
    End Enum


    ''' <summary>
    ''' These are shared and writable, so a change affects every later call. BasicHashLength is the
    ''' hash size SetPassword(String) asks for, and BasicSaltLength sizes both the initial salt and
    ''' each new one.
    ''' </summary>
    Public Shared BasicHashLength As Integer = 50
    Public Shared BasicSaltLength As Integer = 100
    ''' <summary>
    ''' Each instance copies this into HashIterations when it is created, so changing it later
    ''' leaves existing users unchanged. Stored users keep the count saved with their hash.
    ''' 1,300,000 rounds of PBKDF2 with HMAC-SHA1 make each guess at a stored hash costly.
    ''' </summary>
    Public Shared BasicIterations As Integer = 1300000


#Region "Notify Changes"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The setters pass no name, so listeners get a null PropertyName, which WPF bindings treat as
    ''' all properties changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Benutzername
    End Function

    ''' <summary>
    ''' Only the first value is used; null or empty input leaves Benutzername unchanged.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        Benutzername = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsUser) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsUser).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsUser)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.Users
    End Function

    Public Property ID As Long

    Private m_Benutzername As String = ""
    Public Property Benutzername As String
        Get
            Return m_Benutzername
        End Get
        Set(value As String)
            m_Benutzername = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_Passwort As String = ""
    <ShallowEqualProperty(False, False)>
    Public Property Passwort As String
        Get
            Return m_Passwort
        End Get
        Set(value As String)
            m_Passwort = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property istOnline As Long

    Private m_startupSchema As String = ""
    <ShallowEqualProperty(True, False)>
    Public Property startupSchema As String
        Get
            Return m_startupSchema
        End Get
        Set(value As String)
            m_startupSchema = value
            NotifyPropertyChanged()
        End Set
    End Property

    <ShallowEqualProperty(True, False)>
    Public Property rightConfigView As clsUser.UserTyp
    <ShallowEqualProperty(True, False)>
    Public Property rightUserView As Integer
    <ShallowEqualProperty(True, False)>
    Public Property rightRegelView As Integer
    <ShallowEqualProperty(True, False)>
    Public Property rightXAMLView As Integer
    <ShallowEqualProperty(True, False)>
    Public Property rightDKView As Integer
    <ShallowEqualProperty(True, False)>
    Public Property rightCalcView As Integer

    Private m_UserXamlTag As String = ""
    <ShallowEqualProperty(True, False)>
    Public Property UserXamlTag As String
        Get
            Return m_UserXamlTag
        End Get
        Set(value As String)
            m_UserXamlTag = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Each new instance gets its own salt here, and CryptPasswort replaces it on every call.
    ''' </summary>
    Public Property HashSalt As Byte() = SiMonUserCrypt.GenerateSalt(BasicSaltLength)
    Public Property HashIterations As Integer = BasicIterations
    Public Property PasswortHash As Byte()
    ''' <summary>
    ''' Unlike the other setters, this one names itself in the event.
    ''' </summary>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges
        Get
            Return _hasUnsavedChanges_
        End Get
        Set(value As Boolean)
            _hasUnsavedChanges_ = value
            NotifyPropertyChanged(NameOf(HasUnsavedChanges))
        End Set
    End Property

    Private _hasUnsavedChanges_ As Boolean

    Public Function CryptPasswort(input As String, ByRef output() As Byte, HashLength As Integer) As Boolean
        Try
            output = System.Text.Encoding.UTF8.GetBytes(input)

            ' Because this draws a new salt on every call, the method cannot re-create an existing
            ' hash to check a candidate password; that needs the stored HashSalt and
            ' HashIterations.
            Me.HashSalt = SiMonUserCrypt.GenerateSalt(clsUser.BasicSaltLength)

            output = SiMonUserCrypt.GenerateHash(output, HashSalt, HashIterations, HashLength)

        Catch ex As Exception
            LogError(ex, True)
            Return False
        End Try
        Return True
    End Function

    Public Sub SetPassword(input As String)
        Try
            Dim CryptVersion As Byte() = Nothing

            ' PasswortHash and its text form change only when hashing succeeded; a failure is
            ' already logged inside CryptPasswort.
            If Me.CryptPasswort(input, CryptVersion, clsUser.BasicHashLength) Then
                PasswortHash = CryptVersion
                ' Writes the field rather than the property, so no PropertyChanged is raised for
                ' Passwort.
                m_Passwort = String.Join(" ", PasswortHash)
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    Public Sub SetPassword(input() As Byte)
        Try
            ' Stores the given bytes without hashing and leaves HashSalt untouched, so they must
            ' be a hash made with the current HashSalt and HashIterations.
            PasswortHash = input
            m_Passwort = String.Join(" ", PasswortHash)

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    Public Sub New()
    End Sub

End Class
