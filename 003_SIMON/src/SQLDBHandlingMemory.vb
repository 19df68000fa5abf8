' Supplies a SQLDBHandlingBase implementation whose overrides do no database work and keep no
' state. Subs return at once and leave their arguments, including ByRef ones, as the caller passed
' them. Functions typed Integer, Long or Boolean use Return Nothing, which VB turns into 0 or
' False. Reference-typed functions return Nothing, except a set of list loaders that return a new
' empty collection, LoadDataKonfig, which returns an empty ConcurrentDictionary, and the two
' single DataKonfig loaders, which return a new clsDataKonfig. Since nothing written is kept, no
' load ever reflects an earlier write, and the order of calls has no effect on any result.
Imports Newtonsoft.Json
Imports PelnoVia
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel

''' <summary>
''' Declares no fields of its own, so instances share nothing beyond whatever the base class holds,
''' and two instances built from the same initInfo behave identically.
''' </summary>
Public Class SQLDBHandlingMemory
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Passes initInfo and CallBaseInit unchanged to the base constructor. That call is the only
    ''' setup performed, because no override below reads any setting afterwards.
    ''' </summary>
    Public Sub New(initInfo As clsIniOutput, Optional CallBaseInit As Boolean = True)
        MyBase.New(initInfo, CallBaseInit)
    End Sub


#Region "X-Noodles"

#Region "Schema"

    ''' <summary>
    ''' Deleting by ID touches no row. An unknown, zero or negative ID gives the same silent return
    ''' as an existing one, so a caller cannot tell success from absence.
    ''' </summary>
    Public Overrides Sub LoescheSchema(ID As Long)
    End Sub

    ''' <summary>
    ''' Accepts any name, including Nothing or an empty string, and returns without effect. The
    ''' other Loesche subs in this class behave the same way.
    ''' </summary>
    Public Overrides Sub LoescheMail(sName As String)
    End Sub

    Public Overrides Sub LoescheFilterIN(ID As Long)
    End Sub

    ''' <summary>
    ''' Leaves the ByRef output exactly as passed. If a caller sets output = 5 before the call, it
    ''' is still 5 afterwards, and no schema change is made.
    ''' </summary>
    Public Overrides Sub DBUpdate100_101(ByRef output As Integer)
    End Sub

    Public Overrides Sub DBUpdate101_102(ByRef output As Integer)
    End Sub

    Public Overrides Sub DBUpdate102_103(ByRef output As Integer)
    End Sub

    Public Overrides Sub DBUpdate103_104(ByRef output As Integer)
    End Sub

    Public Overrides Sub DBUpdate104_105(ByRef output As Integer)
    End Sub

    Public Overrides Sub DBUpdate105_106(ByRef output As Integer)
    End Sub

    Public Overrides Sub DBUpdate106_107(ByRef output As Integer)
    End Sub

    Public Overrides Sub DBUpdate107_108(ByRef output As Integer)
    End Sub


    Public Overrides Sub DBUpdate108_109(ByRef output As Integer)
    End Sub

    ''' <summary>
    ''' Like the earlier update steps, this one changes nothing. A version read afterwards through
    ''' getDBVersion is therefore still Nothing, not a new version.
    ''' </summary>
    Public Overrides Sub DBUpdate109_1010(ByRef output As Integer)
    End Sub

    Public Overrides Sub LoescheMacroVorlage(sName As String)
    End Sub

    Public Overrides Sub LoescheMacro(sName As String)
    End Sub

    Public Overrides Sub LoescheRegelDetail(ID As Long)
    End Sub

    ''' <summary>
    ''' The Long and String overloads behave alike, so whether a caller passes an ID or a name makes
    ''' no difference to the outcome.
    ''' </summary>
    Public Overrides Sub LoescheRegelDetail(sName As String)
    End Sub

    Public Overrides Sub LoescheRegelErg(ID As Long)
    End Sub

    Public Overrides Sub LoescheRegelErg(sName As String)
    End Sub

    Public Overrides Sub LoescheRegel(sName As String)
    End Sub

    Public Overrides Sub LoescheMeldung(sName As String)
    End Sub


    Public Overrides Sub LoescheExport(sName As String)
    End Sub


    Public Overrides Sub LoescheExportDataKonfigs(sName As String)
    End Sub


    Public Overrides Sub LoescheExportDataKonfigsByID(ID As Long)
    End Sub

    ''' <summary>
    ''' Discards _name and _value for any ConnType. ReadFromXNSystem and ReadTableXNSystemVarTXT
    ''' therefore do not return the value later and give Nothing instead.
    ''' </summary>
    Public Overrides Sub updatexnsystem(_name As String, _value As String, Optional ConnType As DBConnectionType = 0)
    End Sub

    ''' <summary>
    ''' The argument is ByRef, but it is not closed, disposed or set to Nothing here. The caller's
    ''' reference and the connection's open state stay as they were, so the caller remains the
    ''' owner.
    ''' </summary>
    Public Overrides Sub ReleaseDBObject(ByRef someConnection As Common.DbConnection)
    End Sub

    Public Overrides Sub ReleaseDBObject(ByRef someCommand As Common.DbCommand)
    End Sub

    ''' <summary>
    ''' Same as the connection overload: the reader is left open and the caller's variable keeps
    ''' pointing at it.
    ''' </summary>
    Public Overrides Sub ReleaseDBObject(ByRef someReader As Common.DbDataReader)
    End Sub

    ''' <summary>
    ''' The last value is dropped. A later LoadDataKonfigBySName for the same sName yields a fresh
    ''' clsDataKonfig rather than one holding wert or datum.
    ''' </summary>
    Public Overrides Sub schreibeDataKonfigLastValueBySName(sName As String, wert As String, datum As Date)
    End Sub

    ''' <summary>
    ''' The Obsolete attribute's second argument True makes any call bound to this String-valued
    ''' overload a compile error, so callers must use the Object-valued overload below.
    ''' </summary>
    <Obsolete("Should not be used, use schreibeDataKonfigLastValueBySName(sName As String, wert As Object, datum As DateTime, conn As DbConnection, ByRef GenerateExOutput As Boolean)", True)>
    Public Overrides Sub schreibeDataKonfigLastValueBySName(sName As String, wert As String, datum As Date, conn As System.Data.Common.DbConnection, ByRef GenerateExOutput As Boolean)
    End Sub

    ''' <summary>
    ''' GenerateExOutput is ByRef but is not assigned, so a caller's True or False flag comes back
    ''' unchanged. conn is not used to run anything.
    ''' </summary>
    Public Overrides Sub schreibeDataKonfigLastValueBySName(sName As String, wert As Object, datum As Date, conn As Common.DbConnection, ByRef GenerateExOutput As Boolean)
    End Sub

    Public Overrides Sub schreibeDataKonfigBySName(DK As clsDataKonfig)
    End Sub

    ''' <summary>
    ''' Blob values are discarded just like plain last values, whatever length wert has.
    ''' </summary>
    Public Overrides Sub schreibeDataKonfigBlobLastValueBySName(sName As String, wert As String, datum As Date)
    End Sub


    ''' <summary>
    ''' Neither the config object nor the CMIReadWrite selector is examined, so the read and write
    ''' tables get the same non-action.
    ''' </summary>
    Public Overrides Sub schreibeUDPCMI(UDPCMI As clsConfigUDPCMI, table As clsConfigUDPCMI.CMIReadWrite)
    End Sub

    ''' <summary>
    ''' tablename never reaches a statement, so no table is emptied, whatever name or ConnType is
    ''' passed.
    ''' </summary>
    Public Overrides Sub DeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = 0)
    End Sub

    ''' <summary>
    ''' No config tables are created. A following GibtsTabelleNew check returns 0 for any table
    ''' name.
    ''' </summary>
    Public Overrides Sub alleTabellenInConfigDBanlegenNew()
    End Sub

    Public Overrides Sub alleTabellenInHistoryDBanlegenNew()
    End Sub

    Public Overrides Sub LoescheFormel(sName As String)
    End Sub

    ''' <summary>
    ''' Returns Nothing for every menuRef, so callers must check for Nothing before reading schema
    ''' fields.
    ''' </summary>
    Public Overrides Function GetSchemaInfo(menuRef As Long) As clsSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' In a function typed Integer, Return Nothing yields 0, not a null reference. A caller
    ''' treating the result as a new ID or a row count sees 0.
    ''' </summary>
    Public Overrides Function schreibeSchema(Schema As clsSchema) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing rather than the Schema passed in. Code that replaces its own reference with
    ''' the result loses the object it had.
    ''' </summary>
    Public Overrides Function schreibeSchemaWithRet(Schema As clsSchema) As clsSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' In a Boolean function, Return Nothing gives False, so a caller testing the result sees the
    ''' delete as not done.
    ''' </summary>
    Public Overrides Function DeleteSchemaBySName(sName As String) As Boolean
        Return Nothing
    End Function

    Public Overrides Function LoadSchemataBySchema(Schema As clsSchema) As clsSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing, whereas LoadSchemataXAML just below returns an empty collection. A For Each
    ''' over this result needs a Nothing check; over the XAML result it simply runs zero times.
    ''' </summary>
    Public Overrides Function LoadSchemata(Optional BackUP As Boolean = False, Optional isOnline As Boolean = False) As ObjectModel.ObservableCollection(Of clsSchema)
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a new empty collection on each call, so items a caller adds stay in that caller's
    ''' copy and are not seen by the next call.
    ''' </summary>
    Public Overrides Function LoadSchemataXAML(Optional BackUP As Boolean = False, Optional isOnline As Boolean = False) As ObjectModel.ObservableCollection(Of clsSchemaXAML)
        Return New ObjectModel.ObservableCollection(Of clsSchemaXAML)
    End Function

    Public Overrides Function schreibeSchemaXAML(SchemaXAML As clsSchemaXAML) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' The ByRef _titel is not assigned, so the caller's title variable keeps its prior value. The
    ''' Nothing result compares equal to "" under VB's = operator, but calling a member such as
    ''' Length on it raises NullReferenceException.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySName(sName As String, ByRef _titel As String) As String
        Return Nothing
    End Function

    Public Overrides Function LoadSchemaXAMLBySNameAsClass(sName As String) As clsSchemaXAML
        Return Nothing
    End Function

    Public Overrides Function LoadAllSchemaXAML() As ObjectModel.ObservableCollection(Of clsSchemaXAML)
        Return Nothing
    End Function

#End Region 'Schema

#Region "Lastgang"

    ''' <summary>
    ''' Lastgang is ByRef but is left untouched, so any ID field it had stays as it was. The Long
    ''' result is 0.
    ''' </summary>
    Public Overrides Function schreibeLastgang(ByRef Lastgang As clsLastgang) As Long
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives Nothing rather than an empty BlockingCollection, so code that calls
    ''' GetConsumingEnumerable or Add on the result needs a Nothing check first.
    ''' </summary>
    Public Overrides Function LoadAllLastgaenge() As BlockingCollection(Of clsLastgang)
        Return Nothing
    End Function

    Public Overrides Function LoadSingleLastgang(sname As String) As clsLastgang
        Return Nothing
    End Function

#End Region 'Lastgang

#Region "NeuralNet"

    ''' <summary>
    ''' Returns a new empty collection, so a loop over neural network configs runs zero times and
    ''' needs no Nothing check.
    ''' </summary>
    Public Overrides Function LoadNeuralNetConfig() As ObjectModel.ObservableCollection(Of clsConfigNeuralNet)
        Return New ObjectModel.ObservableCollection(Of clsConfigNeuralNet)
    End Function

    ''' <summary>
    ''' This and the two neighbouring writers each return 0 for any network object.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetwork(NeuralNet As clsConfigNeuralNet) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeNeuralNetworkTrainTime(NeuralNet As clsConfigNeuralNet) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeNeuralNetworkConfigData(NeuralNet As clsConfigNeuralNet) As Integer
        Return Nothing
    End Function

#End Region 'NeuralNet

#Region "MAIL"

    ''' <summary>
    ''' Mail writes, both normal and import, return 0 and store nothing, so LoadAllMailing stays
    ''' empty afterwards.
    ''' </summary>
    Public Overrides Function schreibeMail(Mail As clsMail) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeMailForImport(Mail As clsMail) As Integer
        Return Nothing
    End Function

    Public Overrides Function LoadAllMailing() As ObjectModel.ObservableCollection(Of clsMail)
        Return New ObjectModel.ObservableCollection(Of clsMail)
    End Function

    ''' <summary>
    ''' Returns an empty filter collection. schreibeFilterINByID below does not change that.
    ''' </summary>
    Public Overrides Function LoadFilterIN() As ObjectModel.ObservableCollection(Of clsFilterIN)
        Return New ObjectModel.ObservableCollection(Of clsFilterIN)
    End Function

    Public Overrides Function schreibeFilterINByID(Filter As clsFilterIN) As Integer
        Return Nothing
    End Function

#End Region ' MAIL

#Region "Macro"

    Public Overrides Function LoadMacroVorlagen() As ObjectModel.ObservableCollection(Of clsMacroVorlage)
        Return New ObjectModel.ObservableCollection(Of clsMacroVorlage)
    End Function

    ''' <summary>
    ''' The result is empty whether nurAktiv is True or False.
    ''' </summary>
    Public Overrides Function LoadMacros(nurAktiv As Boolean) As ObjectModel.ObservableCollection(Of clsMacro)
        Return New ObjectModel.ObservableCollection(Of clsMacro)
    End Function

    Public Overrides Function schreibeMacroVorlageForImport(MacroVorlage As clsMacroVorlage) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeMacroVorlage(MacroVorlage As clsMacroVorlage) As Integer
        Return Nothing
    End Function

    Public Overrides Function SchreibeMacro(Macro As clsMacro) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeMacroForImport(Macro As clsMacro) As Integer
        Return Nothing
    End Function

#End Region ' Macro

#Region "Bilder"

    Public Overrides Function schreibeBild(Bild As clsBilder) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 on each call, so two successive calls yield the same ID 0 rather than distinct
    ''' values.
    ''' </summary>
    Public Overrides Function newBildID() As Long
        Return Nothing
    End Function

    Public Overrides Function DeleteBildByID(ID As Long) As Boolean
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing whatever the Upload and withBinary flags are.
    ''' </summary>
    Public Overrides Function LoadBilder(Optional Upload As Boolean = False, Optional withBinary As Boolean = False) As ObjectModel.ObservableCollection(Of clsBilder)
        Return Nothing
    End Function

    Public Overrides Function LoadBildWithBinaryByID(_id As Long) As clsBilder
        Return Nothing
    End Function

#End Region ' Bilder

#Region "OPCClient"

    ''' <summary>
    ''' The OPC client config readers, including the read and write item readers for any refsname,
    ''' all return Nothing.
    ''' </summary>
    Public Overrides Function readConfigOPCClient() As ObjectModel.ObservableCollection(Of clsConfigOPCClient)
        Return Nothing
    End Function

    Public Overrides Function readConfigOPCClientReadAdd(refsname As String) As ObjectModel.ObservableCollection(Of clsConfigOPCClientItem)
        Return Nothing
    End Function

    Public Overrides Function readConfigOPCClientWriteAdd(refsname As String) As ObjectModel.ObservableCollection(Of clsConfigOPCClientItem)
        Return Nothing
    End Function

#End Region ' OPCClient

#Region "Regeln"

    ''' <summary>
    ''' Empty for any refsName, including the default empty string.
    ''' </summary>
    Public Overrides Function LoadRegelnDetail(Optional refsName As String = "") As ObjectModel.ObservableCollection(Of clsRegelDetail)
        Return New ObjectModel.ObservableCollection(Of clsRegelDetail)
    End Function

    Public Overrides Function LoadRegelnErg(Optional refsName As String = "") As ObjectModel.ObservableCollection(Of clsRegelErg)
        Return New ObjectModel.ObservableCollection(Of clsRegelErg)
    End Function

    ''' <summary>
    ''' WithDetail makes no difference: the collection is empty either way.
    ''' </summary>
    Public Overrides Function LoadRegeln(Optional WithDetail As Boolean = True) As ObjectModel.ObservableCollection(Of clsRegel)
        Return New ObjectModel.ObservableCollection(Of clsRegel)
    End Function

    ''' <summary>
    ''' Long result 0. The Try variant of the result writer below returns 0 as well, so callers
    ''' cannot distinguish the two paths by their results.
    ''' </summary>
    Public Overrides Function schreibeRegelDetail(Regel As clsRegelDetail) As Long
        Return Nothing
    End Function

    Public Overrides Function schreibeRegelErg(Regel As clsRegelErg) As Long
        Return Nothing
    End Function

    Public Overrides Function schreibeRegelErgTry(Regel As clsRegelErg) As Long
        Return Nothing
    End Function

    Public Overrides Function schreibeRegelDetailBySName(Regel As clsRegelDetail) As Long
        Return Nothing
    End Function

    ''' <summary>
    ''' Writing a rule by name or by ID both give 0.
    ''' </summary>
    Public Overrides Function schreibeRegelBySName(Regel As clsRegel) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeRegel(Regel As clsRegel) As Integer
        Return Nothing
    End Function

#End Region ' Regeln

#Region "Meldungen"

    Public Overrides Function schreibeMeldung(Meldung As clsMeldung) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty collection for either Upload value.
    ''' </summary>
    Public Overrides Function LoadMeldungen(Optional Upload As Boolean = False) As ObjectModel.ObservableCollection(Of clsMeldung)
        Return New ObjectModel.ObservableCollection(Of clsMeldung)
    End Function

#End Region ' Meldungen

#Region "Export"

    Public Overrides Function schreibeExport(Export As clsExport) As Integer
        Return Nothing
    End Function


    Public Overrides Function schreibeExportDataKonfig(Export As clsExportDataKonfigs) As Integer
        Return Nothing
    End Function


    ''' <summary>
    ''' LoadExports returns an empty collection, but LoadExportDataKonfigs below returns Nothing, so
    ''' only the latter needs a Nothing check.
    ''' </summary>
    Public Overrides Function LoadExports() As ObjectModel.ObservableCollection(Of clsExport)
        Return New ObjectModel.ObservableCollection(Of clsExport)
    End Function

    Public Overrides Function LoadExportDataKonfigs(refExport As String) As ObjectModel.ObservableCollection(Of clsExportDataKonfigs)
        Return Nothing
    End Function

#End Region ' Export

#Region "XNSystem"

    ''' <summary>
    ''' Returns 0 for any ConnType and leaves xnSys unsaved.
    ''' </summary>
    Public Overrides Function schreibeXNSystem(xnSys As clsXNSystem, Optional ConnType As DBConnectionType = 0) As Integer
        Return Nothing
    End Function

    Public Overrides Function LoadXNSystem(Optional ConnType As DBConnectionType = 0) As ObservableCollection(Of clsXNSystem)
        Return New ObservableCollection(Of clsXNSystem)
    End Function

    Public Overrides Function ReadTableXNSystemVarTXT(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = 0) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The result is Nothing whatever _bez or the default value holds, so callers that need a
    ''' string must supply their own fallback.
    ''' </summary>
    Public Overrides Function ReadFromXNSystem(_bez As String, Optional _defautlValue As String = "", Optional ConnType As DBConnectionType = 0) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' setDBVersion returns 0 and stores nothing, and getDBVersion below returns Nothing. A version
    ''' check built on the pair sees no version at all.
    ''' </summary>
    Public Overrides Function setDBVersion(_newVersion As String, Optional ConnType As DBConnectionType = 0) As Integer
        Return Nothing
    End Function

    Public Overrides Function getDBVersion(Optional ConnType As DBConnectionType = 0) As clsXNSystem
        Return Nothing
    End Function

#End Region ' XNSystem

#Region "Values"

    Public Overrides Function GetHistoryValueCount(dk As clsDataKonfig) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' Both count overloads give 0. When Von and Bis are omitted they hold Date's default value,
    ''' but they play no part in the result.
    ''' </summary>
    Public Overrides Function GetHistoryValueCount(dk As clsDataKonfig, Optional Von As Date = Nothing, Optional Bis As Date = Nothing) As Integer
        Return Nothing
    End Function

    Public Overrides Function GetHistoryValuesSingleString(ID As Long, Von As Date, Bis As Date) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates no DbConnection. VB's Using skips Dispose when the resource is Nothing, but calling
    ''' Open on the result raises NullReferenceException.
    ''' </summary>
    Public Overrides Function GetNewConnection(ConnType As DBConnectionType) As Common.DbConnection
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for any ConnType, so no connection string is available to build a connection
    ''' from elsewhere.
    ''' </summary>
    Public Overrides Function GetNewConnectionString(ConnType As DBConnectionType) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The value loaders in this region return Nothing for any ID, time range or TOP limit.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfig(ID As Long, Optional Upload As Boolean = False, Optional TOP As Long = 0) As ObservableCollection(Of clsValueDate)
        Return Nothing
    End Function

    Public Overrides Function LoadAllWerteByDataKonfigAndREALTime(ID As Long, Von As Date, Bis As Date) As List(Of clsValueDate)
        Return Nothing
    End Function

    Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ID As Long, Von As Date, Bis As Date) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The array overload gives Nothing as well, even for an empty or Nothing IDs array.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(IDs() As Long, Von As Date, Bis As Date) As String
        Return Nothing
    End Function

    Public Overrides Function LoadWerteByDataKonfigAndTop(ID As Long, Optional TOP As Long = 0) As System.Collections.ObjectModel.ObservableCollection(Of clsWertMig)
        Return Nothing
    End Function

    Public Overrides Function LoadFormattedHistoryByDKIDWithinTimeframe(ID As Long, Modus As clsLastgang.CalculationMode, Von As Date, Bis As Date) As Generic.List(Of LastgangHistoryValue)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 deleted rows for any ID, table name or valuesToKeep count.
    ''' </summary>
    Public Overrides Function DeleteHistoryValuesForDBCleaner(ID As Long, valueTable As String, valuesToKeep As Long) As Integer
        Return Nothing
    End Function

    Public Overrides Function LoadDataKonfigByDatum(_datum As Date) As BlockingCollection(Of clsDataKonfig)
        Return Nothing
    End Function

    ''' <summary>
    ''' query is not run, so its text, valid or not, yields Nothing.
    ''' </summary>
    Public Overrides Function HandleFormattedHistoryValueQuery(ID As Long, query As String, mode As clsLastgang.CalculationMode) As List(Of LastgangHistoryValue)
        Return Nothing
    End Function

#End Region ' Values

#Region "ConfigAPI"

    ''' <summary>
    ''' The ConfigAPI writers return 0, and the two readers that follow return Nothing.
    ''' </summary>
    Public Overrides Function schreibeConfigApiClass(Config As clsConfigApiClass) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeConfigApiMethod(Config As clsConfigApiMethod) As Integer
        Return Nothing
    End Function

    Public Overrides Function readConfigApiClassFromDB() As ObjectModel.ObservableCollection(Of clsConfigApiClass)
        Return Nothing
    End Function

    Public Overrides Function readConfigApiMethodFromDB() As ObjectModel.ObservableCollection(Of clsConfigApiMethod)
        Return Nothing
    End Function

#End Region ' ConfigAPI

#Region "ConfigBACnet"

    ''' <summary>
    ''' Returns Nothing whether or not _onlyActive is set.
    ''' </summary>
    Public Overrides Function readConfigBACnetPropfromDB(Optional _onlyActive As Boolean = False) As ObjectModel.ObservableCollection(Of clsBACnetProperty)
        Return Nothing
    End Function

    Public Overrides Function readConfigBACnetTransportfromDB() As ObjectModel.ObservableCollection(Of clsBACnetTransport)
        Return Nothing
    End Function

    Public Overrides Function readConfigBACnetServerPropfromDB() As ObjectModel.ObservableCollection(Of clsBACnetServerProperty)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty List(Of String), so callers must check before iterating
    ''' the BBMD entries.
    ''' </summary>
    Public Overrides Function readConfigBACnetServerBBMDfromDB() As List(Of String)
        Return Nothing
    End Function

#End Region ' ConfigBACnet

#Region "User"

    ''' <summary>
    ''' Returns 0 for any clsUser, so a caller treating a nonzero result as a successful login sees
    ''' each attempt fail.
    ''' </summary>
    Public Overrides Function UserLogin(USER As clsUser) As Long
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for any Benutzername and Passwort pair.
    ''' </summary>
    Public Overrides Function UserLoginWithUserReturning(Benutzername As String, Passwort As String) As clsUser
        Return Nothing
    End Function

    Public Overrides Function schreibeUser(User As clsUser) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeUserByUsername(User As clsUser) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' The returned ID is 0, and DeleteUserByID below returns False.
    ''' </summary>
    Public Overrides Function schreibeUserIDRet(User As clsUser) As Long
        Return Nothing
    End Function

    Public Overrides Function DeleteUserByID(ID As Long) As Boolean
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a new empty user collection for either Upload value.
    ''' </summary>
    Public Overrides Function LoadUser(Optional Upload As Boolean = False) As ObservableCollection(Of clsUser)
        Return New ObservableCollection(Of clsUser)
    End Function

#End Region ' User

#End Region 'X-Noodles

#Region "DK"

    ''' <summary>
    ''' Returns 0 regardless of LoadCache, so no cache reload takes place.
    ''' </summary>
    Public Overrides Function schreibeDataKonfig(DK As clsDataKonfig, LoadCache As Boolean) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeDKFurDKBaseTool(DKList As ObjectModel.ObservableCollection(Of clsDataKonfig)) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' The list writers return 0 even for a non-empty list; passing ten items still yields 0.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigLoop(DKList As ObjectModel.ObservableCollection(Of clsDataKonfig), LoadCache As Boolean) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeDataKonfigLoopBySName(DKList As ObjectModel.ObservableCollection(Of clsDataKonfig), LoadCache As Boolean) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' These by-name writers return a Long 0 for any DK, whether or not it would be an insert.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigBySNameWithoutReloadWithLastValue(DK As clsDataKonfig) As Long
        Return Nothing
    End Function

    Public Overrides Function schreibeDataKonfigBySNameWithoutReloadWithLastValueOnlyOnInsert(DK As clsDataKonfig) As Long
        Return Nothing
    End Function

    Public Overrides Function schreibeDataKonfigBySNameWithoutReload(DK As clsDataKonfig) As Long
        Return Nothing
    End Function

    Public Overrides Function schreibeDataKonfigBySNameWithoutReloadForWeatherDataK(DK As clsDataKonfig) As Long
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 for every sName, so a lookup cannot tell a missing name from any other.
    ''' </summary>
    Public Overrides Function getIDbySName(sName As String) As Integer
        Return Nothing
    End Function

    Public Overrides Function DeleteDataKonfig(sName As String) As Boolean
        Return Nothing
    End Function

    ''' <summary>
    ''' Constructs a new clsDataKonfig on each call instead of returning Nothing. Callers therefore
    ''' get an object they need not null-check, and two calls give two distinct instances.
    ''' </summary>
    Public Overrides Function LoadDataKonfigByID(ID As Long) As clsDataKonfig
        Return New clsDataKonfig
    End Function

    ''' <summary>
    ''' Unlike the single loaders above, this one returns Nothing for any name list.
    ''' </summary>
    Public Overrides Function LoadDataKonfigsByDataKonfigs(DKColl As ObjectModel.ObservableCollection(Of String), Optional WCFWithDate As Boolean = False) As ObjectModel.ObservableCollection(Of clsDataKonfig)
        Return Nothing
    End Function

    Public Overrides Function LoadDataKonfigBySName(sName As String) As clsDataKonfig
        Return New clsDataKonfig
    End Function

    ''' <summary>
    ''' Returns a new empty ConcurrentDictionary, so cache lookups by name on it find nothing, and
    ''' entries added to it are not kept by this class.
    ''' </summary>
    Public Overrides Function LoadDataKonfig() As Collections.Concurrent.ConcurrentDictionary(Of String, clsDataKonfig)
        Return New Collections.Concurrent.ConcurrentDictionary(Of String, clsDataKonfig)
    End Function

    ''' <summary>
    ''' CachedDKs is ByRef but is not replaced. The Nothing result means a caller that assigns the
    ''' return value to its cache variable ends up with Nothing.
    ''' </summary>
    Public Overrides Function LoadBlobValues(ByRef CachedDKs As Collections.Concurrent.ConcurrentDictionary(Of String, clsDataKonfig)) As Collections.Concurrent.ConcurrentDictionary(Of String, clsDataKonfig)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False, leaves dkobj as passed, and does not apply ChangeValue, whatever ChangeName
    ''' or PushChange says.
    ''' </summary>
    Public Overrides Function DKChange(ByRef dkobj As clsDataKonfig, ChangeName As clsDataKonfig.enumDKProperties, ChangeValue As Object, Optional PushChange As Boolean = True) As Boolean
        Return Nothing
    End Function

#End Region ' DK

#Region "DBStack"

    ''' <summary>
    ''' The error flag True on Obsolete turns any call to this single-argument overload into a
    ''' compile error.
    ''' </summary>
    <Obsolete("Should not be used, use ExecuteDBStackItem(myItem As DBStackStructNew, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateOutput As Boolean) As Integer", True)>
    Public Overrides Function ExecuteDBStackItem(myItem As DBStackStructNew) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 for any stack item, uses neither connection, and leaves the ByRef GenerateExOutput
    ''' flag unchanged.
    ''' </summary>
    Public Overrides Function ExecuteDBStackItem(myItem As DBStackStructNew, connConfig As System.Data.Common.DbConnection, connHistory As System.Data.Common.DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Return Nothing
    End Function
#End Region ' DBStack

#Region "ConfigSNMP"

    ''' <summary>
    ''' The SNMP manager readers, including the read and write item readers for any refsname, return
    ''' Nothing.
    ''' </summary>
    Public Overrides Function readConfigSNMP() As ObjectModel.ObservableCollection(Of clsConfigSNMPManager)
        Return Nothing
    End Function

    Public Overrides Function readConfigSNMPReadAdd(refsname As String) As ObjectModel.ObservableCollection(Of clsConfigSNMPManagerItem)
        Return Nothing
    End Function

    Public Overrides Function readConfigSNMPWriteAdd(refsname As String) As ObjectModel.ObservableCollection(Of clsConfigSNMPManagerItem)
        Return Nothing
    End Function

#End Region ' ConfigSNMP

#Region "ConfigKNX"

    ''' <summary>
    ''' The KNX readers return Nothing for either _onlyActive value.
    ''' </summary>
    Public Overrides Function readConfigKNXNETfromDB(Optional _onlyActive As Boolean = False) As ObjectModel.ObservableCollection(Of clsConfigKNXNet)
        Return Nothing
    End Function

    Public Overrides Function readConfigKNXrfromDB() As ObjectModel.ObservableCollection(Of clsConfigKNXData)
        Return Nothing
    End Function

    Public Overrides Function readConfigKNXwfromDB() As ObjectModel.ObservableCollection(Of clsConfigKNXData)
        Return Nothing
    End Function

#End Region ' ConfigKNX

#Region "WWWSchema"

    ''' <summary>
    ''' Delete gives False, and both WWW schema loaders return Nothing.
    ''' </summary>
    Public Overrides Function DeleteWWWSchemaBySName(sName As String) As Boolean
        Return Nothing
    End Function

    Public Overrides Function LoadWWWSchemataBySName(sName As String) As clsWWWSchema
        Return Nothing
    End Function

    Public Overrides Function LoadWWWSchemata(Optional isOnline As Boolean = False) As ObjectModel.ObservableCollection(Of clsWWWSchema)
        Return Nothing
    End Function

    Public Overrides Function schreibeWWWSchema(Schema As clsWWWSchema) As Integer
        Return Nothing
    End Function

#End Region ' WWWSchema

#Region "CMI"

    ''' <summary>
    ''' The CMI writers return 0, and the CMI readers below return Nothing.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGIDATA(Config As clsConfigCMICGIDATA) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeConfigCMICGINET(Config As clsConfigCMICGINET) As Integer
        Return Nothing
    End Function

    Public Overrides Function readConfigCMICGINETfromDB() As ObjectModel.ObservableCollection(Of clsConfigCMICGINET)
        Return Nothing
    End Function

    Public Overrides Function readConfigUDPCMIWRITEfromDB() As ObjectModel.ObservableCollection(Of clsConfigUDPCMI)
        Return Nothing
    End Function

    Public Overrides Function readConfigCMICGIDATAfromDB() As ObjectModel.ObservableCollection(Of clsConfigCMICGIDATA)
        Return Nothing
    End Function

    Public Overrides Function readConfigUDPCMIREADfromDB() As ObjectModel.ObservableCollection(Of clsConfigUDPCMI)
        Return Nothing
    End Function

#End Region ' CMI

#Region "DBGeneric"

    ''' <summary>
    ''' Returns Nothing, so code that sets CommandText on the result raises NullReferenceException.
    ''' </summary>
    Public Overrides Function GetDBCommand() As System.Data.Common.DbCommand
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for any name and value, so a parameter list built from these calls holds
    ''' Nothing entries.
    ''' </summary>
    Public Overrides Function GetDBParameter(name As String, value As Object) As System.Data.Common.DbParameter
        Return Nothing
    End Function

    ''' <summary>
    ''' commandobj is ByRef but is not replaced or filled in, and the reader result is Nothing for
    ''' any statement.
    ''' </summary>
    Public Overrides Function DoExecuteReader(_statement As String, ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = 0) As Common.DbDataReader
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 affected rows for any statement. SQLParameters, even when supplied, play no part
    ''' in the result.
    ''' </summary>
    Public Overrides Function DoExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = 0, Optional SQLParameters As List(Of Common.DbParameter) = Nothing) As Integer
        Return Nothing
    End Function

    Public Overrides Function DoExecuteNonQuery(ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = 0) As Integer
        Return Nothing
    End Function

    Public Overrides Function DoExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = 0, Optional SQLParameters As List(Of Common.DbParameter) = Nothing) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' The scalar result is 0 for either overload, so a COUNT-style query reads as 0.
    ''' </summary>
    Public Overrides Function DoExecuteScalar(ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = 0) As Integer
        Return Nothing
    End Function

#End Region ' DBGeneric

#Region "S7"

    ''' <summary>
    ''' The S7 loaders return new empty collections. Parent is ByRef but keeps the caller's
    ''' reference.
    ''' </summary>
    Public Overrides Function LoadS7() As ObjectModel.ObservableCollection(Of clsConfigS7Base)
        Return New ObjectModel.ObservableCollection(Of clsConfigS7Base)
    End Function

    Public Overrides Function LoadS7WriteConfig(refsname As String, ByRef Parent As clsConfigS7Base) As ObjectModel.ObservableCollection(Of clsConfigS7WriteConfig)
        Return New ObjectModel.ObservableCollection(Of clsConfigS7WriteConfig)
    End Function

    Public Overrides Function LoadS7ReadBase(refsname As String, ByRef Parent As clsConfigS7Base) As ObjectModel.ObservableCollection(Of clsConfigS7ReadMainConfig)
        Return New ObjectModel.ObservableCollection(Of clsConfigS7ReadMainConfig)
    End Function

    Public Overrides Function LoadS7ReadConfig(refsname As String, refdbnumber As Integer, ByRef Parent As clsConfigS7ReadMainConfig) As ObjectModel.ObservableCollection(Of clsConfigS7ReadSubConfig)
        Return New ObjectModel.ObservableCollection(Of clsConfigS7ReadSubConfig)
    End Function

    ''' <summary>
    ''' The S7 writers return 0 for any object or collection passed.
    ''' </summary>
    Public Overrides Function schreibeS7BySName(S7Main As clsConfigS7Base) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeS7WriteConfig(WriteConfigs As ObjectModel.ObservableCollection(Of clsConfigS7WriteConfig)) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeS7ReadBase(ReadBase As ObjectModel.ObservableCollection(Of clsConfigS7ReadMainConfig)) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeS7ReadSub(ReadBase As ObjectModel.ObservableCollection(Of clsConfigS7ReadSubConfig)) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 for any table name and connection type.
    ''' </summary>
    Public Overrides Function GibtsTabelleNew(tabelle_name As String, conntype As DBConnectionType) As Integer
        Return Nothing
    End Function

#End Region ' S7

#Region "Beckhoff"

    ''' <summary>
    ''' Returns Nothing rather than an empty collection.
    ''' </summary>
    Public Overrides Function ReadConfigBeckhoffFromDB() As ObjectModel.ObservableCollection(Of clsConfigBeckhoffNet)
        Return Nothing
    End Function

#End Region ' Beckhoff

#Region "Formeln"

    ''' <summary>
    ''' Returns an empty formula collection for either Upload value, and neither formula writer
    ''' below adds to it.
    ''' </summary>
    Public Overrides Function LoadFormeln(Optional Upload As Boolean = False) As ObjectModel.ObservableCollection(Of clsFormel)
        Return New ObjectModel.ObservableCollection(Of clsFormel)
    End Function

    Public Overrides Function schreibeFormelBySName(Formel As clsFormel) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeFormel(Formel As clsFormel) As Integer
        Return Nothing
    End Function

#End Region ' Formeln

#Region "Modbus"

    ''' <summary>
    ''' The Modbus writers return 0, and the readers that follow, including the slave address reader
    ''' for any refObj, return Nothing.
    ''' </summary>
    Public Overrides Function schreibeConfigNModBusSlave(config As clsConfigNModbusSlave) As Integer
        Return Nothing
    End Function

    Public Overrides Function schreibeConfigNModBusMaster(Config As clsConfigNModBusMaster) As Integer
        Return Nothing
    End Function

    Public Overrides Function readConfigModBusMaster(Optional _onlyActive As Boolean = False) As ObjectModel.ObservableCollection(Of clsConfigNModBusMaster)
        Return Nothing
    End Function

    Public Overrides Function readConfigModBusSlave() As ObjectModel.ObservableCollection(Of clsConfigNModbusSlave)
        Return Nothing
    End Function

    Public Overrides Function readConfigModBustSlaveDKAddr(refObj As clsConfigNModbusSlave) As ObjectModel.ObservableCollection(Of clsConfigNModbusDKAddr)
        Return Nothing
    End Function

#End Region ' Modbus

#Region "BasicUDP"

    ''' <summary>
    ''' Delete gives False. LoadBasicUDP returns an empty collection, and schreibeBasicUDP returns
    ''' 0.
    ''' </summary>
    Public Overrides Function DeleteBasicUDPBySName(sName As String) As Boolean
        Return Nothing
    End Function

    Public Overrides Function LoadBasicUDP() As ObjectModel.ObservableCollection(Of clsBasicUDP)
        Return New ObjectModel.ObservableCollection(Of clsBasicUDP)
    End Function

    Public Overrides Function schreibeBasicUDP(Data As clsBasicUDP) As Integer
        Return Nothing
    End Function

#End Region ' BasicUDP

    ''' <summary>
    ''' Returns Nothing instead of a map from each written clsDataKonfig to its ID, so callers must
    ''' check the result before indexing it by a DK.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigsBySNameWithoutReloadWithLastValue(DKs As List(Of clsDataKonfig)) As Dictionary(Of clsDataKonfig, Long)
        Return Nothing
    End Function
End Class
