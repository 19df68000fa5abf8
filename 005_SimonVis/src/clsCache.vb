' Holds the viewer's cached runtime state on top of clsCacheBase, covering the dispatcher, diagram
' storage, websocket handler and sender, and user names, and keeps the data-configuration
' dictionary (NewDKCacheDictionary) supplied with entries. Entries missing from that dictionary
' are created with ID -999, either by AddTempDataKonfig or by StartupFunction. StartupFunction
' also looks up special entries into fields that TryDKLog and other members later read. Host log
' changes are serialised by a lock and run through the dispatcher service, and global resources
' from a cached schema are merged into the application resources. Activity logging and logging
' output go out through WebsocketSender, so it must be assigned before those members run.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports Simon_MobileAppWebsocketVBHandler
Imports PelnoVia
Imports SiMon_CommonControls.WPF.Business
Imports SiMon_CommonControls.WPF.Interfaces.Services
Imports SiMon_Unsafe
Imports System.Text.RegularExpressions
Imports System.Collections.Concurrent

Partial Public Class clsCache
    Inherits clsCacheBase

    ''' <summary>
    ''' hostLogLimit caps HostLogs in AddHostLogMessage; a value of 0 or less disables trimming. The
    ''' dispatcher service is kept for every change to HostLogs, and DiagramDataStorage receives
    ''' this cache and the timers flag.
    ''' </summary>
    Sub New(dispatcherService As IDispatcherService, Optional noDiagramDataStorageTimers As Boolean = False, Optional hostLogLimit As Integer = 1000)
        _DispatcherService = dispatcherService
        DiagramDataStorage = New clsDiagramDataStorage(Me, noDiagramDataStorageTimers)
        Me.HostLogLimit = hostLogLimit
    End Sub

    Public Overrides ReadOnly Property SiMon_UDP_Sender_Port As String = "18977"
    ''' <summary>
    ''' Thread-safe queue of XAML diagnostics; ReplaceForXaml_Old adds one message each time an
    ''' included schema cannot be found.
    ''' </summary>
    Public ReadOnly Property XamlDebugLogs As New BlockingCollection(Of String)

    Public Property DiagramDataStorage As clsDiagramDataStorage
    Public Property WebsocketHandler As IViewerWebsocketHandler
    Public Property WebsocketSender As IViewerWebsocketSender
    Public Property ConfigUser As Long = 0
    ''' <summary>
    ''' "None" acts as the unset marker; DoActivityLogDKChange compares both UserName and
    ''' TempUserName against it.
    ''' </summary>
    Public Property UserName As String = "None"
    Public Property TempUserName As String = "None"

    Public Property UserXAMLTag As String = "NOUSERTAG"

    Public Property InfoWin As New winSimonInfoToolTip
    Public Property DataReceivedFromHost As Boolean = False
    Public Property DataReceivedFromHostReconnect As Boolean = False
    Public Property IsDebugFlagSet As Boolean = False

    Private ReadOnly _DispatcherService As IDispatcherService
    Private Const _FallBackSchemaName As String = "Main"
    Private _StartUpSchema As String
    Private _AutoConnect As String

    Private _StartupSchemaHasBeenSet As Boolean = False

    Public Property StartUpSchema As String
        Get
            Return _StartUpSchema
        End Get
        Set(value As String)
            ' An assignment is ignored once _StartupSchemaHasBeenSet is True;
            ' CheckForCorrectStartupSchema writes the field directly and so bypasses this check.
            If (Not _StartupSchemaHasBeenSet) Then
                _StartUpSchema = value
            End If
        End Set
    End Property
    Public Property AutoConnect As String
        Get
            Return _AutoConnect
        End Get
        Set(value As String)
            _AutoConnect = value
            ' Raises the change notification with the property's own name so that bindings on
            ' AutoConnect refresh.
            OnPropertyChanged("AutoConnect")
        End Set
    End Property

    ''' <summary>
    ''' Main should be Mainschema. But if startupschema is not set, we need a fallback to prevent empty screen
    ''' </summary>
    Friend Sub CheckForCorrectStartupSchema()
        ' Null, empty and whitespace-only names all fall back to "Main".
        If (String.IsNullOrWhiteSpace(_StartUpSchema)) Then
            _StartUpSchema = _FallBackSchemaName
        End If
    End Sub
    Public Overrides Sub TryDKLog(LogMessage As String)
        Try
            If xNetDKLoggingViewer IsNot Nothing Then
                If xNetDKLoggingViewerAktiv.LastValue = "1" Then
                    WebsocketSender.PostDKToWebsocket(xNetDKLoggingViewer, LogMessage)
                End If
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
#Region "hostLog"
    ''' <summary>
    ''' Keeps HostLogs at most HostLogLimit long by adding first and then removing the oldest
    ''' entries. With a limit of 1000 and 1000 entries, distinctCount = 1000 + 1 - 1000 = 1, so one
    ''' entry is removed and the count stays 1000. With 1200 entries (for example after the limit
    ''' was lowered), 201 are removed. The count is read inside the lock, and the add and all
    ''' removals run in one delegate passed to the dispatcher service.
    ''' </summary>
    Public Overrides Sub AddHostLogMessage(logMessage As String, Optional timestamp As Date? = Nothing)
        SyncLock _HostLogLock
            Dim logMessageObj As New clsHostLogMessage(logMessage, timestamp)
            Dim currentCount = Me.HostLogs.Count
            Dim limitReached = Me.HostLogLimit > 0 AndAlso currentCount >= Me.HostLogLimit
            Dim distinctCount = If(limitReached, currentCount + 1 - Me.HostLogLimit, 0)
            Me._DispatcherService.Invoke(Sub()
                                             Me.HostLogs.Add(logMessageObj)
                                             For i = 0 To distinctCount - 1
                                                 Me.HostLogs.RemoveAt(0)
                                             Next
                                         End Sub)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes the same lock as AddHostLogMessage, so a clear cannot fall between that method's count
    ''' and its trimming.
    ''' </summary>
    Public Overrides Sub ClearHostLogMessages()
        SyncLock _HostLogLock
            Me._DispatcherService.Invoke(Sub()
                                             Me.HostLogs.Clear()
                                         End Sub)
        End SyncLock
    End Sub

#End Region
    ''' <summary>
    ''' Looks up the cached schema named "_GlobalResources" (case-insensitive), parses its XAML as a
    ''' resource dictionary and copies every key into Application.Current.Resources. When no such
    ''' schema exists the method returns without changes. When parsing fails, the error is logged
    ''' and no resources are touched.
    ''' </summary>
    Public Sub CheckForGlobalResources()
        Try
            Dim globalResources = (From s In Me.CachedSchemaXAML
                                   Where String.Equals(s.sName, "_GlobalResources", StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If (globalResources Is Nothing) Then
                Return
            End If

            If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.found_schema_for_global_resources)

            ' The schema holds only the resource entries, so they are wrapped in a
            ' ResourceDictionary root that declares the default WPF, x: and SimonVis: namespaces
            ' the entries may use.
            Dim tempSchema = $"<ResourceDictionary xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""
                xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""
                xmlns:SimonVis=""clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary"">
                    {globalResources.bXAML}
                </ResourceDictionary>"

            Dim xamlStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(tempSchema))
            Dim resourceDict As ResourceDictionary = Nothing
            Try
                resourceDict = TryCast(Markup.XamlReader.Load(xamlStream), ResourceDictionary)
            Catch ex As Exception
                Logging.LogError(ex)
            End Try

            If resourceDict IsNot Nothing Then
                If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.dictionary_successfully_parsed)

                For Each key In resourceDict.Keys
                    ' ResourceDictionary.Add throws on a duplicate key, so an existing key is
                    ' removed first; a global resource therefore overrides an application resource
                    ' of the same key.
                    If Application.Current.Resources.Contains(key) Then Application.Current.Resources.Remove(key)
                    Application.Current.Resources.Add(key, resourceDict(key))
                Next

                If _DebuggerVersion Then Logging.LogInfo(resourceDict.Keys.Count & SiMon_Languages.Resources.resources_added_successfully)
            Else
                If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.dictionary_not_successfully_parsed)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a text of everything that writes to the named data configuration. It lists the rules
    ''' whose results target it, then a formula of that name, then macros whose expanded template
    ''' contains "&lt;&lt;name&gt;&gt;", with each line indented by two tabs. Without an As clause
    ''' the return type is Object, though the value is always a String. With no match, the
    ''' no_entry_channels text is returned; on an exception, the error_determining_entry_channels
    ''' text is returned.
    ''' </summary>
    Public Function DKInputChannels(DkName As String)
        Dim info = ""
        Try
            Dim tempinfo1 = ""
            Dim tempinfo2 = ""
            Dim tempinfo3 = ""

            For Each regel In Me.CachedRegeln
                For Each rerg In regel.RegelErg
                    If rerg.TargetDataKonfig = DkName Then
                        ' A rule gets one line per matching result, so a rule with two results
                        ' targeting the name appears twice.
                        tempinfo1 &= vbTab & vbTab & "Regel: " & regel.sName & Environment.NewLine
                    End If
                Next
            Next
            If Me.CachedFormeln.Any(Function(f) f.sName = DkName) Then
                ' True is concatenated as text, giving a line such as tab, tab, "Formel: True".
                tempinfo2 = vbTab & vbTab & "Formel: " & True & Environment.NewLine
            End If

            For Each macro In CachedMacros
                For Each vlg In CachedMacroVorlagen
                    ' A macro is tied to a template through refMacroVorlage matching the
                    ' template's sName, and the template text is expanded by ReplaceInMacro before
                    ' the "<<name>>" search.
                    If macro.refMacroVorlage = vlg.sName AndAlso SiMon_Compile_DLL.modSimonCompiler.ReplaceInMacro(vlg).Contains("<<" & DkName & ">>") Then
                        tempinfo3 &= vbTab & vbTab & "Macro: " & macro.sName & Environment.NewLine
                    End If
                Next
            Next

            If Not String.IsNullOrEmpty(tempinfo1) Then info &= tempinfo1
            If Not String.IsNullOrEmpty(tempinfo2) Then info &= tempinfo2
            If Not String.IsNullOrEmpty(tempinfo3) Then info &= tempinfo3

            If String.IsNullOrEmpty(info) Then

                info = SiMon_Languages.Resources.no_entry_channels
            End If
        Catch ex As Exception
            Logging.LogError(ex)
            info = SiMon_Languages.Resources.error_determining_entry_channels
        End Try

        Return info
    End Function

    ''' <summary>
    ''' Skips everything when CachedImages is Nothing and otherwise makes sure the image folder
    ''' exists; CreateDirectory does nothing if the folder is already there.
    ''' </summary>
    Overrides Sub CheckImageCreation()
        Try
            If Me.CachedImages Is Nothing Then
                Return
            End If

            Dim localImagePath = Me.ImagePath
            Dim tdbpath = Me.CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = "tdb").WERTTEXT

            Directory.CreateDirectory(localImagePath)
            ' The returned task is not awaited here and its token never gets cancelled, so this
            ' method returns before synchronisation finishes; SynchronizeCachedImages further down
            ' is the awaitable form.
            LocalImageHandler.SynchronizeCachedImages(localImagePath, Me, Me.WebsocketSender, New CancellationTokenSource().Token)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null or empty name. An existing entry is marked ToRefresh = 1 and
    ''' returned. For a missing name, a fresh clsDataKonfig is added only if its default ID is above
    ''' 0. Otherwise a temporary numeric entry named sName with value "0" is created and returned
    ''' without the refresh mark, since AddTempDataKonfig sets ToRefresh to 0.
    ''' </summary>
    Public Function AddToDataKCollIfNotExists(ByVal sName As String) As clsDataKonfig
        Dim foundDK As clsDataKonfig = Nothing
        Try
            If String.IsNullOrEmpty(sName) Then Return Nothing
            If Not Me.NewDKCacheDictionary.TryGetValue(sName, foundDK) Then

                foundDK = New clsDataKonfig
                If foundDK.ID > 0 Then
                    DKCacheAdd(foundDK)
                Else
                    foundDK = AddTempDataKonfig(sName, sName, "0", clsDataKonfig.DataKonfigTyp._Numeric)

                    Return foundDK
                End If
            End If
            foundDK.ToRefresh = 1
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return foundDK
    End Function

    ''' <summary>
    ''' Builds an entry with ID -999, no history and no refresh mark, stores Value in the field
    ''' matching valtyp and adds it through DKCacheAdd. valtyp defaults to the enum's zero value,
    ''' and a type matching no case leaves both value and valuetyp unset while still adding the
    ''' entry. On any exception the result is Nothing.
    ''' </summary>
    Public Function AddTempDataKonfig(ByVal Bez As String, ByVal sName As String, ByVal Value As String, Optional ByVal valtyp As clsDataKonfig.DataKonfigTyp = Nothing) As clsDataKonfig
        Dim tempDK As New clsDataKonfig()
        Try
            tempDK.bez = Bez
            tempDK.ID = -999
            tempDK.sName = sName
            tempDK.ToRefresh = 0
            tempDK.history = False

            Select Case valtyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    tempDK.lastvaluebool = Value
                    tempDK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
                Case clsDataKonfig.DataKonfigTyp._Integer
                    tempDK.lastvalueint = Value
                    tempDK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
                Case clsDataKonfig.DataKonfigTyp._String
                    tempDK.lastvaluetext = Value
                    tempDK.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    tempDK.LastValueNumeric = Value
                    tempDK.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
                Case clsDataKonfig.DataKonfigTyp._SimonChart
                    ' Chart and enumeration entries keep their value as text, like string entries.
                    tempDK.LastValueText = Value
                    tempDK.valuetyp = clsDataKonfig.DataKonfigTyp._SimonChart
                Case clsDataKonfig.DataKonfigTyp._Enumeration
                    tempDK.LastValueText = Value
                    tempDK.valuetyp = clsDataKonfig.DataKonfigTyp._Enumeration
            End Select

            DKCacheAdd(tempDK)

        Catch ex As Exception
            Logging.LogError(ex)
            tempDK = Nothing
        End Try
        Return tempDK
    End Function

    Public Overrides Sub InitDatenImport(ByVal DirPath As String, Optional ByVal DontEncrypt As Boolean = False)
        Try
            ' InputBox returns an empty string when cancelled, and that empty password is still
            ' passed on to StartImport.
            Dim passwordSecureString As String = InputBox(SiMon_Languages.Resources.please_enter_decrypt_password, SiMon_Languages.Resources.decrypt_password)
            MyBase.StartImport(DirPath, DontEncrypt, passwordSecureString)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Overrides Sub StartupFunction()
        Try
            'HostStatus auf 1 = Online setzen
            If Not NewDKCacheDictionary.TryGetValue("@HostStatus", xNetDKHostStatus) Then
                xNetDKHostStatus = New clsDataKonfig With {
                        .ID = -999,
                        .ToRefresh = 0,
                        .history = False,
                        .bez = "HostStatus",
                        .sName = "@HostStatus"
                    }
                xNetDKHostStatus.lastvaluebool = DateTime.Now.Year
                xNetDKHostStatus.valuetyp = clsDataKonfig.DataKonfigTyp._Bool

                DKCacheAdd(xNetDKHostStatus)
            End If
            ' Runs for both an existing and a newly created entry, so every call sets the host
            ' status to 1.
            xNetDKHostStatus.LastValue = 1

            'Usernamen in Cache einsetzen

            If Not NewDKCacheDictionary.TryGetValue("@USERNAME", xNetDKUserName) Then
                xNetDKUserName = New clsDataKonfig With {
                    .ID = -999,
                    .ToRefresh = 0,
                    .history = False,
                    .bez = "USERNAME",
                    .sName = "@USERNAME"
                }
                ' The user name is copied only when the entry is created; later changes to
                ' UserName are not written here.
                xNetDKUserName.lastvaluetext = UserName
                xNetDKUserName.valuetyp = clsDataKonfig.DataKonfigTyp._String
                DKCacheAdd(xNetDKUserName)

            End If

            'websocket connection information
            If Not NewDKCacheDictionary.TryGetValue("@WSConnectionInformation", xNetDKWSConnectionInformation) Then
                xNetDKWSConnectionInformation = New clsDataKonfig With {
                    .ID = -999,
                    .ToRefresh = 0,
                    .history = False,
                    .bez = "WSConnectionInformation",
                    .sName = "@WSConnectionInformation"
                }
                ' WebsocketHandler must be assigned before this runs whenever the entry is
                ' missing; otherwise the exception is caught and all the lookups below are
                ' skipped.
                xNetDKWSConnectionInformation.LastValueText = Me.WebsocketHandler.GetConnectionInformation
                xNetDKWSConnectionInformation.valuetyp = clsDataKonfig.DataKonfigTyp._String
                DKCacheAdd(xNetDKWSConnectionInformation)
            End If

            'prüfen, ob Viewer mit Logging genutzt werden soll
            NewDKCacheDictionary.TryGetValue("@LoggingViewerAktiv", xNetDKLoggingViewerAktiv)

            'prüfen, ob bestimmte DK geloggt werden soll
            NewDKCacheDictionary.TryGetValue("@LoggingViewer", xNetDKLoggingViewer)

            'push wenn möglich.
            NewDKCacheDictionary.TryGetValue("Push", xNetDKPush)

            'Suche Wetter-DP
            NewDKCacheDictionary.TryGetValue("wetter_latitude", xNetDKWetterLat)
            NewDKCacheDictionary.TryGetValue("wetter_longitude", xNetDKWetterLong)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Overrides Function GetDKFromCacheBySname(_sname As String) As clsDataKonfig
        Dim _DK As clsDataKonfig = Nothing
        ' When the dictionary itself is Nothing, the null-conditional yields Nothing, the If is
        ' not taken and _DK is still Nothing, so both that case and a missing key return Nothing.
        If Not NewDKCacheDictionary?.TryGetValue(_sname, _DK) Then
            Return Nothing
        End If
        Return _DK
    End Function

#Region "MobileApp"

    ''' <summary>
    ''' There is no Try here, so a missing WebsocketSender or a send failure reaches the caller.
    ''' </summary>
    Public Overrides Sub DoActivityLog(_Wert As String, Optional _CustomDate As String = "")
        'als user schreibbar, also handled
        WebsocketSender.PostDKToWebsocket("@ActivityLog", _Wert, _CustomDate)
    End Sub

    ''' <summary>
    ''' TempUserName takes priority over UserName, and "Autostart" is used when both are "None". For
    ''' user "op1" changing "Temp" from 1 to 2, the text is "U: op1 Dp: Temp 1 -&gt; 2".
    ''' </summary>
    Public Overrides Sub DoActivityLogDKChange(_DKName As String, _fromValue As String, _toValue As String, Optional _CustomDate As String = "")
        If TempUserName = "None" Then
            If UserName = "None" Then
                DoActivityLog("U: " & "Autostart" & " Dp: " & _DKName & " " & _fromValue & " -> " & _toValue, _CustomDate)
            Else
                DoActivityLog("U: " & UserName & " Dp: " & _DKName & " " & _fromValue & " -> " & _toValue, _CustomDate)
            End If
        Else
            DoActivityLog("TempU: " & TempUserName & " Dp: " & _DKName & " " & _fromValue & " -> " & _toValue, _CustomDate)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Checks if a userName equals the name for an admin user
    ''' </summary>
    ''' <param name="username"></param>
    ''' <returns></returns>
    Public Shared Function IsAdminUser(username As String) As Boolean
        ' The name is converted to a SecureString so it can be compared against the stored
        ' AdminUser with SecureStringComparer.
        Dim userString = CryptWithSalt.ConvertToSecureString(username)
        Return SecureStringComparer.SecureStringEqual(userString, clsCacheBase.AdminUser)
    End Function

    ''' <summary>
    ''' Checks if username and password equals 
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function CheckMasterLogin(username As String, password As String) As Boolean
        ' Returns True only when both username and password equal the stored admin credentials. It
        ' returns False when either stored credential is Nothing or when any exception occurs.
        Try
            Dim masterAdminUser = clsCacheBase.AdminUser
            Dim masterAdminPass = clsCacheBase.AdminPass

            If clsCacheBase.AdminUser Is Nothing OrElse masterAdminPass Is Nothing Then Return False

            Dim tempUser = CryptWithSalt.ConvertToSecureString(username)
            Dim tempPass = CryptWithSalt.ConvertToSecureString(password)

            If Not (SecureStringComparer.SecureStringEqual(tempUser, masterAdminUser) AndAlso SecureStringComparer.SecureStringEqual(tempPass, masterAdminPass)) Then Return False

            Return True
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Marked Obsolete with error set, so any call fails to compile. It replaces each
    ''' "$|SimonDK:name|$" token with the entry's LastValue, or with the name itself when the name
    ''' is unknown. An empty name removes the token. Each pass restarts the search from the
    ''' beginning, and String.Replace swaps every identical token at once.
    ''' </summary>
    <Obsolete("use ReplaceSimonDKInXamlWithRegex instead", True)>
    Public Function ReplaceDKNameInXaml(inputS As String) As String
        Dim tempS As String = inputS
        Try
            Dim gefundenerAusdruck = ""
            Dim Start% = 0, ende% = 0
            Dim dkname = ""
            Dim gefundenerWert = ""
            Start = tempS.IndexOf("$|SimonDK:")

            While Start > 0
                ende = tempS.IndexOf("|$", Start + 1)
                gefundenerAusdruck = tempS.Substring(Start, ende - Start + 2)
                ' The prefix is 10 characters and the suffix 2; "$|SimonDK:abc|$" has length 15,
                ' so Substring(10, 3) gives "abc".
                dkname = gefundenerAusdruck.Substring(10, gefundenerAusdruck.Length - 12)
                gefundenerWert = ""
                If Not String.IsNullOrEmpty(dkname) Then
                    Dim foundedDataKonfig As clsDataKonfig = Nothing
                    If NewDKCacheDictionary.TryGetValue(dkname, foundedDataKonfig) Then
                        gefundenerWert = foundedDataKonfig.LastValue
                    Else
                        gefundenerWert = dkname
                    End If
                End If
                tempS = tempS.Replace(gefundenerAusdruck, gefundenerWert)
                Start = tempS.IndexOf("$|SimonDK:")
            End While
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return tempS
    End Function
    <Obsolete("use ReplaceSDKInXamlWithRegex instead", True)>
    Public Function ReplaceDKNameInXamlForIndex(inputS As String) As String
        Dim tempS As String = inputS
        Try
            Dim gefundenerAusdruck = ""
            Dim Start% = 0, ende% = 0
            Dim dkname = ""
            Dim gefundenerWert = ""
            Start = tempS.IndexOf("[SDK:")

            While Start > 0
                ende = tempS.IndexOf("]", Start + 1)
                gefundenerAusdruck = tempS.Substring(Start, ende - Start + 1)
                dkname = gefundenerAusdruck.Substring(5, gefundenerAusdruck.Length - 6)
                gefundenerWert = ""
                If Not String.IsNullOrEmpty(dkname) Then
                    If Not NewDKCacheDictionary.ContainsKey(dkname) Then
                        gefundenerWert = "[0]"
                    Else
                        gefundenerWert = "[" & dkname & "]"
                    End If
                End If
                tempS = tempS.Replace(gefundenerAusdruck, gefundenerWert)
                Start = tempS.IndexOf("[SDK:")
            End While
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return tempS
    End Function

    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    <Obsolete("This method is obsolete. See comment for alternative", True)>
    Public Function ReplaceSimonDKInXamlWithRegex(inputS As String) As String
        Dim resultS As String = ""
        Try
            Dim Stopper As New Stopwatch
            Stopper.Start()
            'Quite long (3 ms) first time the search pattern or replace pattern is accessed - later its fast.
            Stopper.Stop()
            Dim TimeNeeded As String = String.Format(SiMon_Languages.Resources.time_statistics_building_datakonfig_dictionary, Stopper.ElapsedMilliseconds)
            If _DebuggerVersion Then Logging.LogInfo(TimeNeeded)

            Dim simonDKRegex As New Regex("\$\|SimonDK:([_ A-Za-z0-9@\.]+)\|\$")
            Dim simonDKEval As New MatchEvaluator(
                Function(foundMatch As Match) As String
                    ' The pattern has one capture group, so Groups.Count is 2 for every match.
                    If foundMatch.Groups.Count > 1 Then
                        Dim dataKonfigName = foundMatch.Groups(1).Value
                        Dim foundedDataKonfig As clsDataKonfig = Nothing
                        Dim replaceValue = dataKonfigName
                        If NewDKCacheDictionary.TryGetValue(dataKonfigName, foundedDataKonfig) Then
                            replaceValue = foundedDataKonfig.LastValue
                        End If
                        Return replaceValue
                    Else
                        Return "[@xNetViewerDkNotFound]"
                    End If
                End Function)

            Stopper.Restart()
            resultS = simonDKRegex.Replace(inputS, simonDKEval)
            Stopper.Stop()
            If _DebuggerVersion Then Logging.LogInfo(TimeNeeded)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return resultS
    End Function

    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    <Obsolete("This method is obsolete. See comment for alternative", True)>
    Public Function ReplaceSDKInXamlWithRegex(inputS As String) As String
        Dim resultS As String = ""
        Try
            Dim Stopper As New Stopwatch
            Stopper.Start()
            'Quite long (3 ms) first time the search pattern or replace pattern is accessed - later its fast.
            Stopper.Stop()
            Dim TimeNeeded As String = String.Format(SiMon_Languages.Resources.time_statistics_building_datakonfig_dictionary, Stopper.ElapsedMilliseconds)
            If _DebuggerVersion Then Logging.LogInfo(TimeNeeded)

            Dim sdkRegex As New Regex("\[SDK:([_ A-Za-z0-9@\.]+)\]")
            Dim sdkEval As New MatchEvaluator(
                Function(foundMatch As Match) As String
                    If foundMatch.Groups.Count > 1 Then
                        Dim replaceValue = foundMatch.Groups(1).Value
                        If NewDKCacheDictionary.ContainsKey(replaceValue) Then
                            Return $"[{replaceValue}]"
                        End If
                    End If
                    Return "[@xNetViewerDkNotFound]"

                End Function)

            Stopper.Restart()
            resultS = sdkRegex.Replace(inputS, sdkEval)
            Stopper.Stop()
            If _DebuggerVersion Then Logging.LogInfo(TimeNeeded)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return resultS
    End Function

    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    <Obsolete("This method is obsolete. See comment for alternative", True)>
    Public Function ReplaceVersionTagsInXamlWithRegex(inputS As String, currentVersion As Version) As String
        Dim result = ""
        Try
            Dim versionRegex As New Regex("(\<\!--\s*\@HOST (\d+(\.\d+)?(\.\d+)?)\s*([\s\S]*?)@HOST\s*-->)")
            Dim evaluator As New MatchEvaluator(Function(foundMatch As Match) As String
                                                    Dim groups = foundMatch.Groups
                                                    ' Group 1 is the whole block, group 2 the version,
                                                    ' groups 3 and 4 the optional minor parts and group
                                                    ' 5 the content, which gives six groups with group
                                                    ' 0.
                                                    If (groups.Count <> 6) Then
                                                        Return "<!-- invalid group count when trying to match -->"
                                                    End If

                                                    Dim relevantVersionString = groups(2).Value
                                                    Dim requiredVersion As Version = Nothing
                                                    ' The regex accepts a single number such as "4", but
                                                    ' Version.TryParse needs at least two parts, so such
                                                    ' a block becomes the invalid-version comment.
                                                    If Not Version.TryParse(relevantVersionString, requiredVersion) Then
                                                        Return "<!-- invalid version string -->"
                                                    End If

                                                    If (currentVersion < requiredVersion) Then
                                                        Return $"<!-- version too low for current viewer, required: {requiredVersion}, have: {currentVersion} -->"
                                                    End If

                                                    Return groups(5).Value
                                                End Function)

            result = versionRegex.Replace(inputS, evaluator)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return result
    End Function


    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    <Obsolete("This method is obsolete. See comment for alternative", True)>
    Public Function ReplaceForXaml_Old(inputS As String, ByRef maybeStatic As Integer) As String
        Dim tempS As String = inputS
        Try
            'replace für Includes ab >4.0.2.4 
            If tempS Is Nothing Then tempS = ""
            Dim gefundenerAusdruck = ""
            Dim Start = 0, ende = 0
            Dim includeschema = ""
            Dim gefundenerWert = ""
            Dim Ersatztag = ""
            Start = tempS.IndexOf("<SimonVis:simonInclude")

            While Start > 0
                'Check if Include or Def
                ende = tempS.IndexOf(">", Start + 1)
                ' A self-closing element ends at its first ">"; otherwise the element is taken to
                ' end at the next ">", which covers a closing tag directly after the opening one.
                If tempS.Substring(ende - 1, 2) = "/>" Then
                    gefundenerAusdruck = tempS.Substring(Start, ende - Start + 1)
                Else
                    ende = tempS.IndexOf(">", ende + 1)
                    gefundenerAusdruck = tempS.Substring(Start, ende - Start + 1)
                End If
                gefundenerWert = ""
                Start = gefundenerAusdruck.IndexOf("IncludeSchema=""")
                If Start > 0 Then
                    ende = gefundenerAusdruck.IndexOf("""", Start + 15)
                    ' 15 is the length of IncludeSchema=" so the value starts right after the
                    ' opening quote.
                    includeschema = gefundenerAusdruck.Substring(Start + 15, ende - Start - 15)
                    'check if Schema = "DK" at Startup
                    If includeschema.Contains("DK:") Then
                        maybeStatic = 0
                        includeschema = includeschema.Replace("DK:", "")
                        AddToDataKCollIfNotExists(includeschema)
                        Dim dataKonfig As clsDataKonfig = Nothing
                        If NewDKCacheDictionary.TryGetValue(includeschema, dataKonfig) Then
                            ' Included content is expanded before being substituted, so nested
                            ' includes resolve depth-first.
                            gefundenerWert = ReplaceForXaml_Old(dataKonfig.LastValue, maybeStatic)
                        End If
                    Else
                        Try
                            Dim tempschema = CachedSchemaXAML.FirstOrDefault(Function(x) x.sName = includeschema)
                            If tempschema IsNot Nothing Then
                                gefundenerWert = ReplaceForXaml_Old(tempschema.bXAML, maybeStatic)
                            Else
                                Dim tempinfotext = $"Schema {includeschema} does not exist."
                                Me.XamlDebugLogs.Add(tempinfotext)
                                Logging.LogInfo(tempinfotext)
                            End If
                        Catch ex As NullReferenceException
                            Dim tempinfotext = String.Format(SiMon_Languages.Resources.schema_does_not_exist, includeschema)
                            Me.XamlDebugLogs.Add(tempinfotext)
                            Logging.LogError(ex)
                            Logging.LogInfo(tempinfotext)
                        End Try
                    End If

                    'Ersetze Strings falls Tag vorhanden, sonst leer
                    'Format: ReplaceTag="<UserText1>|Schrank|<UserText2>|Kühlschrank|<UserText3>|Heizung|"
                    '        = UserText1 -> Schrank, UserText2 -> Kühlschrank etc.
                    Start = gefundenerAusdruck.IndexOf("ReplaceTag=""")
                    If Start > 0 Then
                        ende = gefundenerAusdruck.IndexOf("""", Start + 12)
                        ' 12 is the length of ReplaceTag=" including the quote.
                        Ersatztag = gefundenerAusdruck.Substring(Start + 12, ende - Start - 12)
                        If Ersatztag <> "" AndAlso Ersatztag.Contains("|") Then
                            Dim ersetzStrings = Split(Ersatztag, "|")
                            'Trimme leerzeichen
                            ersetzStrings = (From tag In ersetzStrings Select tag.Trim).ToArray
                            ' Items are used in pairs. "A|B|C|D" gives 4 items, so i = 1 and 3
                            ' replace A by B and C by D. "A|B|" gives 3 items, so i = 1 only, and
                            ' the trailing empty item is ignored.
                            For i = 1 To ersetzStrings.Length - 1 Step 2
                                'Replace 2i durch 2i+1
                                gefundenerWert = gefundenerWert.Replace(ersetzStrings(i - 1), ersetzStrings(i))
                            Next

                        End If
                    End If
                End If
                tempS = tempS.Replace(gefundenerAusdruck, gefundenerWert)
                Start = tempS.IndexOf("<SimonVis:simonInclude")

            End While
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return tempS
    End Function

    ''' <summary>
    ''' Awaitable form of the image synchronisation, using the caller's token. Cancellation raises
    ''' OperationCanceledException, which derives from Exception, so it is logged here rather than
    ''' passed to the caller.
    ''' </summary>
    Public Async Function SynchronizeCachedImages(token As CancellationToken) As Task
        Try
            If Me.CachedImages Is Nothing Then
                Return
            End If

            Dim localImagePath = Me.ImagePath
            Dim tdbpath = Me.CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = "tdb").WERTTEXT

            Directory.CreateDirectory(localImagePath)
            Await LocalImageHandler.SynchronizeCachedImages(localImagePath, Me, Me.WebsocketSender, token)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Function
End Class
