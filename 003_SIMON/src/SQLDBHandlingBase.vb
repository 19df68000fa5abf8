' Abstract base for the host's database handlers. It declares the storage operations a concrete
' database must supply, such as table creation, schema version steps, history queries and the
' load, write and delete calls for each configuration object. It also supplies the shared runtime
' around them. The constructor builds the caches and queues, then calls the derived hook. When
' asked, it creates the tables, fills the caches from xnsystem, the data configs and the load
' profiles, and starts one background thread that drains the DB stack. DB stack items pass from a
' BlockingCollection, which wraps a ConcurrentQueue, to ExecuteDBStackItem on connections that
' thread keeps open. Websocket frames from the server and from the router link are routed by their
' lowercase message name through a handler table built once in the constructor.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports SIMON.clsINIClass
Imports PelnoVia
Imports System.Data.Common
Imports System.Timers
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common
Imports WebSockets.Server
Imports WebSockets.Client

Partial Public MustInherit Class SQLDBHandlingBase

    ''' <summary>
    ''' Created empty in the constructor. Being a ConcurrentDictionary, it can be read and written
    ''' from several threads without a lock.
    ''' </summary>
    Public DKChangedList As ConcurrentDictionary(Of String, String)
    Public BilderDestPath As String

    ''' <summary>
    ''' Created empty in the constructor. LoadCaches replaces it with what LoadAllLastgaenge
    ''' returns, unless that is Nothing.
    ''' </summary>
    Public LastgangCollection As BlockingCollection(Of clsLastgang)
    <Obsolete("Not used anymore")>
    Public MessageCollectionUDPSend As ObservableCollection(Of String)
    ''' <summary>
    ''' Created empty in the constructor; a BlockingCollection, so Take on an empty list waits
    ''' instead of failing.
    ''' </summary>
    Public SiMonUDPList As BlockingCollection(Of clsSiMonInstanz)

    Private _SysUDPSend As String

    Public _NoHistory As Boolean
    Public _BroadcastIP As String
    Public _ViewerDKList As List(Of String)

    Public DebugLevel As clsDataKonfig
    Public DateTimeDK As clsDataKonfig


    ''' <summary>
    ''' The two send ports are fixed, so every instance uses the same pair; the viewer port is the
    ''' host port plus one.
    ''' </summary>
    Public Const SiMon_UDP_Port_Send_ForViewer As Integer = 18978
    Public Const SiMon_UDP_Port_Send_ForHost As Integer = 18977

    Dim doReset As Boolean

    Dim lastReceivedViewerPing As Double
    Private Const MaxDBStackCount As Long = 20000

    ''' <summary>
    ''' Set only by StartWebsocket, and only when a router address is given. Otherwise it stays
    ''' Nothing, which StopWebsocket allows for with "?.".
    ''' </summary>
    Public routerClient As clsWSClientHostRouter
    Public routerIP As String
    ''' <summary>
    ''' The port kept as text; the client itself is handed the Integer.
    ''' </summary>
    Public routerPort As String
    ''' <summary>
    ''' StartWebsocket sets this to "router", the path segment of the router's websocket address.
    ''' </summary>
    Public routerChannel As String

    Public redundanzClient As clsWSClient

    Public xNetDKRedundanzIsMaster As clsDataKonfig


    Public AES_Pass As Security.SecureString
    Public AES_Salt As Security.SecureString


    Public AdminUser As Security.SecureString
    Public AdminPass As Security.SecureString

    Public AdminPassWON As Security.SecureString
    Public DBAdminUser As Security.SecureString
    Public DBAdminPass As Security.SecureString

    Public _InstTyp As clsSiMonInstanz.InstanzTyp

    Public xNetAES As CryptWithSalt
    ''' <summary>
    ''' Created in the constructor next to ActivePunchThroughs.
    ''' </summary>
    Public ActivePunchThroughLock As Object
    ''' <summary>
    ''' An ObservableCollection is not thread-safe. StopWebsocket therefore walks a ToList copy of
    ''' it, not the live collection.
    ''' </summary>
    Public ActivePunchThroughs As ObservableCollection(Of clsActivePunchThrough)
    ''' <summary>
    ''' Created and started by StartWebsocket; Nothing until then, and StopWebsocket allows for
    ''' that.
    ''' </summary>
    Public _MyWebServer As WebServer
    Private _tcpPunchLogger As WebSocketLogger



    ''' <summary>
    ''' StartWebsocket sets this and m_AllowedCrossNetworks to the same allowedNetworks text, "*"
    ''' when the caller gives none.
    ''' </summary>
    Private m_router_allowednetworks As String
    Private m_TNetwork As String
    Private m_AllowedCrossNetworks As String
    ''' <summary>
    ''' The xnsystem "tudp" text, reread by every LoadCaches.
    ''' </summary>
    Private _CachedIPs As String

    Private _RedundanzIP As String

    ''' <summary>
    ''' Set first in the constructor, so the derived hook and everything after it can read
    ''' FullInitInfo.
    ''' </summary>
    Private _FullInitInfo As clsIniOutput

    ''' <summary>
    ''' ReadOnly, so only the constructor can assign it. If building the table throws, the
    ''' constructor's Catch logs the error and the field stays Nothing.
    ''' </summary>
    Private ReadOnly _DelegateDictionary As Dictionary(Of String, WebsocketMessageHandler)

    Private Shared ReadOnly _LockObj As Object = New Object()

    ''' <summary>
    ''' A call with only dk binds to this overload. VB prefers the candidate that needs no default
    ''' for an optional parameter over the one below.
    ''' </summary>
    Public MustOverride Function GetHistoryValueCount(dk As clsDataKonfig) As Integer
    Public MustOverride Function GetHistoryValueCount(dk As clsDataKonfig, Optional Von As DateTime = Nothing, Optional Bis As DateTime = Nothing) As Integer

    Public MustOverride Function GetHistoryValuesSingleString(ByVal ID As Long, ByVal Von As DateTime, ByVal Bis As DateTime) As String


    ''' <summary>
    ''' The DB stack consumer calls this whenever one of its two connections is missing or not open.
    ''' </summary>
    Public MustOverride Function GetNewConnection(ConnType As DBConnectionType) As DbConnection
    Public MustOverride Function GetNewConnectionString(ConnType As DBConnectionType) As String
    ''' <summary>
    ''' The connection is passed ByRef, so an override can clear the caller's variable. The consumer
    ''' calls this with a Nothing connection on its first item, so an override has to accept
    ''' Nothing.
    ''' </summary>
    Public MustOverride Sub ReleaseDBObject(ByRef someConnection As DbConnection)
    Public MustOverride Sub ReleaseDBObject(ByRef someCommand As DbCommand)
    Public MustOverride Sub ReleaseDBObject(ByRef someReader As DbDataReader)

    Private __InstName As String
    Private __InstNameSave As String

    Private _DBVersion As String

    Private _StartUpTime As DateTime

#Region "DB Stack"
    ''' <summary>
    ''' Table creation for each database; the constructor reaches these through
    ''' alleTabellenInDBanlegenNew before it loads any cache.
    ''' </summary>
    Public MustOverride Sub alleTabellenInConfigDBanlegenNew()
    Public MustOverride Sub alleTabellenInHistoryDBanlegenNew()
    Public MustOverride Function GibtsTabelleNew(tabelle_name As String, ByVal conntype As DBConnectionType) As Integer

    ''' <summary>
    ''' The backing store of the blocking collection below. Items must be added through the blocking
    ''' collection: one put straight into this queue is not counted by BlockingCollection and does
    ''' not wake the consumer.
    ''' </summary>
    Private __myDBStackNew As ConcurrentQueue(Of DBStackStructNew)
    ''' <summary>
    ''' Wraps the queue above, so the consumer takes items first in, first out.
    ''' </summary>
    Private __myDBStackNewAsBlockingCollection As BlockingCollection(Of DBStackStructNew)

    ''' <summary>
    ''' Obsolete with the error flag set, so any call to it fails to compile. Being MustOverride, a
    ''' derived class still has to implement it.
    ''' </summary>
    <Obsolete("Should not be used, use ExecuteDBStackItem(myItem As DBStackStructNew, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateOutput As Boolean) As Integer", True)>
    Public MustOverride Function ExecuteDBStackItem(ByVal myItem As DBStackStructNew) As Integer
    ''' <summary>
    ''' The consumer calls this with connections it keeps from item to item. If an override closes
    ''' one, a new one is opened before the next item. GenerateExOutput is ByRef, and the consumer
    ''' passes the same variable each time, so a value set here carries over to later items.
    ''' </summary>
    Public MustOverride Function ExecuteDBStackItem(ByVal myItem As DBStackStructNew, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

    ''' <summary>
    ''' A wert typed As String binds to this exact overload and so fails to compile. Callers must
    ''' pass wert typed As Object to reach the overload below.
    ''' </summary>
    <Obsolete("Should not be used, use schreibeDataKonfigLastValueBySName(sName As String, wert As Object, datum As DateTime, conn As DbConnection, ByRef GenerateExOutput As Boolean)", True)>
    Public MustOverride Sub schreibeDataKonfigLastValueBySName(ByVal sName As String, ByVal wert As String, ByVal datum As DateTime, ByVal conn As DbConnection, ByRef GenerateExOutput As Boolean)
    Public MustOverride Sub schreibeDataKonfigLastValueBySName(ByVal sName As String, ByVal wert As Object, ByVal datum As DateTime, ByVal conn As DbConnection, ByRef GenerateExOutput As Boolean)


    ''' <summary>
    ''' LoadCaches replaces the whole dictionary. Code that kept the old reference goes on seeing
    ''' the old entries after a reload.
    ''' </summary>
    Private __newDataConfigCache As ConcurrentDictionary(Of String, clsDataKonfig)

#End Region

#Region "UpdateVersion"

    ''' <summary>
    ''' Schema steps from one version to the next; output is ByRef, so each step hands its result
    ''' back through the caller's variable.
    ''' </summary>
    Public MustOverride Sub DBUpdate100_101(ByRef output As Integer)
    Public MustOverride Sub DBUpdate101_102(ByRef output As Integer)
    Public MustOverride Sub DBUpdate102_103(ByRef output As Integer)
    Public MustOverride Sub DBUpdate103_104(ByRef output As Integer)
    Public MustOverride Sub DBUpdate104_105(ByRef output As Integer)
    Public MustOverride Sub DBUpdate105_106(ByRef output As Integer)
    Public MustOverride Sub DBUpdate106_107(ByRef output As Integer)
    Public MustOverride Sub DBUpdate107_108(ByRef output As Integer)
    Public MustOverride Sub DBUpdate108_109(ByRef output As Integer)
    Public MustOverride Sub DBUpdate109_1010(ByRef output As Integer)

#End Region


    Public Event RestartHostRequested As EventHandler(Of EventArgs)
    Public Event ReloadHostRequested As EventHandler(Of EventArgs)
    Public Event ExportRequested As ExportRequestedEventHandler
    Public Event ExportByNameRequested As ExportRequestedByNameEventHandler
    ''' <summary>
    ''' Provider-specific factories, so code in this class can build commands and parameters without
    ''' naming a database provider.
    ''' </summary>
    Public MustOverride Function GetDBCommand() As DbCommand
    Public MustOverride Function GetDBParameter(ByVal name As String, ByVal value As Object) As DbParameter
    Private CountOfDBStackLockObj As Object
    Private _CountOfDBStack As Long

    Public XNSystemToCrypt As List(Of String)
#Region "DB operations"
    ' Muss von der abgeleiteten Klasse implementiert werden

    Public MustOverride Sub DeleteAllFromTable(ByVal tablename As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.ConfigConnection)

    ''' <summary>
    ''' commandobj is ByRef, so the implementation can hand back the command it used for the reader.
    ''' </summary>
    Public MustOverride Function DoExecuteReader(ByVal _statement As String, ByRef commandobj As DbCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As DbDataReader
    Public MustOverride Function DoExecuteNonQuery(ByVal _statement As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.ConfigConnection, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer 'int
    ''' <summary>
    ''' Overloads taking a prepared command, for callers that built it with GetDBCommand and
    ''' GetDBParameter.
    ''' </summary>
    Public MustOverride Function DoExecuteNonQuery(ByRef commandobj As DbCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer 'int
    Public MustOverride Function DoExecuteScalar(ByVal _statement As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.ConfigConnection, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer 'int
    Public MustOverride Function DoExecuteScalar(ByRef commandobj As DbCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer 'int

    ' HistoryValues
    Public MustOverride Function HandleFormattedHistoryValueQuery(ByVal ID As Long, query As String, mode As clsLastgang.CalculationMode) As List(Of LastgangHistoryValue)
    Public MustOverride Function LoadAllWerteByDataKonfig(ByVal ID As Long, Optional ByVal Upload As Boolean = False, Optional ByVal TOP As Long = 0) As ObservableCollection(Of clsValueDate)
    Public MustOverride Function LoadAllWerteByDataKonfigAndREALTime(ByVal ID As Long, ByVal Von As DateTime, ByVal Bis As DateTime) As List(Of clsValueDate)
    Public MustOverride Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ByVal ID As Long, ByVal Von As DateTime, ByVal Bis As DateTime) As String
    Public MustOverride Function LoadWerteByDataKonfigAndTop(ByVal ID As Long, Optional ByVal TOP As Long = 0) As ObservableCollection(Of clsWertMig)
    Public MustOverride Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(IDs() As Long, Von As Date, Bis As Date) As String
    Public MustOverride Function LoadFormattedHistoryByDKIDWithinTimeframe(ByVal ID As Long, Modus As clsLastgang.CalculationMode, Von As Date, Bis As Date) As List(Of LastgangHistoryValue)
    Public MustOverride Function DeleteHistoryValuesForDBCleaner(ByVal ID As Long, ByVal valueTable As String, ByVal valuesToKeep As Long) As Integer
#End Region


#Region "clsConfigApiClass"

    Public MustOverride Function schreibeConfigApiClass(ByVal Config As clsConfigApiClass) As Integer
    Public MustOverride Function schreibeConfigApiMethod(ByVal Config As clsConfigApiMethod) As Integer
    Public MustOverride Function readConfigApiClassFromDB() As ObservableCollection(Of clsConfigApiClass)
    Public MustOverride Function readConfigApiMethodFromDB() As ObservableCollection(Of clsConfigApiMethod)
#End Region

#Region "clsBACnetProperty"
    Public MustOverride Function readConfigBACnetPropfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsBACnetProperty)
    Public MustOverride Function readConfigBACnetTransportfromDB() As ObservableCollection(Of clsBACnetTransport)
    Public MustOverride Function readConfigBACnetServerPropfromDB() As ObservableCollection(Of clsBACnetServerProperty)
    Public MustOverride Function readConfigBACnetServerBBMDfromDB() As List(Of String)
#End Region

#Region "clsBasicUDP"
    Public MustOverride Function DeleteBasicUDPBySName(ByVal sName As String) As Boolean
    Public MustOverride Function LoadBasicUDP() As ObservableCollection(Of clsBasicUDP)
    Public MustOverride Function schreibeBasicUDP(ByVal Data As clsBasicUDP) As Integer
#End Region

#Region "BECKHOFF"
    Public MustOverride Function ReadConfigBeckhoffFromDB() As ObservableCollection(Of clsConfigBeckhoffNet)
#End Region

#Region "Bilder"
    Public MustOverride Function schreibeBild(ByVal Bild As clsBilder) As Integer
    Public MustOverride Function newBildID() As Long
    Public MustOverride Function DeleteBildByID(ByVal ID As Long) As Boolean
    Public MustOverride Function LoadBilder(Optional ByVal Upload As Boolean = False, Optional withBinary As Boolean = False) As ObservableCollection(Of clsBilder)
    Public MustOverride Function LoadBildWithBinaryByID(_id As Long) As clsBilder
#End Region

#Region "clsConfigCMICGIDATA&INET&UDP"
    Public MustOverride Function schreibeConfigCMICGIDATA(ByVal Config As clsConfigCMICGIDATA) As Integer
    Public MustOverride Function schreibeConfigCMICGINET(ByVal Config As clsConfigCMICGINET) As Integer
    Public MustOverride Sub schreibeUDPCMI(ByVal UDPCMI As clsConfigUDPCMI, ByVal table As clsConfigUDPCMI.CMIReadWrite)
    Public MustOverride Function readConfigCMICGINETfromDB() As ObservableCollection(Of clsConfigCMICGINET)
    Public MustOverride Function readConfigUDPCMIWRITEfromDB() As ObservableCollection(Of clsConfigUDPCMI)
    Public MustOverride Function readConfigCMICGIDATAfromDB() As ObservableCollection(Of clsConfigCMICGIDATA)
    Public MustOverride Function readConfigUDPCMIREADfromDB() As ObservableCollection(Of clsConfigUDPCMI)
#End Region

#Region "clsDataKonfig"

    ' Schreibt ein DataKonfigItem in die DB
    Public MustOverride Function schreibeDataKonfig(ByVal DK As clsDataKonfig, ByVal LoadCache As Boolean) As Integer
    Public MustOverride Function schreibeDKFurDKBaseTool(ByVal DKList As ObservableCollection(Of clsDataKonfig)) As Integer
    Public MustOverride Function schreibeDataKonfigLoop(ByVal DKList As ObservableCollection(Of clsDataKonfig), ByVal LoadCache As Boolean) As Integer
    Public MustOverride Function schreibeDataKonfigLoopBySName(ByVal DKList As ObservableCollection(Of clsDataKonfig), ByVal LoadCache As Boolean) As Integer

    Public MustOverride Sub schreibeDataKonfigLastValueBySName(ByVal sName As String, ByVal wert As String, ByVal datum As DateTime)
    Public MustOverride Sub schreibeDataKonfigBySName(ByVal DK As clsDataKonfig)
    Public MustOverride Function schreibeDataKonfigBySNameWithoutReloadWithLastValue(ByVal DK As clsDataKonfig) As Long
    Public MustOverride Function schreibeDataKonfigsBySNameWithoutReloadWithLastValue(ByVal DKs As List(Of clsDataKonfig)) As Dictionary(Of clsDataKonfig, Long)
    Public MustOverride Function schreibeDataKonfigBySNameWithoutReloadWithLastValueOnlyOnInsert(ByVal DK As clsDataKonfig) As Long
    Public MustOverride Function schreibeDataKonfigBySNameWithoutReload(ByVal DK As clsDataKonfig) As Long

    Public MustOverride Function schreibeDataKonfigBySNameWithoutReloadForWeatherDataK(ByVal DK As clsDataKonfig) As Long

    Public MustOverride Function getIDbySName(ByVal sName As String) As Integer

    Public MustOverride Function DeleteDataKonfig(ByVal sName As String) As Boolean

    Public MustOverride Function LoadDataKonfigByID(ByVal ID As Long) As clsDataKonfig
    Public MustOverride Function LoadDataKonfigsByDataKonfigs(ByVal DKColl As ObservableCollection(Of String), Optional WCFWithDate As Boolean = False) As ObservableCollection(Of clsDataKonfig)
    Public MustOverride Function LoadDataKonfigBySName(ByVal sName As String) As clsDataKonfig
    Public MustOverride Function LoadDataKonfigByDatum(ByVal _datum As DateTime) As BlockingCollection(Of clsDataKonfig)
    Public MustOverride Function LoadDataKonfig() As ConcurrentDictionary(Of String, clsDataKonfig)
    Public MustOverride Sub schreibeDataKonfigBlobLastValueBySName(ByVal sName As String, ByVal wert As String, ByVal datum As DateTime)
    Public MustOverride Function LoadBlobValues(ByRef CachedDKs As ConcurrentDictionary(Of String, clsDataKonfig)) As ConcurrentDictionary(Of String, clsDataKonfig)
    Public MustOverride Function DKChange(ByRef dkobj As clsDataKonfig, ByVal ChangeName As clsDataKonfig.enumDKProperties, ByVal ChangeValue As Object, Optional PushChange As Boolean = True) As Boolean
#End Region


#Region "clsExport"
    Public MustOverride Function schreibeExport(ByVal Export As clsExport) As Integer
    Public MustOverride Function schreibeExportDataKonfig(ByVal Export As clsExportDataKonfigs) As Integer
    Public MustOverride Sub LoescheExport(ByVal sName As String)
    Public MustOverride Sub LoescheExportDataKonfigs(ByVal sName As String)
    Public MustOverride Sub LoescheExportDataKonfigsByID(ByVal ID As Long)
    Public MustOverride Function LoadExports() As ObservableCollection(Of clsExport)
    Public MustOverride Function LoadExportDataKonfigs(ByVal refExport As String) As ObservableCollection(Of clsExportDataKonfigs)
#End Region

#Region "clsFilterIN"
    Public MustOverride Function LoadFilterIN() As ObservableCollection(Of clsFilterIN)
    Public MustOverride Sub LoescheFilterIN(ByVal ID As Long)
    Public MustOverride Function schreibeFilterINByID(ByVal Filter As clsFilterIN) As Integer
#End Region

#Region "clsFormel"
    Public MustOverride Function LoadFormeln(Optional ByVal Upload As Boolean = False) As ObservableCollection(Of clsFormel)

    Public MustOverride Sub LoescheFormel(ByVal sName As String)

    Public MustOverride Function schreibeFormelBySName(ByVal Formel As clsFormel) As Integer
    Public MustOverride Function schreibeFormel(ByVal Formel As clsFormel) As Integer
#End Region

#Region "clsConfigKNXNet"
    Public MustOverride Function readConfigKNXNETfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigKNXNet)
#End Region

#Region "clsConfigKNXDataR"
    Public MustOverride Function readConfigKNXrfromDB() As ObservableCollection(Of clsConfigKNXData)
#End Region

#Region "clsConfigKNXDataW"
    Public MustOverride Function readConfigKNXwfromDB() As ObservableCollection(Of clsConfigKNXData)
#End Region


#Region "clsLastgang"

    Public MustOverride Function schreibeLastgang(ByRef Lastgang As clsLastgang) As Long
    Public MustOverride Function LoadAllLastgaenge() As BlockingCollection(Of clsLastgang)
    Public MustOverride Function LoadSingleLastgang(ByVal sname As String) As clsLastgang
#End Region

#Region "clsMacro"
    Public MustOverride Function LoadMacroVorlagen() As ObservableCollection(Of clsMacroVorlage)
    Public MustOverride Function LoadMacros(ByVal nurAktiv As Boolean) As ObservableCollection(Of clsMacro)

    Public MustOverride Sub LoescheMacroVorlage(ByVal sName As String)
    Public MustOverride Sub LoescheMacro(ByVal sName As String)

    Public MustOverride Function schreibeMacroVorlageForImport(ByVal MacroVorlage As clsMacroVorlage) As Integer
    Public MustOverride Function schreibeMacroVorlage(ByVal MacroVorlage As clsMacroVorlage) As Integer
    Public MustOverride Function SchreibeMacro(ByVal Macro As clsMacro) As Integer
    Public MustOverride Function schreibeMacroForImport(ByVal Macro As clsMacro) As Integer

#End Region

#Region "clsMail"
    Public MustOverride Sub LoescheMail(ByVal sName As String)
    Public MustOverride Function schreibeMail(ByVal Mail As clsMail) As Integer
    Public MustOverride Function schreibeMailForImport(ByVal Mail As clsMail) As Integer
    Public MustOverride Function LoadAllMailing() As ObservableCollection(Of clsMail)

#End Region

#Region "clsMeldung"
    Public MustOverride Function schreibeMeldung(ByVal Meldung As clsMeldung) As Integer
    Public MustOverride Function LoadMeldungen(Optional ByVal Upload As Boolean = False) As ObservableCollection(Of clsMeldung)
    Public MustOverride Sub LoescheMeldung(ByVal sName As String)
#End Region

#Region "clsConfigModBus"

    Public MustOverride Function schreibeConfigNModBusSlave(ByVal config As clsConfigNModbusSlave) As Integer
    Public MustOverride Function schreibeConfigNModBusMaster(ByVal Config As clsConfigNModBusMaster) As Integer

    Public MustOverride Function readConfigModBusMaster(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigNModBusMaster)
    Public MustOverride Function readConfigModBusSlave() As ObservableCollection(Of clsConfigNModbusSlave)
    Public MustOverride Function readConfigModBustSlaveDKAddr(ByVal refObj As clsConfigNModbusSlave) As ObservableCollection(Of clsConfigNModbusDKAddr)

#End Region

#Region "clsNeuralNet"
    Public MustOverride Function LoadNeuralNetConfig() As ObservableCollection(Of clsConfigNeuralNet)
    Public MustOverride Function schreibeNeuralNetwork(ByVal NeuralNet As clsConfigNeuralNet) As Integer
    Public MustOverride Function schreibeNeuralNetworkTrainTime(ByVal NeuralNet As clsConfigNeuralNet) As Integer
    Public MustOverride Function schreibeNeuralNetworkConfigData(ByVal NeuralNet As clsConfigNeuralNet) As Integer
#End Region

#Region "clsConfigOPC"
    Public MustOverride Function readConfigOPCClient() As ObservableCollection(Of clsConfigOPCClient)
    Public MustOverride Function readConfigOPCClientReadAdd(ByVal refsname As String) As ObservableCollection(Of clsConfigOPCClientItem)
    Public MustOverride Function readConfigOPCClientWriteAdd(ByVal refsname As String) As ObservableCollection(Of clsConfigOPCClientItem)
#End Region

#Region "clsRegelDetail&Erg"

    Public MustOverride Function LoadRegelnDetail(Optional ByVal refsName As String = "") As ObservableCollection(Of clsRegelDetail)
    Public MustOverride Function LoadRegelnErg(Optional ByVal refsName As String = "") As ObservableCollection(Of clsRegelErg)
    Public MustOverride Function LoadRegeln(Optional ByVal WithDetail As Boolean = True) As ObservableCollection(Of clsRegel)

    Public MustOverride Sub LoescheRegelDetail(ByVal ID As Long)
    Public MustOverride Sub LoescheRegelErg(ByVal ID As Long)
    Public MustOverride Sub LoescheRegelDetail(ByVal sName As String)
    Public MustOverride Sub LoescheRegelErg(ByVal sName As String)

    Public MustOverride Function schreibeRegelDetail(ByVal Regel As clsRegelDetail) As Long
    Public MustOverride Function schreibeRegelErg(ByVal Regel As clsRegelErg) As Long
    Public MustOverride Function schreibeRegelErgTry(ByVal Regel As clsRegelErg) As Long
    Public MustOverride Function schreibeRegelDetailBySName(ByVal Regel As clsRegelDetail) As Long
    Public MustOverride Sub LoescheRegel(ByVal sName As String)
    Public MustOverride Function schreibeRegelBySName(ByVal Regel As clsRegel) As Integer
    Public MustOverride Function schreibeRegel(ByVal Regel As clsRegel) As Integer

#End Region

#Region "clsS7"
    Public MustOverride Function LoadS7() As ObservableCollection(Of clsConfigS7Base)
    Public MustOverride Function LoadS7WriteConfig(ByVal refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7WriteConfig)
    Public MustOverride Function LoadS7ReadBase(ByVal refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7ReadMainConfig)
    Public MustOverride Function LoadS7ReadConfig(ByVal refsname As String, ByVal refdbnumber As Integer, ByRef Parent As clsConfigS7ReadMainConfig) As ObservableCollection(Of clsConfigS7ReadSubConfig)
    Public MustOverride Function schreibeS7BySName(ByVal S7Main As clsConfigS7Base) As Integer
    Public MustOverride Function schreibeS7WriteConfig(ByVal WriteConfigs As ObservableCollection(Of clsConfigS7WriteConfig)) As Integer
    Public MustOverride Function schreibeS7ReadBase(ByVal ReadBase As ObservableCollection(Of clsConfigS7ReadMainConfig)) As Integer
    Public MustOverride Function schreibeS7ReadSub(ByVal ReadBase As ObservableCollection(Of clsConfigS7ReadSubConfig)) As Integer

#End Region

#Region "clsSchema"
    Public MustOverride Function GetSchemaInfo(ByVal menuRef As Long) As clsSchema

    Public MustOverride Function schreibeSchema(ByVal Schema As clsSchema) As Integer
    Public MustOverride Function schreibeSchemaWithRet(ByVal Schema As clsSchema) As clsSchema

    Public MustOverride Sub LoescheSchema(ByVal ID As Long)
    Public MustOverride Function DeleteSchemaBySName(sName As String) As Boolean

    Public MustOverride Function LoadSchemataBySchema(ByVal Schema As clsSchema) As clsSchema

    Public MustOverride Function LoadSchemata(Optional BackUP As Boolean = False, Optional ByVal isOnline As Boolean = False) As ObservableCollection(Of clsSchema)

    Public MustOverride Function LoadSchemataXAML(Optional BackUP As Boolean = False, Optional ByVal isOnline As Boolean = False) As ObservableCollection(Of clsSchemaXAML)
    Public MustOverride Function schreibeSchemaXAML(ByVal SchemaXAML As clsSchemaXAML) As Integer
    ''' <summary>
    ''' The schemas whose includes this thread is filling in. An include naming one of them, so a
    ''' schema that includes itself directly or through another, is left empty.
    ''' </summary>
    <ThreadStatic> Protected Shared _SchemaIncludeChain As HashSet(Of String)

    ''' <summary>
    ''' Puts sName into _SchemaIncludeChain and tells whether includeName may be loaded, that is,
    ''' whether it is not in the chain. The loader takes sName out again in its Finally.
    ''' </summary>
    Protected Shared Function EnterSchemaInclude(sName As String, includeName As String) As Boolean
        ' Created here and not where the field is declared: a ThreadStatic field starts as Nothing
        ' on every thread, so each thread builds its own set on first use.
        If _SchemaIncludeChain Is Nothing Then _SchemaIncludeChain = New HashSet(Of String)
        ' HashSet.Add leaves the set unchanged for a name it already holds, so each schema is in
        ' the chain at most once.
        _SchemaIncludeChain.Add(sName)
        ' Example: loading A, which includes B, adds A, and B is allowed. Inside B, an include of
        ' A finds A in the chain and returns False. An include naming the schema itself also
        ' returns False, because sName was added just before the check.
        Return Not _SchemaIncludeChain.Contains(includeName)
    End Function
    Public MustOverride Function LoadSchemaXAMLBySName(ByVal sName As String, ByRef _titel As String) As String
    Public MustOverride Function LoadSchemaXAMLBySNameAsClass(ByVal sName As String) As clsSchemaXAML
    Public MustOverride Function LoadAllSchemaXAML() As ObservableCollection(Of clsSchemaXAML)


#End Region

#Region "clsConfigSNMP"
    Public MustOverride Function readConfigSNMP() As ObservableCollection(Of clsConfigSNMPManager)
    Public MustOverride Function readConfigSNMPReadAdd(ByVal refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)
    Public MustOverride Function readConfigSNMPWriteAdd(ByVal refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)
#End Region

#Region "clsUser"

    Public MustOverride Function UserLogin(ByVal USER As clsUser) As Long
    Public MustOverride Function UserLoginWithUserReturning(ByVal Benutzername As String, ByVal Passwort As String) As clsUser

    Public MustOverride Function schreibeUser(ByVal User As clsUser) As Integer
    Public MustOverride Function schreibeUserByUsername(ByVal User As clsUser) As Integer


    Public MustOverride Function schreibeUserIDRet(ByVal User As clsUser) As Long
    Public MustOverride Function DeleteUserByID(ByVal ID As Long) As Boolean

    Public MustOverride Function LoadUser(Optional ByVal Upload As Boolean = False) As ObservableCollection(Of clsUser)

#End Region

#Region "clsWWWSchema"
    Public MustOverride Function DeleteWWWSchemaBySName(ByVal sName As String) As Boolean
    Public MustOverride Function LoadWWWSchemataBySName(ByVal sName As String) As clsWWWSchema
    Public MustOverride Function LoadWWWSchemata(Optional ByVal isOnline As Boolean = False) As ObservableCollection(Of clsWWWSchema)
    Public MustOverride Function schreibeWWWSchema(ByVal Schema As clsWWWSchema) As Integer
#End Region

#Region "clsXNSystem"
    ''' <summary>
    ''' Omitting ConnType uses DBConnectionType.ConfigConnection, as in the DB operations above.
    ''' </summary>
    Public MustOverride Function schreibeXNSystem(ByVal xnSys As clsXNSystem, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
    Public MustOverride Function LoadXNSystem(Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As ObservableCollection(Of clsXNSystem)
    Public MustOverride Function ReadTableXNSystemVarTXT(ByVal _bez As String, Optional ByVal _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As String
    Public MustOverride Function ReadFromXNSystem(ByVal _bez As String, Optional ByVal _defautlValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As String
    Public MustOverride Sub updatexnsystem(ByVal _name As String, ByVal _value As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection)

    Public MustOverride Function setDBVersion(ByVal _newVersion As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
    Public MustOverride Function getDBVersion(Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As clsXNSystem
#End Region

#Region "Init"
    ''' <summary>
    ''' Keeps initInfo as FullInitInfo, creates the caches and queues, lets the derived database set
    ''' its own values (CustomInitBeforeBaseInit) and, when CallBaseInit is set, creates or upgrades
    ''' both databases, reads the DB version and the cached settings, fills the caches and starts the
    ''' DB stack consumer.
    ''' </summary>
    Public Sub New(initInfo As clsIniOutput, CallBaseInit As Boolean)
        ' Every failure, whether in creating the caches or in the whole base initialisation, ends
        ' in the one Catch below. The object is then still built, with only what was set before
        ' the exception.
        Try
            _FullInitInfo = initInfo
            ' Taken at the start of the constructor, before the tables and caches are loaded.
            _StartUpTime = DateTime.Now
            DKChangedList = New ConcurrentDictionary(Of String, String)
            LastgangCollection = New BlockingCollection(Of clsLastgang)
            SiMonUDPList = New BlockingCollection(Of clsSiMonInstanz)
            ActivePunchThroughLock = New Object
            ActivePunchThroughs = New ObservableCollection(Of clsActivePunchThrough)
            ' Lock object created here, before any thread that might use it exists.
            CountOfDBStackLockObj = New Object
            ' The xnsystem entries DBUpdate104_105 encrypts.
            XNSystemToCrypt = New List(Of String) From {"email_pass", "sms_pwd"}
            ' An empty cache, so _newDataConfigCache is never Nothing even when CallBaseInit is
            ' False or LoadCaches fails.
            __newDataConfigCache = New ConcurrentDictionary(Of String, clsDataKonfig)
            __myDBStackNew = New ConcurrentQueue(Of DBStackStructNew)
            ' The blocking collection is built over the queue, which fixes first-in, first-out
            ' order for the consumer.
            __myDBStackNewAsBlockingCollection = New BlockingCollection(Of DBStackStructNew)(__myDBStackNew)
            _ExtendedVirtualDataKonfigs = New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, clsDataKonfig))
            ' Built before the derived hook runs, so the handler table exists whatever the hook
            ' does.
            _DelegateDictionary = WebsocketHandlers()

            ' A virtual call from the base constructor. In VB the derived class's field
            ' initialisers and constructor body run only after this returns, so an override sees
            ' its own fields still unset.
            CustomInitBeforeBaseInit()

            ' With CallBaseInit False, the caches stay empty, DBVersion stays unset and no DB
            ' stack consumer is started.
            If CallBaseInit Then
                ' Creates missing tables in both databases and runs the version updates;
                ' checkDBVersionNew sets DBVersion.
                alleTabellenInDBanlegenNew()
                ' Runs after table creation, because it reads the xnsystem, data config and load
                ' profile tables.
                LoadCaches()
                ' Started last, once the tables exist, so the first queued item finds its tables.
                StartDBStackConsumer()
            End If
        Catch ex As Exception
            ' The constructor does not rethrow; callers learn of a failed initialisation only
            ' through the log.
            LogError(ex, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the instance name (iname), the UDP targets (tudp), the data configs and the load profiles
    ''' into the caches; the constructor and a reload of the host (reloadhost) call it.
    ''' </summary>
    Public Sub LoadCaches()
        ' Read without a default, so a missing "iname" entry yields the default of
        ' ReadFromXNSystem's optional parameter.
        __InstName = ReadFromXNSystem("iname")
        _CachedIPs = ReadFromXNSystem("tudp")
        ' Swapped, not merged: after a reload, data configs no longer in the database drop out of
        ' the cache.
        __newDataConfigCache = LoadDataKonfig()
        ' The memory database hands back Nothing here; the empty collection then stays.
        LastgangCollection = If(LoadAllLastgaenge(), LastgangCollection)
    End Sub

    ''' <summary>
    ''' The websocket handlers by the lowercase message name ("m") the clients send; CalcWebsocketMessage
    ''' looks them up.
    ''' </summary>
    Private Function WebsocketHandlers() As Dictionary(Of String, WebsocketMessageHandler)
        ' The Dictionary uses the default, case-sensitive string comparer, so each key has to be
        ' written in lowercase to match. A duplicate key would throw ArgumentException in this
        ' initialiser, and the constructor's Catch would log it. Where a name such as UserLogin or
        ' SchreibeMacro also names a database method, AddressOf picks the overload whose signature
        ' fits WebsocketMessageHandler.
        Return New Dictionary(Of String, WebsocketMessageHandler) From {
            {"viewerpingreq", AddressOf ViewerPingRequest}, {"userlogin", AddressOf UserLogin}, {"pwchangelogin", AddressOf PWChangeLogin}, {"pwchange", AddressOf PWChange},
            {"requestviewerinicomp", AddressOf RequestViewerIniComp}, {"requestviewerini", AddressOf RequestViewerIni},
            {"requestreconnectviewerinicomp", AddressOf RequestReconnectViewerIniComp}, {"requestreconnectviewerini", AddressOf RequestReconnectViewerIni},
            {"requestdkscomp", AddressOf RequestDKsComp}, {"postdk", AddressOf PostDK}, {"realtimedk", AddressOf RealtimeDK}, {"receivedk", AddressOf ReceiveDK},
            {"changedk", AddressOf ChangeDKFromWS}, {"createdk", AddressOf CreateDKFromWS}, {"changedkname", AddressOf ChangeDKName}, {"requestnodkpush", AddressOf RequestNoDKPush},
            {"requestimagebinaries", AddressOf RequestImageBinaries}, {"deleteimage", AddressOf DeleteImage}, {"requesthostversion", AddressOf RequestHostVersion},
            {"requestdiagrammcomp", AddressOf RequestDiagrammComp}, {"requestdiagramm", AddressOf RequestDiagramm}, {"requestlastgangdiagramm", AddressOf RequestLastgangDiagramm},
            {"requestvaluelistcomp", AddressOf RequestValueListComp}, {"requestvaluelist", AddressOf RequestValueList},
            {"exportrequestcomp", AddressOf ExportRequestComp}, {"exportrequest", AddressOf ExportRequest}, {"requestexportbyname", AddressOf RequestExportByName},
            {"requestexportcomp", AddressOf RequestExportComp}, {"requestexport", AddressOf RequestExport},
            {"schreibemacrocomp", AddressOf SchreibeMacroComp}, {"schreibemacro", AddressOf SchreibeMacro}, {"requestxamlscomp", AddressOf RequestXAMLsComp},
            {"requestschemes", AddressOf RequestSchemes}, {"changeview", AddressOf ChangeView}, {"loadchartdatatest", AddressOf LoadChartDataTest},
            {"registerpushtoken", AddressOf RegisterPushToken}, {"unregisterpushtoken", AddressOf UnregisterPushToken}, {"sizetest", AddressOf SizeTest}, {"requestdebugtest", AddressOf RequestDebugTest},
            {"requestinitconfigcomp", AddressOf RequestInitConfigComp}, {"requestinitconfig", AddressOf RequestInitConfig}, {"requestapiinitcomp", AddressOf RequestAPIInitComp},
            {"requestappini", AddressOf RequestAppIni}, {"s7serviceinitalrequest", AddressOf S7ServiceInitialRequest}, {"requesthistoryvalues_comp_async", AddressOf RequestHistoryValues_Comp_Async},
            {"datavis_requesthistorycount_timeframe", AddressOf DataVis_RequestHistoryCount_TimeFrame},
            {"datavis_requesthistoryvalues_compressed_list", AddressOf DataVis_RequestHistoryValues_Compressed_List},
            {"datavis_requesthistoryvalues_compressed_csv", AddressOf DataVis_RequestHistoryValues_Compressed_CSV},
            {"save_xamlscomp", AddressOf SaveXAMLsComp}, {"save_xamls", AddressOf SaveXAMLs}, {"save_htmlcomp", AddressOf SaveHTMLComp}, {"save_html", AddressOf SaveHTML},
            {"save_bildercomp", AddressOf SaveBilderComp}, {"save_bilder", AddressOf SaveBilder}, {"save_usercomp", AddressOf SaveUserComp}, {"save_user", AddressOf SaveUser},
            {"save_cmiudpreadcomp", AddressOf SaveCMIUDPReadComp}, {"save_cmiudpread", AddressOf SaveCMIUDPRead}, {"save_cmiudpwritecomp", AddressOf SaveCMIUDPWriteComp}, {"save_cmiudpwrite", AddressOf SaveCMIUDPWrite},
            {"save_cmicgidatacomp", AddressOf SaveCMICGIDataComp}, {"save_cmicgidata", AddressOf SaveCMICGIData}, {"save_cmicginetcomp", AddressOf SaveCMICGINetComp}, {"save_cmicginet", AddressOf SaveCMICGINet},
            {"save_xnsystemcomp", AddressOf SaveXNSystemComp}, {"save_xnsystem", AddressOf SaveXNSystem}, {"save_regelncomp", AddressOf SaveRegelnComp}, {"save_regeln", AddressOf SaveRegeln},
            {"save_meldungcomp", AddressOf SaveMeldungComp}, {"save_meldung", AddressOf SaveMeldung}, {"save_formelncomp", AddressOf SaveFormelnComp}, {"save_formeln", AddressOf SaveFormeln},
            {"save_datakonfigscomp", AddressOf SaveDatakonfigsComp}, {"save_datakonfigs", AddressOf SaveDatakonfigs}, {"save_mailcomp", AddressOf SaveMailComp}, {"save_mail", AddressOf SaveMail},
            {"save_macrovorlagencomp", AddressOf SaveMacroVorlagenComp}, {"save_macrovorlagen", AddressOf SaveMacroVorlagen}, {"save_macroscomp", AddressOf SaveMacrosComp}, {"save_macros", AddressOf SaveMacros},
            {"save_exportscomp", AddressOf SaveExportsComp}, {"save_exports", AddressOf SaveExports}, {"save_basicupdcomp", AddressOf SaveBasicUDPComp}, {"save_basicudp", AddressOf SaveBasicUDP},
            {"save_apiclassescomp", AddressOf SaveAPIClassesComp}, {"save_apimethodscomp", AddressOf SaveAPIMethodsComp}, {"save_filterin", AddressOf SaveFilterIN},
            {"deletealldata", AddressOf DeleteAllData}, {"reloadhost", AddressOf ReloadHost}, {"dorestart", AddressOf DoRestart}, {"redundanzrequest", AddressOf RedundanzRequest},
            {"hostrouterpingreq", AddressOf HostRouterPingRequest}, {"routerhostpingansw", AddressOf HostRouterPingAnswer}, {"tcppunch", AddressOf RequestTcppunch}}
    End Function

    ''' <summary>
    ''' Starts the host's websocket side: the server on ws://address:port/simon, each of whose frames
    ''' goes through CalcWebsocketMessage, and, when routerAddress is given, the link to the router
    ''' (ws://routerAddress:routerPortNumber/router, as host of the network networkName, open to the
    ''' networks in allowedNetworks), whose frames go through CalcWebsocketMessage as well.
    ''' </summary>
    Public Sub StartWebsocket(address As String, port As Integer, Optional routerAddress As String = "", Optional routerPortNumber As Integer = 80, Optional networkName As String = "", Optional allowedNetworks As String = "*")
        ' The third argument is the channel, giving the path /simon.
        _MyWebServer = New WebServer(address, port, "simon")
        ' The handler is attached before Start, so no frame that arrives right after the server
        ' starts is missed.
        AddHandler _MyWebServer.rText, AddressOf _MyWebServer_rText
        _MyWebServer.Start()
        ' A router address that is empty or only white space means no router link, and the router
        ' fields keep their earlier values.
        If String.IsNullOrWhiteSpace(routerAddress) Then Exit Sub
        routerIP = routerAddress
        ' Stored as text for the routerPort field, while the client below receives the number
        ' itself.
        routerPort = routerPortNumber.ToString
        routerChannel = "router"
        m_TNetwork = networkName
        m_router_allowednetworks = allowedNetworks
        ' Both fields take the same value here. clsWSInitInfo receives m_AllowedCrossNetworks.
        m_AllowedCrossNetworks = allowedNetworks
        ' isHost True registers this end as a host at the router, under the network name
        ' m_TNetwork.
        routerClient = New clsWSClientHostRouter(New clsWSInitInfo With {.isHost = True, .targetIP = routerIP, .targetPort = routerPortNumber, .targetChannel = routerChannel,
                                                                          .networkname = m_TNetwork, .AllowedCrossNetworks = m_AllowedCrossNetworks})
        ' Attached before InitConnection, so frames from the router are handled from the first
        ' one.
        AddHandler routerClient.TextReceived, AddressOf RouterClient_TextFrame
        routerClient.InitConnection()
    End Sub

    ''' <summary>
    ''' Closes the router link, the punch-through links and the server with all its connections.
    ''' </summary>
    Public Sub StopWebsocket()
        Try
            ' "?." skips the router when StartWebsocket never created it. The router link is
            ' closed first, then the punch-through links, then the server.
            routerClient?.ManuallyClose()
            ' ToList takes a copy, so links added or removed while this loop runs do not throw
            ' InvalidOperationException.
            For Each punch In ActivePunchThroughs.ToList()
                punch.PunchClient?.ManuallyClose()
            Next
            ' The server is stopped last, after the outgoing links are closed.
            _MyWebServer?.Stop()
        Catch ex As Exception
            ' An exception from any close ends the method at that point, so the closes after it do
            ' not run; it is logged, not rethrown.
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs in the base constructor before the base initialisation, so a derived database can set
    ''' values (SQL type names and the like) that the table creation already needs.
    ''' </summary>
    Public Overridable Sub CustomInitBeforeBaseInit()
    End Sub

    ''' <summary>
    ''' The database settings this handler was built with; the connection strings and the crypt
    ''' password come from here.
    ''' </summary>
    Public ReadOnly Property FullInitInfo As clsIniOutput
        Get
            Return _FullInitInfo
        End Get
    End Property

    ''' <summary>
    ''' The data configs by sName.
    ''' </summary>
    Public Property _newDataConfigCache As ConcurrentDictionary(Of String, clsDataKonfig)
        Get
            ' Returns the dictionary current at this moment; LoadCaches or the setter may swap it
            ' afterwards.
            Return __newDataConfigCache
        End Get
        Set(value As ConcurrentDictionary(Of String, clsDataKonfig))
            ' Replaces the whole cache reference. The consumer and the websocket handlers see the
            ' new dictionary on their next read through this property.
            __newDataConfigCache = value
        End Set
    End Property

    ''' <summary>
    ''' The instance name (xnsystem "iname").
    ''' </summary>
    Public ReadOnly Property _InstName As String
        Get
            ' Nothing until LoadCaches has run, as with CallBaseInit False.
            Return __InstName
        End Get
    End Property

    ''' <summary>
    ''' The version both databases report; set by checkDBVersionNew and setDBVersion.
    ''' </summary>
    Public Property DBVersion As String
        Get
            ' Holds whatever was last assigned; nothing here checks it against the databases.
            Return _DBVersion
        End Get
        Set(value As String)
            _DBVersion = value
        End Set
    End Property

    ''' <summary>
    ''' When this handler was built.
    ''' </summary>
    Public ReadOnly Property StartUpTime As DateTime
        Get
            ' Set once in the constructor and never changed.
            Return _StartUpTime
        End Get
    End Property

    ''' <summary>
    ''' The UDP targets, separated by "|" (xnsystem "tudp").
    ''' </summary>
    Public ReadOnly Property CachedIPs As String
        Get
            ' Nothing until LoadCaches has run.
            Return _CachedIPs
        End Get
    End Property

    ''' <summary>
    ''' The network name this host is known by at the router.
    ''' </summary>
    Public ReadOnly Property TNetwork As String
        Get
            ' Set only by StartWebsocket when a router address is given; otherwise Nothing.
            Return m_TNetwork
        End Get
    End Property

    Private ReadOnly Property _myDBStackNewAsBlockingCollection As BlockingCollection(Of DBStackStructNew)
        Get
            ' The consumer reads the DB stack through this read-only wrapper, and the field behind
            ' it is assigned once in the constructor.
            Return __myDBStackNewAsBlockingCollection
        End Get
    End Property

    ''' <summary>
    ''' Virtual data configs of the punch-through clients: keyed by "UserID;clientID", then by DK name.
    ''' </summary>
    Private _ExtendedVirtualDataKonfigs As ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, clsDataKonfig))

    ''' <summary>
    ''' The one consumer of the DB stack: a background thread takes the queued items in order and
    ''' hands each to ExecuteDBStackItem with a config and a history connection, which stay open from
    ''' item to item. A connection that is missing or no longer open is opened anew first.
    ''' </summary>
    Private Sub StartDBStackConsumer()
        ' A thread of its own: it blocks in GetConsumingEnumerable whenever the stack is empty, so
        ' it holds its thread for as long as it runs. IsBackground lets the process end without
        ' waiting for it.
        Dim consumer As New Threading.Thread(
            Sub()
                ' These locals belong to this thread alone, so its connections are never shared
                ' with other threads. They start as Nothing, so the first item opens both
                ' connections.
                Dim connConfig As DbConnection = Nothing
                Dim connHistory As DbConnection = Nothing
                ' Starts as True and is passed ByRef to every ExecuteDBStackItem call, so whatever
                ' one call leaves in it is what the next call receives.
                Dim generateExOutput As Boolean = True
                ' GetConsumingEnumerable removes each item as it yields it and waits while the
                ' collection is empty. The loop ends only after CompleteAdding has been called and
                ' the collection has emptied.
                For Each item As DBStackStructNew In _myDBStackNewAsBlockingCollection.GetConsumingEnumerable()
                    Try
                        ' A Closed or Broken connection counts as not Open. It is released and
                        ' replaced before the item runs, so one dropped connection does not fail
                        ' every later item.
                        If connConfig Is Nothing OrElse connConfig.State <> ConnectionState.Open Then
                            ReleaseDBObject(connConfig)
                            ' If opening a connection throws, the Catch logs it. The item is not
                            ' run and not queued again, and the next item tries to connect afresh.
                            connConfig = GetNewConnection(DBConnectionType.ConfigConnection)
                        End If
                        If connHistory Is Nothing OrElse connHistory.State <> ConnectionState.Open Then
                            ReleaseDBObject(connHistory)
                            connHistory = GetNewConnection(DBConnectionType.HistoryConnection)
                        End If
                        ' The returned Integer is not used; a failing item affects only itself,
                        ' because its exception is caught below.
                        ExecuteDBStackItem(item, connConfig, connHistory, generateExOutput)
                    Catch ex As Exception
                        ' The error is logged and the loop goes on with the next item, so one bad
                        ' item does not stop the consumer.
                        LogError(ex, True, False)
                    Finally
                        ' In a Finally, so the DB stack count drops by one for every item taken,
                        ' whether it ran, threw or never reached its connection.
                        DBStackSubstractOneOfCount()
                    End Try
                Next
            End Sub) With {.IsBackground = True, .Name = "DBStack"}
        ' Started once, from the constructor, so there is only one consumer and items run strictly
        ' one after another.
        consumer.Start()
    End Sub
#End Region

End Class
