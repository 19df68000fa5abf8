' Abstract shared cache that other code reaches through one base type. It keeps in-memory state in
' public fields: observable collections of configuration objects, concurrent dictionaries keyed by
' string, plain integer and string settings, and many clsDataKonfig references. It also declares
' abstract members for database access, UDP, mail, HTTP/FTP, sun-position maths, load profiles,
' macro triggers and logging. Because the class is MustInherit, it is never created directly; a
' subclass supplies every MustOverride member. Property-change notification goes out through
' OnPropertyChanged. The fields start out empty or Nothing, so a subclass has to fill them before
' readers can rely on them.
Imports System.ComponentModel
Imports PelnoVia.StringExtensions
Imports System.Security
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.IO

Partial Public MustInherit Class clsCacheBase
    Implements ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Declared with Implements, so a listener that subscribes through INotifyPropertyChanged (such
    ''' as a data-binding engine) receives exactly this event.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Public rather than Protected, so any code holding the cache can raise the notification. The
    ''' info argument is passed unchanged into PropertyChangedEventArgs as the property name.
    ''' </summary>
    Public Sub OnPropertyChanged(Optional info As String = "")
        ' In VB, RaiseEvent does nothing when there are no subscribers, so no null check is needed
        ' before raising.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ' --- Neue Cache-Verwaltung: wird ab jetzt immer verwendet
    Public ImagePath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString, "simon", "simonimages")

    Public _MyInstName As String = ""

    ' ---- Gemeinsames Klassen-Objekt für php-AES-kompatible De-/Verschlüsselung
    Public xNetAES As CryptWithSalt

    ''' <summary>
    ''' Dictionary(Of TKey, TValue) is not safe for concurrent writes, unlike the
    ''' ConcurrentDictionary fields below. This lock object is the only synchronisation declared for
    ''' it, so code reaching xNetValueStorage from several threads should hold xNetValueStorageLock
    ''' for each read and write.
    ''' </summary>
    Public xNetValueStorageLock As New Object
    ''' <summary>
    ''' Values are stored as Object, so a reader must cast to the expected type. The indexer throws
    ''' KeyNotFoundException for a missing key, while TryGetValue does not.
    ''' </summary>
    Public xNetValueStorage As New Dictionary(Of String, Object)

    ''' <summary>
    ''' ObservableCollection raises CollectionChanged on the thread that modifies it and has no
    ''' internal locking. When a collection like this is bound to a UI, changes from background
    ''' threads need marshalling or outside synchronisation.
    ''' </summary>
    Public CachedUser As ObservableCollection(Of clsUser) = New ObservableCollection(Of clsUser)
    Public CachedSchemaXAML As ObservableCollection(Of clsSchemaXAML) = New ObservableCollection(Of clsSchemaXAML)
    Public CachedSchemaHTML As ObservableCollection(Of clsWWWSchema) = New ObservableCollection(Of clsWWWSchema)
    Public CachedRegeln As ObservableCollection(Of clsRegel) = New ObservableCollection(Of clsRegel)
    Public CachedFormeln As ObservableCollection(Of clsFormel) = New ObservableCollection(Of clsFormel)
    Public CachedMeldungen As ObservableCollection(Of clsMeldung) = New ObservableCollection(Of clsMeldung)
    Public CachedFilterIN As ObservableCollection(Of clsFilterIN) = New ObservableCollection(Of clsFilterIN)
    Public CachedMailClients As ObservableCollection(Of clsMail) = New ObservableCollection(Of clsMail)
    Public CachedMacroVorlagen As ObservableCollection(Of clsMacroVorlage) = New ObservableCollection(Of clsMacroVorlage)
    Public CachedMacros As ObservableCollection(Of clsMacro) = New ObservableCollection(Of clsMacro)
    Public CachedExports As ObservableCollection(Of clsExport) = New ObservableCollection(Of clsExport)
    ''' <summary>
    ''' Holds clsSiMonInstanz objects in a plain ObservableCollection. Nothing in the declaration
    ''' prevents the same instance from being added twice.
    ''' </summary>
    Public SiMonUDPList As ObservableCollection(Of clsSiMonInstanz) = New ObservableCollection(Of clsSiMonInstanz)

    ' ----- Neue Cacheverwaltung in Dictionaries
    Public NewDKCacheDictionary As ConcurrentDictionary(Of String, clsDataKonfig) = New ConcurrentDictionary(Of String, clsDataKonfig)
    ''' <summary>
    ''' Same key and value types as NewDKCacheDictionary, but a separate dictionary. An entry added
    ''' to one is not visible in the other.
    ''' </summary>
    Public NewDKCacheDictionaryX As ConcurrentDictionary(Of String, clsDataKonfig) = New ConcurrentDictionary(Of String, clsDataKonfig)

    ''' <summary>
    ''' String-to-string map. As a ConcurrentDictionary it allows GetOrAdd/TryAdd from several
    ''' threads without an outside lock, although a GetOrAdd value factory may run more than once
    ''' for the same key.
    ''' </summary>
    Public ConvertedXamlsCacheDictionary As ConcurrentDictionary(Of String, String) = New ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' Created empty together with the instance, like the other collections here, so readers never
    ''' see Nothing for this field unless it is reassigned.
    ''' </summary>
    Public CachedXNSystem As ObservableCollection(Of clsXNSystem) = New ObservableCollection(Of clsXNSystem)

    Public CachedBasicUDP As ObservableCollection(Of clsBasicUDP) = New ObservableCollection(Of clsBasicUDP)

    ' Bilderverwaltung
    Public CachedImages As ObservableCollection(Of clsBilder) = New ObservableCollection(Of clsBilder)

    ''' <summary>
    ''' A collection of plain strings, which allows duplicate entries, unlike a set.
    ''' </summary>
    Public CachedPushIds As ObservableCollection(Of String) = New ObservableCollection(Of String)

    Public CachedNeuralNetConfig As ObservableCollection(Of clsConfigNeuralNet) = New ObservableCollection(Of clsConfigNeuralNet)

    ''' <summary>
    ''' Collection für aktuelle S7-Configs
    ''' </summary>
    Public CachedS7Config As ObservableCollection(Of clsConfigS7Base) = New ObservableCollection(Of clsConfigS7Base)

    ''' <summary>
    ''' Collection für aktuelle CallBacks
    ''' </summary>
    Public CachedCallBacks As ConcurrentDictionary(Of String, clsCallBackHandler) = New ConcurrentDictionary(Of String, clsCallBackHandler)

    ' Collection für die UDPCMI-Config
    Public ConfigUDPCMIRead_Collect As ObservableCollection(Of clsConfigUDPCMI) = New ObservableCollection(Of clsConfigUDPCMI)
    ''' <summary>
    ''' Writes use a separate collection with the same element type as reads, so one clsConfigUDPCMI
    ''' list can change without affecting the other.
    ''' </summary>
    Public ConfigUDPCMIWrite_Collect As ObservableCollection(Of clsConfigUDPCMI) = New ObservableCollection(Of clsConfigUDPCMI)

    ' Collection für die CGIRead-Config
    Public ConfigCGIRead_Collect_Net As ObservableCollection(Of clsConfigCMICGINET) = New ObservableCollection(Of clsConfigCMICGINET)
    ''' <summary>
    ''' Network and data settings for the CGI read path are kept in two collections of different
    ''' element types.
    ''' </summary>
    Public ConfigCGIRead_Collect_Data As ObservableCollection(Of clsConfigCMICGIDATA) = New ObservableCollection(Of clsConfigCMICGIDATA)

    ' Collection für die NModBusMaster-Config
    Public ConfigNModBusMaster_Collect As ObservableCollection(Of clsConfigNModBusMaster) = New ObservableCollection(Of clsConfigNModBusMaster)
    ''' <summary>
    ''' Declared as Integer, not Boolean, and starts at 0. The same pattern repeats for the Modbus
    ''' slave, SNMP, OPC and UDPCMI settings below.
    ''' </summary>
    Public ConfigNModBusMaster_aktiv As Integer = 0

    ' Collection für die NModBusSlave-Config
    Public ConfigNModBusSlave_Collect As ObservableCollection(Of clsConfigNModbusSlave) = New ObservableCollection(Of clsConfigNModbusSlave)
    ''' <summary>
    ''' Starts at 0, matching the master's value above.
    ''' </summary>
    Public ConfigNModBusSlave_aktiv As Integer = 0

    ' Collection für die SNMP-Manager-Config
    Public ConfigSNMPManager_Collect As ObservableCollection(Of clsConfigSNMPManager) = New ObservableCollection(Of clsConfigSNMPManager)
    ''' <summary>
    ''' Same Integer pattern as the Modbus values, here paired with the SNMP manager collection.
    ''' </summary>
    Public ConfigSNMPManager_active As Integer = 0

    ' Collection für die OPCClient-Config
    Public ConfigOPCClient_Collect As ObservableCollection(Of clsConfigOPCClient) = New ObservableCollection(Of clsConfigOPCClient)
    ''' <summary>
    ''' Same Integer pattern, paired with the OPC client collection.
    ''' </summary>
    Public ConfigOPCClient_Active As Integer = 0

    ' Collection für die KNXNETClient-Config
    Public ConfigKNXNet_Collect As ObservableCollection(Of clsConfigKNXNet) = New ObservableCollection(Of clsConfigKNXNet)
    ''' <summary>
    ''' KNX data is split into a read collection and a separate write collection of the same type,
    ''' next to the network settings collection above.
    ''' </summary>
    Public ConfigKNXDataR_Collect As ObservableCollection(Of clsConfigKNXData) = New ObservableCollection(Of clsConfigKNXData)
    ''' <summary>
    ''' Write-side KNX entries; adding here does not affect the read collection.
    ''' </summary>
    Public ConfigKNXDataW_Collect As ObservableCollection(Of clsConfigKNXData) = New ObservableCollection(Of clsConfigKNXData)

    ''' <summary>
    ''' Collection für die BeckhoffNET-Config
    ''' </summary>
    Public ConfigBeckhoff_Collect As ObservableCollection(Of clsConfigBeckhoffNet) = New ObservableCollection(Of clsConfigBeckhoffNet)

    ''' <summary>
    ''' Collection für BACnet Transports
    ''' </summary>
    Public ConfigBACnetTransport_Collect As ObservableCollection(Of clsBACnetTransport) = New ObservableCollection(Of clsBACnetTransport)

    ''' <summary>
    ''' Collection für BACnet Properties
    ''' </summary>
    Public ConfigBACnetProperty_Collect As ObservableCollection(Of clsBACnetProperty) = New ObservableCollection(Of clsBACnetProperty)

    ''' <summary>
    ''' Collection für BACnet Server Property
    ''' </summary>
    Public ConfigBACnetServerProperty_Collect As ObservableCollection(Of clsBACnetServerProperty) = New ObservableCollection(Of clsBACnetServerProperty)

    ' Api Defs
    Public ConfigApiClass_Collect As ObservableCollection(Of clsConfigApiClass) = New ObservableCollection(Of clsConfigApiClass)
    ''' <summary>
    ''' API classes and API methods are kept in two separate collections; nothing in the
    ''' declarations links a method to its class.
    ''' </summary>
    Public ConfigApiMethod_Collect As ObservableCollection(Of clsConfigApiMethod) = New ObservableCollection(Of clsConfigApiMethod)

    ' Variablen speichern die eigenen Config-Parameter
    Public ConfigUDPCMIRead_aktiv As Integer = 0
    ''' <summary>
    ''' The read and write ports both default to 5441, so the two UDPCMI directions share a port
    ''' number unless one is changed.
    ''' </summary>
    Public ConfigUDPCMIRead_port As Integer = 5441
    ''' <summary>
    ''' Integer, starting at 0, like the read value above.
    ''' </summary>
    Public ConfigUDPCMIWrite_aktiv As Integer = 0
    ''' <summary>
    ''' Same default as ConfigUDPCMIRead_port.
    ''' </summary>
    Public ConfigUDPCMIWrite_port As Integer = 5441
    ''' <summary>
    ''' Given in seconds, so the default of 60 means one minute.
    ''' </summary>
    Public ConfigUDPCMIWrite_ResendIntervalSeconds As Integer = 60

    ''' <summary>
    ''' Collection für interne Log-Dateien
    ''' </summary>
    Public ReadOnly HostLogs As ObservableCollection(Of clsHostLogMessage) = New ObservableCollection(Of clsHostLogMessage)

    ''' <summary>
    ''' Größe von HostLogs
    ''' </summary>
    Public HostLogLimit As Integer = 2500

    ''' <summary>
    ''' ThreadSaving Objekt
    ''' </summary>
    Protected ReadOnly _HostLogLock As New Object

    ''' <summary>
    ''' Collection für interne Background-Logs
    ''' </summary>
    Public ReadOnly BackgroundLogs As ObservableCollection(Of clsDateString) = New ObservableCollection(Of clsDateString)

    ''' <summary>
    ''' Größe von BackgroundLogs
    ''' </summary>
    Public BackgroundLogLimit As Integer = 1000

    ''' <summary>
    ''' ThreadSaving Objekt
    ''' </summary>
    Protected ReadOnly _BackgroundLogsLock As New Object


    ' ---- Basis DataKonfigs auf die sich ein Programm verlassen können soll ----
    Public xNetDKDateTime As clsDataKonfig
    ''' <summary>
    ''' Like xNetDKDateTime above, every clsDataKonfig field in this block has no initializer. Each
    ''' is Nothing until something assigns it, so code that may run before startup has assigned them
    ''' must allow for Nothing.
    ''' </summary>
    Public xNetDKJahr As clsDataKonfig
    Public xNetDKMonat As clsDataKonfig
    Public xNetDKTag As clsDataKonfig
    Public xNetDKStunde As clsDataKonfig
    Public xNetDKMinute As clsDataKonfig
    Public xNetDKSekunde As clsDataKonfig
    Public xNetDK100Ms As clsDataKonfig
    Public xNetDKPushIds As clsDataKonfig
    Public xNetDKDatum As clsDataKonfig
    Public xNetDKUhrzeitSekunde As clsDataKonfig
    Public xNetDKUhrzeitMinute As clsDataKonfig

    ''' <summary>
    ''' Two separate clsDataKonfig references under tick-related names, both Nothing until assigned.
    ''' </summary>
    Public xNetDKTicks As clsDataKonfig
    Public xNetDKTicksMinuten As clsDataKonfig

    ''' <summary>
    ''' One reference each for formulas, macros and rules, mirroring the CachedFormeln, CachedMacros
    ''' and CachedRegeln collections declared earlier.
    ''' </summary>
    Public xNetDKBWCountFormeln As clsDataKonfig
    Public xNetDKBWCountMacros As clsDataKonfig
    Public xNetDKBWCountRegeln As clsDataKonfig

    Public xNetDKUDPListCount As clsDataKonfig
    Public xNetDKDBStackCount As clsDataKonfig

    ''' <summary>
    ''' Error-related references for rules, macros and formulas, in the same three-way split as the
    ''' count fields above.
    ''' </summary>
    Public xNetDKRegelFehler As clsDataKonfig
    Public xNetDKMacroFehler As clsDataKonfig
    Public xNetDKFormelFehler As clsDataKonfig

    ''' <summary>
    ''' Five separate startup-related references, one without a number and four with 10, 30, 60 and
    ''' 300 in their names. All are Nothing until assigned.
    ''' </summary>
    Public xNetDKOnStartUp As clsDataKonfig
    Public xNetDKOnStartUp10 As clsDataKonfig
    Public xNetDKOnStartUp30 As clsDataKonfig
    Public xNetDKOnStartUp60 As clsDataKonfig
    Public xNetDKOnStartUp300 As clsDataKonfig

    ''' <summary>
    ''' Single reference under an IO-permission name; like the rest, Nothing until set.
    ''' </summary>
    Public xNetDKAllowIOs As clsDataKonfig

    Public xNetDKWetterLong As clsDataKonfig
    Public xNetDKWetterLat As clsDataKonfig
    Public xNetDKPush As clsDataKonfig

    ''' <summary>
    ''' One overall maintenance reference plus one each for rules, macros and formulas.
    ''' </summary>
    Public xNetDKWartungAll As clsDataKonfig
    Public xNetDKWartungRegeln As clsDataKonfig
    Public xNetDKWartungMacros As clsDataKonfig
    Public xNetDKWartungFormeln As clsDataKonfig

    Public xNetCGIReadxNetSiMon As clsDataKonfig

    ''' <summary>
    ''' Host status, user name and assembly version references, each assigned separately.
    ''' </summary>
    Public xNetDKHostStatus As clsDataKonfig
    Public xNetDKUserName As clsDataKonfig
    Public xNetDKHostAssemblyVersion As clsDataKonfig


    ''' <summary>
    ''' Activity-log reference; DoActivityLog and DoActivityLogDKChange below are the declared entry
    ''' points with related names.
    ''' </summary>
    Public xNetDKActivityLog As clsDataKonfig
    Public xNetDKCPUUsage As clsDataKonfig

    ''' <summary>
    ''' Viewer and config logging each have a main reference and a separate reference with "Aktiv"
    ''' in its name.
    ''' </summary>
    Public xNetDKLoggingViewer As clsDataKonfig
    Public xNetDKLoggingViewerAktiv As clsDataKonfig
    Public xNetDKLoggingConfig As clsDataKonfig
    Public xNetDKLoggingConfigAktiv As clsDataKonfig

    ''' <summary>
    ''' Debugger-related references, one per area named (version, macros, TA, KNX, ModBus).
    ''' </summary>
    Public xNetDKDebuggerVersion As clsDataKonfig
    Public xNetDKDebuggerShowMacros As clsDataKonfig
    Public xNetDKDebuggerTA As clsDataKonfig
    Public xNetDKDebuggerKNX As clsDataKonfig
    Public xNetDKDebuggerModBus As clsDataKonfig
    ''' <summary>
    ''' Connection information, compiler flags and two cancel-related references. DBWCancelMacros
    ''' and DBWCancelSingleMacro below are the declared methods with matching names.
    ''' </summary>
    Public xNetDKWSConnectionInformation As clsDataKonfig
    Public xNetDKCompilerFlags As clsDataKonfig
    Public xNetDKCancelMacros As clsDataKonfig
    Public xNetDKCancelSingleMacro As clsDataKonfig

    ' DK für Viewer - DK nicht gefunden 
    Public xNetDKViewerDkNotFound As clsDataKonfig

    ' zusätzliche DKs
    Public xNetTimerDateRun As clsDataKonfig

    ' DK für das Redundanz-Objekt
    Public xNetDKRedundanzIsMaster As clsDataKonfig

    ' xNet-Steuer-DKs
    Public xNetDebugLevel As clsDataKonfig

    ' Eigener Startup Log (Loglevel Startup)
    Public xNetStartUpLog As clsDataKonfig

    ' Eigener Pushversand von HostLogs
    Public xNetPushHostLogs As clsDataKonfig

    ' IO-Liste (SmartGrid)
    Public xSmartGrid As clsDataKonfig

    ' Code-Editor Config
    Public xNetMacroEditorConfig As clsDataKonfig

    ' Package Manager Config
    ' für Package-Loading
    Public xNetPackageManagerConfig As clsDataKonfig

    ' Binden UDP an eine bestimmte IP
    Public BindingIPs As String = ""

    ''' <summary>
    ''' Private fields with no initializers. The String ones start as Nothing, m_fehlerprot as False
    ''' and m_SystemUsageCPUUsageInterval as 0, and only code inside this class can read them.
    ''' </summary>
    Private _udplisten As String
    Private m_LabelColor As String
    Private m_AppBackground As String
    Private m_WetterInterval As String
    Private m_fehlerprot As Boolean
    Private m_vpl_visualisation As String
    Private m_WetterSammeln As String
    ''' <summary>
    ''' The only Long among these fields; every other interval setting in this block is a String.
    ''' </summary>
    Private m_SystemUsageCPUUsageInterval As Long
    ''' <summary>
    ''' Three String fields grouped for SMS settings, all Nothing until assigned.
    ''' </summary>
    Private m_SMSUser As String
    Private m_SMSPwd As String
    Private m_SMSCustID As String

    ' Allg. Emails
    Private m_email_host As String
    ''' <summary>
    ''' User, password, mailbox, port and SSL flag all stay Strings, so the consuming code must
    ''' convert them to numbers or booleans itself.
    ''' </summary>
    Private m_email_user As String
    Private m_email_pass As String
    Private m_email_box As String
    ''' <summary>
    ''' Because the port is a String, it has to be parsed before it can be used as a number.
    ''' </summary>
    Private m_email_port As String ' 25 = normal, 465 = ssl?
    Private m_email_ssl As String

    ''' <summary>
    ''' String fields, Nothing until assigned.
    ''' </summary>
    Private m_TDB As String
    Private m_MigInterval As String
    Private m_CachedIPs As String

    ''' <summary>
    ''' Each instance gets a fresh GUID. Guid.ToString gives 36 characters with hyphens, so the name
    ''' is "SiMon" plus those 36, 41 characters in total, and two cache instances never share it.
    ''' </summary>
    Public _UDPInstName As String = "SiMon" & Guid.NewGuid.ToString
    ''' <summary>
    ''' Private and separate from the public _UDPInstName and _MyInstName fields above.
    ''' </summary>
    Private m_InstName As String
    Private m_MigAktiv As String
    Private m_AllgMacro As String
    Private m_TargetDB As String

    ' abstract Definitions to avoid downstream referencing
    Public MustOverride Function ReturnExportFirstOrDefault(sName As String) As clsExport


    ''' <summary>
    ''' Paired with ReturnExportFirstOrDefault, this lets code holding only the base type look up a
    ''' clsExport by name and run it, with both behaviours supplied by the subclass.
    ''' </summary>
    Public MustOverride Sub DoExport(export As clsExport)

    ''' <summary>
    ''' Takes a plain message string; how and where it is logged is left to the subclass.
    ''' </summary>
    Public MustOverride Sub TryDKLog(LogMessage As String)

    ''' <summary>
    ''' Read-only and returned as a String, so callers needing a numeric port must convert it.
    ''' </summary>
    Public MustOverride ReadOnly Property SiMon_UDP_Sender_Port As String

    ''' <summary>
    ''' DontEncrypt defaults to False, so a caller passing only a directory path gets the encrypting
    ''' behaviour, whatever the subclass makes that mean.
    ''' </summary>
    Public MustOverride Sub InitDatenImport(DirPath As String, Optional DontEncrypt As Boolean = False)

    ''' <summary>
    ''' Declared without parameters or a return value, so any startup result has to reach callers
    ''' through the shared fields of this class.
    ''' </summary>
    Public MustOverride Sub StartupFunction()

    ''' <summary>
    ''' The optional custom date is passed as a String rather than a Date, so the implementation
    ''' decides how to read it.
    ''' </summary>
    Public MustOverride Sub DoActivityLogDKChange(_DKName As String, _fromValue As String, _toValue As String, Optional _CustomDate As String = "")

    Public MustOverride Sub DoActivityLog(_Wert As String, Optional _CustomDate As String = "")

    Public MustOverride Sub CheckImageCreation()

    ''' <summary>
    ''' Takes a message text and returns a String, so callers receive a new value rather than having
    ''' their argument changed in place.
    ''' </summary>
    Public MustOverride Function MeldungTextReplace(meldungsText As String) As String
    ''' <summary>
    ''' These Shared ReadOnly SecureStrings are built once, in declaration order, when the shared
    ''' fields of clsCacheBase are initialised, each through CryptWithSalt.ConvertToSecureString.
    ''' All instances share them, and the fields cannot be reassigned.
    ''' </summary>
    Public Shared ReadOnly AdminUser As SecureString = CryptWithSalt.ConvertToSecureString("xNet")
    Public Shared ReadOnly AdminPass As SecureString = CryptWithSalt.ConvertToSecureString("ADMIN_PASSWORD_PLACEHOLDER")
    Public Shared ReadOnly AdminPassWON As SecureString = CryptWithSalt.ConvertToSecureString("ADMIN_PASSWORD_WON_PLACEHOLDER")

    ''' <summary>
    ''' A pass and salt pair, created the same way as the admin values above and shared by all
    ''' instances.
    ''' </summary>
    Public Shared ReadOnly AES_Pass As SecureString = CryptWithSalt.ConvertToSecureString("AES_PASSWORD_PLACEHOLDER")
    Public Shared ReadOnly AES_Salt As SecureString = CryptWithSalt.ConvertToSecureString("AES_SALT_PLACEHOLDER")

    ''' <summary>
    ''' Returns Object, so the caller must cast the value to its expected type.
    ''' </summary>
    Public MustOverride Function Wert(sName As String) As Object
    Public MustOverride Sub MacroWetter(sName As String, longitude As String, latitude As String)
    Public MustOverride Sub ErrorLogForMacros(myEx As Exception)
    Public MustOverride Sub LogMacro(myS As String)
    Public MustOverride Sub LogErrorForRegeln(myex As Exception)


    ''' <summary>
    ''' A Default property makes the instance itself indexable. In VB, cache("name") calls
    ''' DKBeforeLastValue("name") without naming the property.
    ''' </summary>
    Default Public ReadOnly MustOverride Property DKBeforeLastValue(_sName As String) As Object
    ''' <summary>
    ''' Read-write property with many optional parameters. Defaults include CreateDK True, asTemp
    ''' True, history True, valuetyp 3 and onlyOnChange True, so a bare MacroWert("x") relies on all
    ''' of them. Only this overload has ViewerDK.
    ''' </summary>
    Public MustOverride Property MacroWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = 3, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0, Optional ViewerDK As Boolean = False) As Object
    ''' <summary>
    ''' Overload that takes the clsDataKonfig object directly instead of a name and the creation
    ''' options.
    ''' </summary>
    Public MustOverride Property MacroWert(_inputDK As clsDataKonfig) As Object
    ''' <summary>
    ''' Same optional parameters and defaults as the first MacroWert overload, except that ViewerDK
    ''' is absent.
    ''' </summary>
    Public MustOverride Property RegelWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = 3, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0) As Object

    Public MustOverride Sub UDPSend(stringToSend As String, targetport As Integer, targetIP As String, Optional LocalIP As String = "255.255.255.255", Optional Crypt As Integer = 0, Optional SourcePort As Integer = 0)
    ''' <summary>
    ''' Overload that targets by IP plus a name string instead of a port number.
    ''' </summary>
    Public MustOverride Sub UDPSend(stringToSend As String, targetip As String, sname As String)
    ''' <summary>
    ''' New receivers default to aktiv 1 and crypt 0, so they are created enabled and unencrypted
    ''' unless told otherwise.
    ''' </summary>
    Public MustOverride Sub UPDEmfaengerAnlegen(sname As String, ip As String, port As Integer, Optional refnames As String = "", Optional aktiv As Integer = 1, Optional crypt As Integer = 0)

    ''' <summary>
    ''' Returns a strctDBWResult; UserPass is optional, so a user can be updated without supplying a
    ''' password.
    ''' </summary>
    Public MustOverride Function DBWUpdateOrCreateSiMonUser(UserObj As clsUser, Optional UserPass As String = "") As strctDBWResult
    Public MustOverride Function DBWVerifyUser(username As String, userpass As String) As Boolean

    Public MustOverride Sub DBWCancelMacros()
    Public MustOverride Sub DBWCancelSingleMacro(sName As String)

    ''' <summary>
    ''' Headers and Contents are required. The tag, user and segment lists default to Nothing, so
    ''' the implementation must allow for any of them being absent.
    ''' </summary>
    Public MustOverride Function DBWSendOneSignalNotification(Headers As Dictionary(Of String, String),
                                                              Contents As Dictionary(Of String, String),
                                                              Optional Tags As List(Of String) = Nothing,
                                                              Optional Users As List(Of String) = Nothing,
                                                              Optional Segments As List(Of String) = Nothing) As Boolean


    ''' <summary>
    ''' All three release overloads take ByRef, so the implementation can replace or clear the
    ''' caller's variable.
    ''' </summary>
    Public MustOverride Sub DBWReleaseDBObject(ByRef someConnection As Common.DbConnection)
    Public MustOverride Sub DBWReleaseDBObject(ByRef someCommand As Common.DbCommand)
    Public MustOverride Sub DBWReleaseDBObject(ByRef someReader As Common.DbDataReader)
    ''' <summary>
    ''' Hands out provider-neutral System.Data.Common objects, so callers do not depend on a
    ''' specific database driver.
    ''' </summary>
    Public MustOverride Function DBWGetDBCommand() As Common.DbCommand
    Public MustOverride Function DBWGetDBParameter(paramName As String, paramValue As Object) As Common.DbParameter
    Public MustOverride Sub DBWSQLDeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection)
    ''' <summary>
    ''' The command comes back ByRef beside the reader. The caller can then release both through the
    ''' DBWReleaseDBObject overloads when done.
    ''' </summary>
    Public MustOverride Function DBWSQLExecuteReader(_statement As String, ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Common.DbDataReader
    ''' <summary>
    ''' ConnType defaults to ConfigConnection here and in the other DBWSQL methods, so leaving it
    ''' out targets that connection.
    ''' </summary>
    Public MustOverride Function DBWSQLExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection, Optional SQLParameters As List(Of Common.DbParameter) = Nothing) As Integer
    Public MustOverride Function DBWSQLExecuteNonQuery(ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
    ''' <summary>
    ''' Declared to return Integer, so any scalar result arrives as that type.
    ''' </summary>
    Public MustOverride Function DBWSQLExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection, Optional SQLParameters As List(Of Common.DbParameter) = Nothing) As Integer
    Public MustOverride Function DBWSQLExecuteScalar(ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer

    ''' <summary>
    ''' Subject defaults to "Kein Betreff" when not given.
    ''' </summary>
    Public MustOverride Sub SendMacroMail(bodyText As String, [to] As String, Optional subject As String = "Kein Betreff")

    ''' <summary>
    ''' Each sun calculation is declared twice, under a German and an English name with identical
    ''' signatures. Timezone defaults to Nothing in all of them.
    ''' </summary>
    Public MustOverride Function Sonnenaufgang(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
    Public MustOverride Function Sunrise(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
    Public MustOverride Function Sonnenuntergang(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
    Public MustOverride Function Sunset(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
    Public MustOverride Function Mittagszeit(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
    Public MustOverride Function Noon(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
    Public MustOverride Function Sonnenhoehe(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
    Public MustOverride Function SunHeight(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
    Public MustOverride Function Sonnenrichtung(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
    Public MustOverride Function SunDirection(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double

    ''' <summary>
    ''' In VB, Nothing for a Date parameter is Date.MinValue, so leaving out von and bis passes that
    ''' value. The mode defaults to SevenDays24HoursPerWeek and autocalc to 0. The later
    ''' load-profile methods find their target through the same lastgangSName.
    ''' </summary>
    Public MustOverride Sub ErzeugeLastgang(lastgangSName As String, refSName As String, Optional bez As String = "", Optional mode As clsLastgang.CalculationMode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek, Optional von As Date = Nothing, Optional bis As Date = Nothing, Optional autocalc As Int32 = 0)
    Public MustOverride Sub BerechneLastgang(lastgangSName As String)
    ''' <summary>
    ''' Returns a Double for the load profile named by lastgangSName at abfrageDatum.
    ''' </summary>
    Public MustOverride Function LastgangWert(lastgangSName As String, abfrageDatum As Date) As Double
    ''' <summary>
    ''' Takes the load-profile name and a second name for the diagram.
    ''' </summary>
    Public MustOverride Sub ErstelleDiagramm(lastgangSName As String, diagrammDKSName As String)

    ''' <summary>
    ''' Lookup by name that returns a clsDataKonfig.
    ''' </summary>
    Public MustOverride Function GetDKFromCacheBySname(_sname As String) As clsDataKonfig
    Public MustOverride Function GetFormelErg(_sname As String) As Object

    ''' <summary>
    ''' Defaults are method GET, no headers, no body and content type
    ''' application/x-www-form-urlencoded. Headers are a list of string pairs, so one name may
    ''' appear more than once.
    ''' </summary>
    Public MustOverride Function DBWHTTPRequest(_uri As String, Optional _method As String = "GET", Optional _header As List(Of (String, String)) = Nothing, Optional _stream() As Byte = Nothing, Optional _contentType As String = "application/x-www-form-urlencoded") As String
    ''' <summary>
    ''' Returns an IO.Stream, which the caller is expected to dispose.
    ''' </summary>
    Public MustOverride Function DBWFTPStream(_uri As String, _user As String, _pass As String) As IO.Stream

    Public MustOverride Function DBWgetFullInitInfo() As clsIniOutput

    ''' <summary>
    ''' Four overloads cover every mix of String or object for the data config and the macro.
    ''' skipIfRegistered defaults to True in each.
    ''' </summary>
    Public MustOverride Function DBWregisterMacroTrigger(dk As String, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
    Public MustOverride Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean
    Public MustOverride Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
    Public MustOverride Function DBWregisterMacroTrigger(dk As String, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean

    ''' <summary>
    ''' The same four String/object combinations as registration, but with no skip flag.
    ''' </summary>
    Public MustOverride Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro) As Boolean
    Public MustOverride Function DBWderegisterMacroTrigger(dk As String, macro As clsMacro) As Boolean
    Public MustOverride Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As String) As Boolean
    Public MustOverride Function DBWderegisterMacroTrigger(dk As String, macro As String) As Boolean

    ''' <summary>
    ''' Fügt der HostLogs-Collection einen Eintrag hinzu
    ''' </summary>
    Public MustOverride Sub AddHostLogMessage(message As String, Optional timestamp As Date? = Nothing)

    ''' <summary>
    ''' HostLogs is ReadOnly, so the collection reference cannot be swapped. Clearing has to empty
    ''' the existing collection, and subclasses can take the Protected _HostLogLock while doing so.
    ''' </summary>
    Public MustOverride Sub ClearHostLogMessages()

End Class ' clsCacheBase
