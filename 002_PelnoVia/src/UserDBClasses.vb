Option Explicit On

Imports System.IO
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Security
Imports System.Text
Imports Newtonsoft.Json

#Region "Profiles"

''' <summary>
''' Class container for a user profile
''' </summary>
''' <remarks></remarks>
<JsonObject>
Public Class clsUserProfile
    Inherits CommunityToolkit.Mvvm.ComponentModel.ObservableObject
    Implements IEquatable(Of clsUserProfile)


    Private _ID As Integer
    ''' <summary>
    ''' ID value for identification of bag file entry
    ''' </summary>
    ''' <remarks></remarks>
    <SQLite.PrimaryKey, SQLite.AutoIncrement>
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            ' No change notification here, unlike the other properties. SQLite-net fills this key
            ' in on insert because of AutoIncrement.
            _ID = value
        End Set
    End Property

    ''' <summary>
    ''' String for profile group name
    ''' </summary>
    ''' <remarks></remarks>
    <JsonProperty()>
    Public Property ProfileGroup As String
        Get
            Return _ProfileGroup
        End Get
        Set(value As String)
            SetProperty(_ProfileGroup, value)
        End Set
    End Property

    ''' <summary>
    ''' String with the user's login name
    ''' </summary>
    ''' <remarks>Logins must be unique within a profile group!</remarks>
    <JsonProperty()>
    Public Property LoginName As String
        Get
            Return _LoginName
        End Get
        Set(value As String)
            SetProperty(_LoginName, value)
        End Set
    End Property

    ''' <summary>
    ''' Display name of the profile
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>If left empty, a default text will be generated from HostIdentifier and LoginName</remarks>
    <JsonProperty()>
    Public Property DisplayName As String
        Get
            Return _DisplayName
        End Get
        Set(value As String)
            SetProperty(_DisplayName, value)
        End Set
    End Property

    ''' <summary>
    ''' String with the hostname or IP address of the SiMon-Router
    ''' </summary>
    ''' <remarks></remarks>
    <JsonProperty()>
    Public Property HostIdentifier As String
        Get
            Return _HostIdentifier
        End Get
        Set(value As String)
            SetProperty(_HostIdentifier, value)
        End Set
    End Property

    Private _ForceRouterConnection As Boolean

    ''' <summary>
    ''' Flag if the client should bypass accesing the DB to use a router connection instead for all metadata
    ''' </summary>
    ''' <remarks>Only available if the application is not operating as a SiMon router</remarks>
    <JsonProperty()>
    Public Property ForceRouterConnection As Boolean
        Get
            Return _ForceRouterConnection
        End Get
        Set(value As Boolean)
            SetProperty(_ForceRouterConnection, value)
        End Set
    End Property

    Private _UseQuickSave As Boolean

    ''' <summary>
    ''' Flag to identify the use of quick save functions with the current profile
    ''' </summary>
    ''' <remarks>One of the user settings; will dictate if real time file access (slower) is
    ''' preferred over save-on-application-close (faster overall)</remarks>
    <JsonProperty()>
    Public Property UseQuickSave As Boolean
        Get
            Return _UseQuickSave
        End Get
        Set(value As Boolean)
            SetProperty(_UseQuickSave, value)
        End Set
    End Property

    Private _ProfileType As UserProfileType
    ''' <summary>
    ''' Flag if the user is a "local" or a remote user
    ''' </summary>
    ''' <remarks></remarks>
    <JsonProperty()>
    Public Property ProfileType As UserProfileType
        Get
            Return _ProfileType
        End Get
        Set(value As UserProfileType)
            SetProperty(_ProfileType, value)
        End Set
    End Property
    Private _ProfileGroup As String
    Private _LoginName As String
    Private _DisplayName As String
    Private _HostIdentifier As String

    Private _IsFavorited As Boolean

    ''' <summary>
    ''' Marks the Profile as a favorite
    ''' </summary>
    ''' <remarks></remarks>
    <JsonProperty()>
    Public Property IsFavorited As Boolean
        Get
            Return _IsFavorited
        End Get
        Set(value As Boolean)
            SetProperty(_IsFavorited, value)
        End Set
    End Property

    Private _IsStartupProfile As Boolean

    ''' <summary>
    ''' Marks the profile as the de facto autologin for the app
    ''' </summary>
    ''' <remarks></remarks>
    <JsonProperty>
    Public Property IsStartupProfile As Boolean
        Get
            Return _IsStartupProfile
        End Get
        Set(value As Boolean)
            SetProperty(_IsStartupProfile, value)
        End Set
    End Property


    ''' <summary>
    ''' Starts as True so a profile is shown until a filter hides it.
    ''' </summary>
    Private _IsProfileVisible As Boolean = True
    ''' <summary>
    ''' If true, the bag is not currently filtered away from view
    ''' </summary>
    ''' <remarks></remarks>
    <JsonIgnore>
    <JsonProperty()>
    Public Property IsProfileVisible As Boolean
        Get
            Return _IsProfileVisible
        End Get
        Set(value As Boolean)
            SetProperty(_IsProfileVisible, value)
        End Set
    End Property


    ''' <summary>
    ''' String to quickly show a user's profile group
    ''' </summary>
    ''' <value></value>
    ''' <returns>String contianing up to 2 characters of the DisplayName or #</returns>
    ''' <remarks>Generated on the fly and NOT stored in the DB. To be used as a "profile shortcut" in the GUI.</remarks>
    <SQLite.Ignore()>
    <JsonIgnore>
    Public ReadOnly Property ProfileShortcut As String
        Get
            Dim sName As String = DisplayName
            Dim ret As String = ""

            ' Fewer than two characters, or a blank name, gives "#". Otherwise the first two are
            ' uppercased, e.g. "office" gives "OF".
            If String.IsNullOrWhiteSpace(sName) OrElse sName.Length < 2 Then
                ret = "#"
            Else
                ' ToUpper uses the current culture, so the result can differ between locales.
                ret = sName.Substring(0, 2).ToUpper()
            End If
            Return ret
        End Get
    End Property


    ''' <summary>
    ''' Identity rule for profiles: only ProfileType, HostIdentifier and LoginName are compared,
    ''' case-sensitively. ID, DisplayName, ProfileGroup and the flags are ignored. Bag and container
    ''' equality depend on this. other must not be Nothing, because its members are read without a
    ''' check.
    ''' </summary>
    Public Overloads Function Equals(other As clsUserProfile) As Boolean Implements IEquatable(Of clsUserProfile).Equals
        Return ProfileType = other.ProfileType AndAlso
               String.Equals(HostIdentifier, other.HostIdentifier) AndAlso
               String.Equals(LoginName, other.LoginName)
    End Function

    ''' <summary>
    ''' Compares the object's properties in a case-insensitive way
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    ''' <remarks>Used mostly for testing purposes, mostly obsolete</remarks>
    Public Function Equals_Xamarin(other As clsUserProfile) As Boolean
        ' Unlike Equals, this ignores case and also compares DisplayName and ProfileGroup. Two
        ' profiles can be equal here and not under Equals, or the other way round.
        Return ProfileType = other.ProfileType AndAlso
               String.Equals(HostIdentifier, other.HostIdentifier, StringComparison.InvariantCultureIgnoreCase) AndAlso
               String.Equals(LoginName, other.LoginName, StringComparison.InvariantCultureIgnoreCase) AndAlso
               String.Equals(DisplayName, other.DisplayName, StringComparison.InvariantCultureIgnoreCase) AndAlso
               String.Equals(ProfileGroup, other.ProfileGroup, StringComparison.InvariantCultureIgnoreCase)
    End Function

    Public Function GetSimpleHash() As String
        Dim sbuilder As New StringBuilder
        ' Lowercasing gives the same key regardless of case, e.g. Online, "Router1", "Admin" gives
        ' "online|router1|admin" before encoding. HostIdentifier and LoginName must not be Nothing
        ' here, because ToLower is called on them.
        sbuilder.Append(ProfileType.ToString.ToLower).Append("|").Append(HostIdentifier.ToLower).Append("|").Append(LoginName.ToLower)

        Dim tmp As String = sbuilder.ToString


        ' The key is the Base64 text of the UTF-8 bytes of the joined string, so equal keys mean
        ' equal lowercase type, host and login.
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(tmp))
    End Function

    ''' <summary>
    ''' Updates the property values of a <see cref="clsUserProfile"/> object  in place using 
    ''' the values from another <paramref name="other"/>
    ''' </summary>
    ''' <param name="other">A <see cref="clsUserProfile"/> object to be used as the source of 
    ''' the updated property values</param>
    ''' <remarks>Operates like reference-type semantics by changing <c>Me</c>, the calling object 
    ''' in place</remarks>
    Public Sub UpdateProfileData(other As clsUserProfile)
        ' ID is copied as well, so Me afterwards refers to the same database row as other.
        ' UseQuickSave, IsStartupProfile and IsProfileVisible keep their current values.
        Me.ID = other.ID
        Me.ProfileType = other.ProfileType
        Me.HostIdentifier = other.HostIdentifier
        Me.LoginName = other.LoginName
        Me.DisplayName = other.DisplayName
        Me.ProfileGroup = other.ProfileGroup
        Me.IsFavorited = other.IsFavorited
        Me.ForceRouterConnection = other.ForceRouterConnection

        ' ProfileShortcut has no setter and is derived from DisplayName, so its change has to be
        ' announced by hand.
        Me.OnPropertyChanged("ProfileShortcut")
    End Sub

    Public Overrides Function ToString() As String
        ' Remote is True only for the Online type.
        Return $"Profile: {HostIdentifier}, {DisplayName}, {LoginName}, {ProfileGroup}, Remote: {Me._ProfileType = UserProfileType.Online}"
    End Function

    Public Function ToShortString() As String
        Return $"{DisplayName} ({GetEnumDescription(_ProfileType)}), user: {LoginName}"
    End Function
    ''' <summary>
    ''' Creates a new <see cref="clsUserProfile"/> by using a set of parameters that define a basic user profile
    ''' </summary>
    ''' <param name="username">the username to use</param>
    ''' <param name="hostname">the name of the SiMon router to connect to</param>
    ''' <param name="isRemote">flag if the profile is an online (remote) user or a local file-based one</param>
    ''' <param name="displayname">(Optional) display name for the profile</param>
    ''' <param name="groupname">(Optional) default group name for the profile</param>
    ''' <returns>An initialized <see cref="clsUserProfile"/> object</returns>
    ''' <remarks>If no <paramref name="displayname"/> is given, it will be composed from <paramref name="hostname"/> and <paramref name="username"/>.
    ''' </remarks>
    Public Shared Function CreateUser(username As String, hostname As String, isRemote As Boolean,
                               Optional displayname As String = "",
                               Optional groupname As String = "No group",
                               Optional forceRouter As Boolean = False) As clsUserProfile

        If String.IsNullOrWhiteSpace(displayname) Then
            ' Example default: hostname "router1", username "admin", isRemote True gives "router1
            ' (Username: admin, Remote: True)".
            displayname = $"{hostname} (Username: {username}, Remote: {isRemote})"
        End If

        Dim newUser As New clsUserProfile With
            {.DisplayName = displayname,
             .HostIdentifier = hostname,
             .ProfileGroup = groupname,
             .ProfileType = CType(If(isRemote, UserProfileType.Online, UserProfileType.Lokal), UserProfileType),
             .LoginName = username,
             .ForceRouterConnection = forceRouter
            }

        Return newUser
    End Function

    ''' <summary>
    ''' Checks if selection String Is part of a clsuserProfile, case-insensitive
    ''' </summary>
    ''' <param name="filter"></param>
    ''' <returns></returns>
    ''' <remarks>Convenience function to deal with string case issues when searching
    ''' for selection strings in clsUserProfile objects, and to take an appropriate action
    ''' if the search is negative.</remarks>
    Private Function DoesFilterStringApply(ByVal filter As String) As Boolean
        ' An empty or blank filter shows everything. Otherwise one match in any of the four fields
        ' is enough.
        If String.IsNullOrWhiteSpace(filter) Then Return True
        If HostIdentifier.ContainsInvariant(filter) Then Return True
        If DisplayName.ContainsInvariant(filter) Then Return True
        If LoginName.ContainsInvariant(filter) Then Return True
        If ProfileGroup.ContainsInvariant(filter) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Set filter properties based on a search String
    ''' </summary>
    ''' <returns>True If the profile is visible according to the filter String: otherwise false</returns>
    ''' <remarks>To be used With the userprofile bags, sets bindable filter properties</remarks>
    Public Function ApplyFilterString(filter As String) As Boolean
        Dim result As Boolean = DoesFilterStringApply(filter)

        ' Writing the result to IsProfileVisible raises PropertyChanged, so bound views hide or
        ' show the profile.
        IsProfileVisible = result

        Return result
    End Function


    ''' <summary>
    ''' Sets all Filter properties of the profile to TRUE
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetFilterProperty()
        Me.IsProfileVisible = True
    End Sub

#Region "File based users"


    Private Shared _LocalLoginsFileName = "myLogons.dat"

    Private Shared Function FindLoginFile() As String
        'Check for file in commons - All users
        Try
            Dim tmpDirName As Func(Of String) = Function() Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SiMon", _LocalLoginsFileName)

            Dim tmpDirName2 As Func(Of String) = Function() Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SiMon", _LocalLoginsFileName)

            Dim tmpDirName3 As Func(Of String) = Function() Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SiMon", "test.txt")

            File.WriteAllText(tmpDirName3(), "hallo")

        Catch ex As Exception
            LogError(ex, True)
        End Try


        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the contents of a login file into a List(Of <see cref="clsUserProfile"/>)
    ''' </summary>
    ''' <param name="fileLines">A List(Of String) containing all lines of the file</param>
    ''' <returns>A List(Of <see cref="clsUserProfile"/>)</returns>
    ''' <remarks></remarks>
    Public Shared Function LoadProfilesFromFileLines(ByVal fileLines As IEnumerable(Of String)) As List(Of clsUserProfile)
        Dim ret As New List(Of clsUserProfile)

        ' Any exception ends parsing. The error is logged, and the profiles read up to that point
        ' are still returned.
        Try
            'Load line by line
            For Each ln In fileLines
                'Make sure the line isn't empty
                If Not String.IsNullOrWhiteSpace(ln) Then
                    'Check if the string at least has a comment character - if so, then skip the line
                    If ln.StartsWith("#") Then Continue For

                    ' Expected line layout is group|display|user|password|router flag|host, e.g.
                    ' "Home|My PC|admin|pw|1|router1". Fields after the sixth are ignored.
                    Dim temp() As String = ln.Split(CChar("|")) 'c# String.split() uses characters, not String objects. The compiler isn't clever enough to understand a string with 1 character is basically a char.
                    ' Lines with fewer than six fields are skipped without any log entry.
                    If temp.Length >= 6 Then
                        'enough variables - this line could be decoded
                        Dim group = temp(0)
                        Dim display = temp(1)
                        Dim user = temp(2)
                        Dim pwd = temp(3)
                        ' Only the exact text "1" makes the profile Online. Any other value,
                        ' including "true" or " 1", gives Lokal.
                        Dim router = String.Equals(temp(4), "1")
                        Dim hostname = temp(5)

                        Dim pc As New clsUserProfile With {
                            .DisplayName = display,
                            .HostIdentifier = hostname,
                            .ProfileGroup = group,
                            .ProfileType = CType(If(router, UserProfileType.Online, UserProfileType.Lokal), UserProfileType),
                            .LoginName = user
                        }

                        ret.Add(pc)

                    End If

                End If

            Next

        Catch ex As Exception
            LogError(ex, True)
        End Try


        Return ret
    End Function

    ''' <summary>
    ''' Reads the contents of a login file into a List(Of (<see cref="clsUserProfile"/>, <c>PWD:String</c>)
    ''' </summary>
    ''' <param name="fileLines">A List(Of String) containing all lines of the file</param>
    ''' <returns>A List(Of (<see cref="clsUserProfile"/>, <c>PWD:String</c>)</returns>
    ''' <remarks></remarks>
    Public Shared Function LoadProfilesAndPasswordsFromFileLines(ByVal fileLines As IEnumerable(Of String)) As List(Of (Profile As clsUserProfile, Pwd As String))
        Dim ret As New List(Of (Profile As clsUserProfile, Pwd As String))

        Try
            'Load line by line
            For Each ln In fileLines
                'Make sure the line isn't empty
                If Not String.IsNullOrWhiteSpace(ln) Then
                    'Check if the string at least has a comment character - if so, then skip the line
                    If ln.StartsWith("#") Then Continue For

                    ' This parser must stay in step with LoadProfilesFromFileLines, so both read
                    ' the same line layout.
                    Dim temp() As String = ln.Split(CChar("|")) 'c# String.split() uses characters, not String objects. The compiler isn't clever enough to understand a string with 1 character is basically a char.
                    If temp.Length >= 6 Then
                        'enough variables - this line could be decoded
                        Dim group = temp(0)
                        Dim display = temp(1)
                        Dim user = temp(2)
                        Dim pwd = temp(3)
                        Dim router = String.Equals(temp(4), "1")
                        Dim hostname = temp(5)

                        Dim pc As New clsUserProfile With {
                            .DisplayName = display,
                            .HostIdentifier = hostname,
                            .ProfileGroup = group,
                            .ProfileType = CType(If(router, UserProfileType.Online, UserProfileType.Lokal), UserProfileType),
                            .LoginName = user
                        }

                        ' The password is returned beside the profile, never stored on it.
                        ret.Add((pc, pwd))

                    End If

                End If

            Next

        Catch ex As Exception
            LogError(ex, True)
        End Try


        Return ret
    End Function

#End Region

End Class


''' <summary>
''' Bag of profiles stored by SQLite-net. Profiles is ignored by SQLite-net and has to be filled
''' from clsUserProfileBagMapping rows.
''' </summary>
Public Class clsUserProfileBag
    Implements INotifyPropertyChanged, IEquatable(Of clsUserProfileBag)

    Private _ID As Integer
    ''' <summary>
    ''' ID value for identification of bag file entry
    ''' </summary>
    ''' <remarks></remarks>
    <SQLite.PrimaryKey, SQLite.AutoIncrement>
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property

    Private _BagName As String

    ''' <summary>
    ''' Text that shows the bag's name in the GUI
    ''' </summary>
    ''' <remarks></remarks>
    Public Property BagName As String
        Get
            Return _BagName
        End Get
        Set(value As String)
            _BagName = value
            RaisePropertyChanged("BagName")
        End Set
    End Property

    Private _IsBagVisible As Boolean

    ''' <summary>
    ''' Visibility of the bag in the GUI - is not reflected in the DB file
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsBagVisible As Boolean
        Get
            Return _IsBagVisible
        End Get
        Set(value As Boolean)
            _IsBagVisible = value
            RaisePropertyChanged("IsBagVisible")
        End Set
    End Property

    Private _IsDefaultBag As Boolean

    ''' <summary>
    ''' Default flag to identify a specific bag as the node to be populated with profiles preexisting the creation of the DB
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsDefaultBag As Boolean
        Get
            Return _IsDefaultBag
        End Get
        Set(value As Boolean)
            _IsDefaultBag = value
            RaisePropertyChanged("IsDefaultBag")
        End Set
    End Property

    Private _Profiles As New ObservableCollection(Of clsUserProfile)

    ''' <summary>
    ''' List of user profiles
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Beware - the mapping must be done separately using the database functions!</remarks>
    <SQLite.Ignore()>
    Public Property Profiles As ObservableCollection(Of clsUserProfile)
        Get
            Return _Profiles
        End Get
        Set(value As ObservableCollection(Of clsUserProfile))
            _Profiles = value
            ' Only replacing the whole collection raises a notification. Adding or removing
            ' profiles does not raise one for ProfileCount.
            RaisePropertyChanged("Profiles")
        End Set
    End Property
    ''' <summary>
    ''' Number of profiles in a bag
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Just a shorthand to determine the number of profiles in the bag.</remarks>
    <SQLite.Ignore()>
    Public ReadOnly Property ProfileCount As Integer
        Get
            Return Profiles.Count
        End Get
    End Property

    Private _IsDisplayBagOnly As Boolean

    ''' <summary>
    ''' Flag to tie the display status of a profile bag to a profile in order to persist them accordingly when being
    ''' used for user selection
    ''' </summary>
    ''' <remarks>Not stored in DB; Only used in case of "hybrid/disconnected" profile bags, during dev and test</remarks>
    <SQLite.Ignore()>
    Public Property IsDisplayBagOnly As Boolean
        Get
            Return _IsDisplayBagOnly
        End Get
        Set(value As Boolean)
            _IsDisplayBagOnly = value
        End Set
    End Property

    ''' <summary>
    ''' Compares two <see cref="clsUserProfileBag"/> objects
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns>True if the properties match, otherwise False</returns>
    ''' <remarks>Deals with different list orders from within the profile list itself</remarks>
    Public Overloads Function Equals(other As clsUserProfileBag) As Boolean Implements IEquatable(Of clsUserProfileBag).Equals
        ' Bags with different IDs are never equal, even with identical content.
        Dim listsAreEqual As Boolean = True
        If other Is Nothing Then Return False
        If ID <> other.ID Then Return False
        'If group name is different, then the lists are different
        listsAreEqual = String.Equals(Me.BagName, other.BagName)
        'if a list has already been found not equal, then return early. both lists must be equal in order to make an equality evaluation
        Dim isDefaultSame = (Me.IsDefaultBag = other.IsDefaultBag)
        Dim isVisibleSame = (Me.IsBagVisible = other.IsBagVisible)
        Dim profileCountPerListAreEqual = (ProfileCount = other.ProfileCount)

        ' These cheap checks run before the per-profile search, which costs roughly count squared
        ' comparisons.
        If Not (listsAreEqual AndAlso isDefaultSame AndAlso isVisibleSame AndAlso profileCountPerListAreEqual) Then Return False

        'if the group name and the number of profiles, and also the bool values are equal, we must now check that the lists contain the same 
        'items which are equal to each other, but ignoring different list order
        For Each item In Me.Profiles
            If other.Profiles.FirstOrDefault(Function(x) x.Equals(item)) Is Nothing Then
                Return False
            End If
        Next

        Return True

    End Function
#Region "Filter props"
    ''' <summary>
    ''' Checks if selection String Is part of a clsuserProfileBag, case-insensitive
    ''' </summary>
    ''' <param name="filter"></param>
    ''' <returns></returns>
    ''' <remarks>Convenience function to deal with String case issues when searching
    ''' for selection Strings in clsUserProfileBag objects</remarks>
    Public Function DoesFilterStringApply(ByVal filter As String) As Boolean
        ' All profiles are made visible first, so flags from an earlier search do not linger when
        ' the bag name matches or the filter is empty.
        ResetProfilesFilter()

        If String.IsNullOrWhiteSpace(filter) Then Return True
        ' When the bag name matches, every profile stays visible, even if its own fields do not
        ' contain the filter.
        If BagName.ContainsInvariant(filter) Then Return True

        Return ApplyProfilesFilter(filter)

    End Function

    ''' <summary>
    ''' Sets filter properties according to a search String in a <see cref="clsUserProfile"/>
    ''' </summary>
    ''' <returns>True If the profile is visible according to the filter String; Otherwise false</returns>
    ''' <remarks>To be used With the userprofile bags, sets bindable filter properties</remarks>
    Private Function ApplyProfilesFilter(ByVal filter As String) As Boolean
        Dim hasVisibleProfiles = False
        For Each p In Profiles
            ' There is no early exit, so every profile gets its IsProfileVisible set, not only
            ' those before the first match.
            If p.ApplyFilterString(filter) Then hasVisibleProfiles = True
        Next

        Return hasVisibleProfiles
    End Function

    ''' <summary>
    ''' Resets the filter property of each profile in the bag and its <see cref="Profiles"/> contents
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetProfilesFilter()
        For Each p In Profiles
            p.ResetFilterProperty()
        Next

    End Sub

#End Region

    ''' <summary>
    ''' Eventhandler 
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' EventInvoker
    ''' </summary>
    ''' <param name="propertyName">Name of the property that is affected</param>
    ''' <remarks></remarks>
    Private Sub RaisePropertyChanged(<System.Runtime.CompilerServices.CallerMemberName()> Optional ByVal propertyName As String = "")

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


End Class

''' <summary>
''' Class for mapping <see cref="clsUserProfileBag"/> to <see cref="clsUserProfile"/>
''' </summary>
''' <remarks></remarks>
Public Class clsUserProfileBagMapping

    ''' <summary>
    ''' One row links one bag ID to one profile ID.
    ''' </summary>
    Private _ID As Integer
    ''' <summary>
    ''' ID value for identification
    ''' </summary>
    ''' <remarks></remarks>
    <SQLite.PrimaryKey, SQLite.AutoIncrement>
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property

    Private _BagID As Integer

    ''' <summary>
    ''' BagID
    ''' </summary>
    ''' <remarks></remarks>
    Public Property BagID As Integer
        Get
            Return _BagID
        End Get
        Set(value As Integer)
            _BagID = value
        End Set
    End Property

    Private _ProfileID As Integer

    ''' <summary>
    ''' ProfileID
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ProfileID As Integer
        Get
            Return _ProfileID
        End Get
        Set(value As Integer)
            _ProfileID = value
        End Set
    End Property

End Class

''' <summary>
''' Class container for a user profile
''' </summary>
''' <remarks></remarks>
Public Class clsUserProfileContainer
    Implements IEquatable(Of clsUserProfileContainer)

    Private _HasProfiles As Boolean
    Private _HasProfileBags As Boolean
    Private _HasProfilesWithoutBag As Boolean

    Private _Profiles As New List(Of clsUserProfile)
    Private _ProfileBags As New List(Of clsUserProfileBag)
    Private _ProfilesWithoutBag As New List(Of clsUserProfile)

    ''' <summary>
    ''' The Has flags are set only here. Later changes to the lists do not update them.
    ''' </summary>
    Public Sub New(Optional profileBags As IEnumerable(Of clsUserProfileBag) = Nothing,
                   Optional profiles As IEnumerable(Of clsUserProfile) = Nothing,
                   Optional profilesWithoutBag As IEnumerable(Of clsUserProfile) = Nothing)
        If Not profileBags.IsNullOrEmpty Then
            Me.ProfileBags.AddRange(profileBags)
            _HasProfileBags = profileBags.Count > 0
        End If

        If Not profiles.IsNullOrEmpty Then
            Me.Profiles.AddRange(profiles)
            _HasProfiles = profiles.Count > 0
        End If

        If Not profilesWithoutBag.IsNullOrEmpty Then
            Me.ProfilesWithoutBag.AddRange(profilesWithoutBag)
            _HasProfilesWithoutBag = profilesWithoutBag.Count > 0
        End If

    End Sub

    Public ReadOnly Property HasProfiles As Boolean
        Get
            Return _HasProfiles
        End Get
    End Property

    Public ReadOnly Property HasProfileBags As Boolean
        Get
            Return _HasProfileBags
        End Get
    End Property

    Public ReadOnly Property HasProfilesWithoutBag As Boolean
        Get
            Return _HasProfilesWithoutBag
        End Get
    End Property

    ''' <summary>
    ''' Container for a list of user profiles
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Profiles As List(Of clsUserProfile)
        Get
            Return _Profiles
        End Get
    End Property


    ''' <summary>
    ''' Container for a list of user profile bags
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ProfileBags As List(Of clsUserProfileBag)
        Get
            Return _ProfileBags
        End Get
    End Property

    Public ReadOnly Property ProfilesWithoutBag As List(Of clsUserProfile)
        Get
            Return _ProfilesWithoutBag
        End Get
    End Property

    ''' <summary>
    ''' HasProfiles, HasProfileBags and the counts of Profiles, ProfileBags and ProfilesWithoutBag
    ''' are checked up front. Membership is then checked from this object towards other.
    ''' </summary>
    Public Overloads Function Equals(other As clsUserProfileContainer) As Boolean Implements IEquatable(Of clsUserProfileContainer).Equals
        'Check some heuristic parameters to decide that the objects are not equal
        If HasProfiles <> other.HasProfiles Then Return False
        If HasProfileBags <> other.HasProfileBags Then Return False
        If Profiles.Count <> other.Profiles.Count Then Return False
        If ProfileBags.Count <> other.ProfileBags.Count Then Return False
        If ProfilesWithoutBag.Count <> other.ProfilesWithoutBag.Count Then Return False

        'Tests if the values of this object and "other" are identical
        For Each p As clsUserProfile In Profiles
            If other.Profiles.FirstOrDefault(Function(x) x.Equals(p)) Is Nothing Then Return False
        Next

        For Each p As clsUserProfile In ProfilesWithoutBag
            If other.ProfilesWithoutBag.FirstOrDefault(Function(x) x.Equals(p)) Is Nothing Then Return False
        Next

        For Each b As clsUserProfileBag In ProfileBags
            ' Bag matching uses clsUserProfileBag.Equals, so bag IDs must match as well.
            If other.ProfileBags.FirstOrDefault(Function(x) x.Equals(b)) Is Nothing Then Return False
        Next

        Return True

    End Function

End Class
''' <summary>
''' Class container for a user profile
''' </summary>
''' <remarks></remarks>
Public Class clsUserProfileGroup
    Inherits ObservableCollection(Of clsUserProfile)

    Private _ID As Integer
    ''' <summary>
    ''' ID value for identification of bag file entry
    ''' </summary>
    ''' <remarks></remarks>
    <SQLite.PrimaryKey, SQLite.AutoIncrement>
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property

    Private _GroupName As String

    ''' <summary>
    ''' Text that shows the group's name in the GUI
    ''' </summary>
    ''' <remarks></remarks>
    Public Property GroupName As String
        Get
            Return _GroupName
        End Get
        Set(value As String)
            ' Unlike GroupVisible, changing the name raises no notification.
            _GroupName = value
        End Set
    End Property

    Private _GroupVisible As Boolean = True

    ''' <summary>
    ''' Visibility of the bag in the GUI
    ''' </summary>
    ''' <remarks></remarks>
    Public Property GroupVisible As Boolean
        Get
            Return _GroupVisible
        End Get
        Set(value As Boolean)
            _GroupVisible = value
            ' ObservableCollection has its own protected OnPropertyChanged, so no further
            ' interface is needed here.
            Me.OnPropertyChanged(New PropertyChangedEventArgs("GroupVisible"))
        End Set
    End Property

    ''' <summary>
    ''' This list is separate from the items of the collection this class itself is.
    ''' </summary>
    Private _Profiles As New List(Of clsUserProfile)

    ''' <summary>
    ''' List of user profiles
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Beware - the mapping must be done separately using the database functions!</remarks>
    <SQLite.Ignore()>
    Public Property Profiles As List(Of clsUserProfile)
        Get
            Return _Profiles
        End Get
        Set(value As List(Of clsUserProfile))
            _Profiles = value
        End Set
    End Property


End Class

''' <summary>
''' Class container for a user profile
''' </summary>
''' <remarks></remarks>
Public Class clsUserProfileHandler
    Inherits CommunityToolkit.Mvvm.ComponentModel.ObservableObject

    Private _UserProfiles As ObservableCollection(Of clsUserProfile)

    Public Property UserProfiles As ObservableCollection(Of clsUserProfile)
        Get
            Return _UserProfiles
        End Get
        Set(value As ObservableCollection(Of clsUserProfile))
            ' The handler is detached from the old collection before it is replaced, so the old
            ' one no longer calls into this object.
            If _UserProfiles IsNot Nothing Then RemoveHandler _UserProfiles.CollectionChanged, AddressOf UserProfileCollectionChanged

            SetProperty(_UserProfiles, value)

            ' The handler is attached only after SetProperty has stored the new collection.
            If _UserProfiles IsNot Nothing Then AddHandler _UserProfiles.CollectionChanged, AddressOf UserProfileCollectionChanged

        End Set
    End Property


    Private Sub UserProfileCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
    End Sub

    Public Function CreateUser(username As String, hostname As String, isRemote As Boolean,
                               Optional displayname As String = "",
                               Optional groupname As String = "No group") As clsUserProfile
        If String.IsNullOrWhiteSpace(displayname) Then
            ' The default name contains the current date and time, formatted in the current
            ' culture. It differs from the default built by clsUserProfile.CreateUser.
            displayname = "Neues Profil: " & Date.Now
        End If

        Dim newUser As New clsUserProfile With
            {.DisplayName = displayname,
             .HostIdentifier = hostname,
             .ProfileGroup = groupname,
             .ProfileType = CType(If(isRemote, UserProfileType.Online, UserProfileType.Lokal), UserProfileType),
             .LoginName = username
            }

        Return newUser
    End Function


End Class

#End Region
