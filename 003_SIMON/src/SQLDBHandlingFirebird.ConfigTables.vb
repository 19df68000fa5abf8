Imports FirebirdSql.Data.FirebirdClient
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Legt alle internen Tabellen für z.B. Konfigws an
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub alleTabellenInConfigDBanlegenNew()
        ' Everything runs inside one Try. The first failing step skips all later tables, every
        ' default setting and the indexes. Whatever was created before the failure stays in place.
        Try
            ' One command object is shared by all the CreateTable calls that follow.
            Dim cmd As New FbCommand With {
                .Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            }
            ' TBILDER is the first table created, so if the connection or this call throws,
            ' control goes straight to the catch and nothing after it is created. The fourth
            ' argument is "id" for tables that declare an ID column and "" for those that don't.
            ' pfad uses varcharMaxFunction, while orgname uses the 255 helper.
            CreateTable(cmd, "TBILDER", $"ID int not null, pfad {varcharMaxFunction}, orgname {varchar255Function} default NULL, binary BLOB default NULL", "id", DBConnectionType.ConfigConnection)
            ' TCONFIGAPICLASS has no minversion or maxversion columns. DBUpdate101_102 adds both
            ' and DBUpdate102_103 drops them again, so this layout matches what those two steps
            ' leave behind.
            CreateTable(cmd, "TCONFIGAPICLASS", $"ID int not null, SNAME {varchar255Function} not null, CLASS_BODY BLOB SUB_TYPE TEXT", "id", DBConnectionType.ConfigConnection)
            ' minversion and maxversion stay on this table because DBUpdate102_103 drops them only
            ' from TConfigApiClass. RETURNVALUETYPE is not null with default 'object', so an
            ' insert that omits it stores 'object'.
            CreateTable(cmd, "TCONFIGAPIMETHOD", $"ID int not null, SNAME {varchar255Function} not null, RETURNVALUETYPE {varchar255Function} default 'object' not null, METHOD_BODY BLOB SUB_TYPE TEXT, IS_ACTIVE int default 0, minversion int, maxversion int", "id", DBConnectionType.ConfigConnection)
            ' This table and the other ones created with an empty key argument have no ID column.
            ' Their rows are only told apart by their text columns.
            CreateTable(cmd, "TCONFIGBACNETPROP", $"DEVICE {varchar255Function} default '', INSTANCE {varchar255Function} default '', REFDK {varchar255Function} default '', IP {varchar255Function} default '', INTERVAL int default 0", "", DBConnectionType.ConfigConnection)
            ' 47808 is the standard BACnet/IP UDP port.
            CreateTable(cmd, "TCONFIGBACNETTRANSPORT", $"SNAME {varchar255Function} default '', PORT int default 47808, TRANSPORTTYP int default 0", "", DBConnectionType.ConfigConnection)
            ' DEZIMALEN defaults to 0, INTERVAL to 1000 and AKTIV to 0. BTYPE has no default, so
            ' an insert that omits it stores NULL, unlike the other text columns here.
            CreateTable(cmd, "TCONFIGBECKHOFFR", $"ID int not null, PORT int default 0, IGRP {varchar255Function} default '', IOFFS {varchar255Function} default '', BTYPE {varchar255Function}, DEZIMALEN int default 0, INTERVAL int default 1000, REFSNAME {varchar255Function} default '', AKTIV int default 0", "id", DBConnectionType.ConfigConnection)
            ' The write table has the read table's columns without INTERVAL.
            CreateTable(cmd, "TCONFIGBECKHOFFW", $"ID int not null, PORT int default 0, IGRP {varchar255Function} default '', IOFFS {varchar255Function} default '', BTYPE {varchar255Function}, DEZIMALEN int default 0, REFSNAME {varchar255Function} default '', AKTIV int default 0", "id", DBConnectionType.ConfigConnection)
            ' DIVTAG has no default and stays NULL when omitted, while REFSNAME falls back to ''.
            CreateTable(cmd, "TCONFIGCMICGIDATA", $"ID int not null, DIVTAG {varchar255Function}, REFSNAME {varchar255Function} default ''", "id", DBConnectionType.ConfigConnection)
            ' IP is varchar(15), exactly the length of the longest dotted IPv4 text, e.g.
            ' 255.255.255.255. None of these columns has a default.
            CreateTable(cmd, "TCONFIGCMICGINET", $"ID int not null, BEZ {varchar255Function}, IP varchar(15), CGI {varchar255Function}, USERNAME {varchar255Function}, PASS {varchar255Function}, INTERVAL int", "id", DBConnectionType.ConfigConnection)
            ' 3671 is the standard KNXnet/IP port.
            CreateTable(cmd, "TCONFIGKNXNET", $"SNAME {varchar255Function} default '', IP {varchar255Function} default '', PORT int default 3671, IPTYP int default 0, INTERVAL int default 0", "", DBConnectionType.ConfigConnection)
            ' DOREQUEST is the only column this read table has that TCONFIGKNXW lacks. Otherwise
            ' the two share the same layout and defaults.
            CreateTable(cmd, "TCONFIGKNXR", $"ID int not null, REFNET {varchar255Function} default '', ADDRESS {varchar255Function} default '', KNXTYP {varchar255Function} default '', REFDK {varchar255Function} default '', DOREQUEST int default 0", "id", DBConnectionType.ConfigConnection)
            ' REFNET is a text column, so any link from these rows to another table is made by
            ' text and not by an integer ID.
            CreateTable(cmd, "TCONFIGKNXW", $"ID int not null, REFNET {varchar255Function} default '', ADDRESS {varchar255Function} default '', KNXTYP {varchar255Function} default '', REFDK {varchar255Function} default ''", "id", DBConnectionType.ConfigConnection)
            ' The DEF* columns default to 1, while the matching per-address columns in the read
            ' and write address tables default to 0. PORT defaults to 0 here, unlike the slave's
            ' 502.
            CreateTable(cmd, "TCONFIGNMODBUSMASTER", $"ID int not null, SNAME {varchar255Function} default '', BEZ {varchar255Function} default '', IP {varchar255Function} default '', PORT int default 0, ACTIVE int default 0, DEFREGDATAFORMAT int default 1, DEFCROSSREGDATAFORMAT int default 1, DEFSLAVEID int default 1, INTERVAL int default 1000", "id", DBConnectionType.ConfigConnection)
            ' The read table has CYCLESINTERVAL and the matching write table has not. Otherwise
            ' the two share the same column layout.
            CreateTable(cmd, "TCONFIGNMODBUSMASTERREADADDR", $"REFSNAME {varchar255Function} default '', DK {varchar255Function} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, SLAVEID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1, CYCLESINTERVAL int default 1", "", DBConnectionType.ConfigConnection)
            ' The write table is created without cyclesinterval. DBUpdate108_109 is the step that
            ' adds it, with default 60, and fills it on existing rows.
            CreateTable(cmd, "TCONFIGNMODBUSMASTERWRITEADDR", $"REFSNAME {varchar255Function} default '', DK {varchar255Function} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, SLAVEID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1", "", DBConnectionType.ConfigConnection)
            ' 502 is the standard Modbus TCP port, used as the default listening port for a new
            ' slave.
            CreateTable(cmd, "TCONFIGNMODBUSSLAVE", $"ID int not null, SNAME {varchar255Function} default '', BEZ {varchar255Function} default '', PORT int default 502, ACTIVE int default 0, DEFREGDATAFORMAT int default 1, DEFCROSSREGDATAFORMAT int default 1, UNITIDS {varchar255Function} default ''", "id", DBConnectionType.ConfigConnection)
            ' This has the same columns as the master write table, except that UNITID stands where
            ' the master tables have SLAVEID.
            CreateTable(cmd, "TCONFIGNMODBUSSLAVEDKADDR", $"REFSNAME {varchar255Function} default '', DK {varchar255Function} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, UNITID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1", "", DBConnectionType.ConfigConnection)
            ' INTERVAL defaults to 1000 and ACTIVE to 0, the same pair of defaults
            ' TCONFIGNMODBUSMASTER uses.
            CreateTable(cmd, "TCONFIGOPCCLIENT", $"ID int not null, SNAME {varchar255Function} default '', BEZ {varchar255Function} default '', ENDPOINT {varchar255Function} default '', ACTIVE int default 0, INTERVAL int default 1000", "id", DBConnectionType.ConfigConnection)
            ' The OPC read and write address tables share one layout, and TEILER defaults to 1 as
            ' it does in the other address tables.
            CreateTable(cmd, "TCONFIGOPCCLIENTREADADD", $"ID int not null, REFSNAME {varchar255Function} default '', DK {varchar255Function} default '', NODEID {varchar255Function} default '', TEILER int default 1", "id", DBConnectionType.ConfigConnection)
            CreateTable(cmd, "TCONFIGOPCCLIENTWRITEADD", $"ID int not null, REFSNAME {varchar255Function} default '', DK {varchar255Function} default '', NODEID {varchar255Function} default '', TEILER int default 1", "id", DBConnectionType.ConfigConnection)
            ' 161 is the standard SNMP agent port.
            CreateTable(cmd, "TCONFIGSNMP", $"ID int not null, SNAME {varchar255Function} default '', BEZ {varchar255Function} default '', IP {varchar255Function} default '', PORT int default 161, COMMUNITY {varchar255Function} default '', VERSION {varchar255Function} default 'V1', ACTIVE int default 0, INTERVAL int default 1000, TIMEOUT int default 5000", "id", DBConnectionType.ConfigConnection)
            ' A row's own TIMEOUT defaults to 0, while TCONFIGSNMP's TIMEOUT defaults to 5000.
            ' CYCLESINTERVAL defaults to 1, as in the Modbus read table.
            CreateTable(cmd, "TCONFIGSNMPREADADDR", $"ID int not null, REFSNAME {varchar255Function} default '', DK {varchar255Function} default '', OID {varchar255Function} default '', CYCLESINTERVAL int default 1, TEILER int default 1, TIMEOUT int default 0", "id", DBConnectionType.ConfigConnection)
            ' The SNMP write table drops CYCLESINTERVAL and TIMEOUT from the read layout.
            CreateTable(cmd, "TCONFIGSNMPWRITEADDR", $"ID int not null, REFSNAME {varchar255Function} default '', DK {varchar255Function} default '', OID {varchar255Function} default '', TEILER int default 1", "id", DBConnectionType.ConfigConnection)
            ' ANALOG_DIGITAL is char(1), so it holds a single character. KNOTEN and PDO have no
            ' default and stay NULL when omitted.
            CreateTable(cmd, "TCONFIGUDPCMIREAD", $"ID int not null, IP varchar(15), KNOTEN int, PDO int, ANALOG_DIGITAL char(1), REFSNAME {varchar255Function} default ''", "id", DBConnectionType.ConfigConnection)
            ' The write table adds RAW, RAW_VALUE and AKTIV to the read layout. RAW_VALUE has no
            ' default, so it is NULL unless set.
            CreateTable(cmd, "TCONFIGUDPCMIWRITE", $"ID int not null, IP varchar(15), KNOTEN int, PDO int, ANALOG_DIGITAL char(1), RAW int default 0, RAW_VALUE {numeric18_6Function}, AKTIV int default 0, REFSNAME {varchar255Function} default ''", "id", DBConnectionType.ConfigConnection)
            ' The last value has a separate column for each kind: numeric, smallint, int and text,
            ' plus the update timestamp.
            CreateTable(cmd, "TDATAKONFIG", $"ID int not null, BEZ {varchar255Function}, DEZIMALEN int, EINHEIT {varchar10Function}, VALUETYP int, LASTVALUENUMERIC {numeric18_6Function}, LASTVALUEBOOL smallint, LASTVALUEINT int, LASTVALUETEXT {varcharMaxFunction}, LASTVALUEUPDATE timestamp, TIMEPERIOD int default 0, SNAME {varchar255Function} default '', HISTORY int default 0, FILTEROUT int default 0, ONLYONCHANGE int, TIME2CHANGE int, ONLYONCHANGELEVEL {numeric18_6Function}, MINVALUE {numeric18_6Function} default 0, MAXVALUE {numeric18_6Function} default 0, VALUECHANGERANGE {numeric18_6Function} default 0, VALUECHANGETIMERANGE int default 0, IGNOREVALUES {varchar255Function}, ROUTERTARGETNETWORK {varchar255Function}, MAXHISTORYCOUNT int default 0, REVISIONSSICHER int default 0, TIMEPERIODHISTORY int default 0, FALLBACKWERT {numeric18_6Function} default 0, FALLBACKZEIT bigint default 0, INITWERTVERWENDEN int default 0, INITWERT {numeric18_6Function} default 0", "id", DBConnectionType.ConfigConnection)
            ' Rows here are matched by SNAME alone. There is no ID column and no index on it.
            CreateTable(cmd, "TDATAKONFIGBLOB", $"SNAME {varchar255Function} default '', LASTVALUE BLOB SUB_TYPE TEXT", "", DBConnectionType.ConfigConnection)
            ' VON and BIS are varchar columns, not timestamps, so whatever range they hold is
            ' stored and compared as text. VORLAGE is a text BLOB.
            CreateTable(cmd, "TEXPORT", $"ID int not null, SNAME {varchar255Function}, VON {varchar255Function}, BIS {varchar255Function}, PFAD {varchar255Function}, FILENAME {varchar255Function}, SINGLEFILE int, VORLAGE BLOB SUB_TYPE TEXT, DATEITYP {varchar255Function} default '', EXPORTTYP int default 0", "id", DBConnectionType.ConfigConnection)
            ' REFEXPORT is varchar, so rows refer by text and not by an integer ID.
            CreateTable(cmd, "TEXPORTDATAKONFIGS", $"ID int not null, SNAME {varchar255Function}, REFEXPORT {varchar255Function}", "id", DBConnectionType.ConfigConnection)
            ' All three text columns lack defaults and become NULL when an insert leaves them out.
            CreateTable(cmd, "TFILTERIN", $"ID int not null, SOURCESIMON {varchar255Function}, SOURCESNAME {varchar255Function}, ZIELSNAME {varchar255Function}", "id", DBConnectionType.ConfigConnection)
            ' FORMEL uses varcharMaxFunction, the wider text helper, and ISTAKTIV defaults to 0.
            CreateTable(cmd, "TFORMEL", $"ID int not null, SNAME {varchar255Function}, BEZ {varchar255Function}, FORMEL {varcharMaxFunction}, ZIELSNAME {varchar255Function}, ISTAKTIV int default 0", "id", DBConnectionType.ConfigConnection)
            ' TLASTGANG is the only table in this method whose ID is declared unique in its column
            ' list. The three timestamp columns have no default.
            CreateTable(cmd, "TLASTGANG", $"ID int unique not null, SNAME {varchar255Function} default '', REFSNAME {varchar255Function} default '', BEZ {varchar255Function} default '', CALCULATIONS BLOB SUB_TYPE TEXT, LASTVALUEUPDATE timestamp, CALCINTERVALBEGIN timestamp, CALCINTERVALEND timestamp, CALCMODE int default 0, AUTOCALC int default 0", "id", DBConnectionType.ConfigConnection)
            ' The column count is fixed: 10 PARAMNAME columns, 10 numeric, 10 int and 25 string
            ' parameters. Code that reads them by position must stay within these ranges.
            CreateTable(cmd, "TMACROS", $"ID int not null, SNAME {varchar255Function}, REFMACROVORLAGE {varchar255Function}, ISTAKTIV int, MACROTEXT BLOB SUB_TYPE TEXT, PARAMNAME01 {varchar255Function}, PARAMNAME02 {varchar255Function}, PARAMNAME03 {varchar255Function}, PARAMNAME04 {varchar255Function}, PARAMNAME05 {varchar255Function}, PARAMNAME06 {varchar255Function}, PARAMNAME07 {varchar255Function}, PARAMNAME08 {varchar255Function}, PARAMNAME09 {varchar255Function}, PARAMNAME10 {varchar255Function}, NUMERICPARAM01 {numeric18_6Function}, NUMERICPARAM02 {numeric18_6Function}, NUMERICPARAM03 {numeric18_6Function}, NUMERICPARAM04 {numeric18_6Function}, NUMERICPARAM05 {numeric18_6Function}, NUMERICPARAM06 {numeric18_6Function}, NUMERICPARAM07 {numeric18_6Function}, NUMERICPARAM08 {numeric18_6Function}, NUMERICPARAM09 {numeric18_6Function}, NUMERICPARAM10 {numeric18_6Function}, INTPARAM01 int, INTPARAM02 int, INTPARAM03 int, INTPARAM04 int, INTPARAM05 int, INTPARAM06 int, INTPARAM07 int, INTPARAM08 int, INTPARAM09 int, INTPARAM10 int, STRINGPARAM01 {varchar255Function}, STRINGPARAM02 {varchar255Function}, STRINGPARAM03 {varchar255Function}, STRINGPARAM04 {varchar255Function}, STRINGPARAM05 {varchar255Function}, STRINGPARAM06 {varchar255Function}, STRINGPARAM07 {varchar255Function}, STRINGPARAM08 {varchar255Function}, STRINGPARAM09 {varchar255Function}, STRINGPARAM10 {varchar255Function}, STRINGPARAM11 {varchar255Function}, STRINGPARAM12 {varchar255Function}, STRINGPARAM13 {varchar255Function}, STRINGPARAM14 {varchar255Function}, STRINGPARAM15 {varchar255Function}, STRINGPARAM16 {varchar255Function}, STRINGPARAM17 {varchar255Function}, STRINGPARAM18 {varchar255Function}, STRINGPARAM19 {varchar255Function}, STRINGPARAM20 {varchar255Function}, STRINGPARAM21 {varchar255Function}, STRINGPARAM22 {varchar255Function}, STRINGPARAM23 {varchar255Function}, STRINGPARAM24 {varchar255Function}, STRINGPARAM25 {varchar255Function}", "id", DBConnectionType.ConfigConnection)
            ' PARAMNAME01 to PARAMNAME10 mirror the same ten columns in TMACROS.
            CreateTable(cmd, "TMACROVORLAGEN", $"ID int not null, SNAME {varchar255Function}, MACROTEXT BLOB SUB_TYPE TEXT, MACROXAML BLOB SUB_TYPE TEXT, PARAMNAME01 {varchar255Function}, PARAMNAME02 {varchar255Function}, PARAMNAME03 {varchar255Function}, PARAMNAME04 {varchar255Function}, PARAMNAME05 {varchar255Function}, PARAMNAME06 {varchar255Function}, PARAMNAME07 {varchar255Function}, PARAMNAME08 {varchar255Function}, PARAMNAME09 {varchar255Function}, PARAMNAME10 {varchar255Function}", "id", DBConnectionType.ConfigConnection)
            ' PASSWORT is a plain varchar. DBUpdate104_105 later overwrites every row with a
            ' nonzero ID with encrypted text in this same column. SSL and PORT default to 0.
            CreateTable(cmd, "TMAILING", $"ID int not null, SNAME {varchar255Function}, SERVER {varchar255Function}, USERNAME {varchar255Function}, PASSWORT {varchar255Function}, SSL int default 0, PORT int default 0", "id", DBConnectionType.ConfigConnection)
            ' The message text is split over five fixed columns, TEXT1 to TEXT5, each sized by the
            ' 255 helper.
            CreateTable(cmd, "TMELDUNG", $"ID int not null, SNAME {varchar255Function}, TYP int, ZIEL {varchar255Function}, TEXT1 {varchar255Function}, TEXT2 {varchar255Function}, TEXT3 {varchar255Function}, TEXT4 {varchar255Function}, TEXT5 {varchar255Function}", "id", DBConnectionType.ConfigConnection)
            ' WEIGHTS is a text BLOB, while STDMEANS, STDDEV and STDDISTINCT are limited by the
            ' 255 helper. TRAINLASTDATE has no default and starts as NULL.
            CreateTable(cmd, "TNEURALNETWORKBASE", $"ID int not null, SNAME {varchar255Function} default '', BEZ {varchar255Function} default '', INPUTDK {varchar255Function} default '', INPUTNEURONS {varchar255Function} default '', NEURONTYPES {varchar255Function} default '', HIDDENCOUNT int default 0, LEARNINGRATE {numeric18_6Function} default 0, MOMENTUM {numeric18_6Function} default 0, EPOCHS int default 0, WEIGHTS BLOB SUB_TYPE TEXT, STDMEANS {varchar255Function} default '', STDDEV {varchar255Function} default '', STDDISTINCT {varchar255Function} default '', STANDARDIZE int default 0, ISACTIVE int default 0, TRAINROWPERCENT {numeric18_6Function} default 0, TRAININTERVAL int default 0, TRAININTERVALAMOUNT int default 0, TRAINLASTDATE timestamp", "id", DBConnectionType.ConfigConnection)
            ' BOPERATOR uses varchar10Function, so operator text has to fit that smaller size. The
            ' T-prefixed and F-prefixed column groups mirror each other.
            CreateTable(cmd, "TREGEL", $"ID int not null, SNAME {varchar255Function}, BOPERATOR {varchar10Function}, TTARGETDATAKONFIG {varchar255Function}, TTYP int, TVALUE {varchar255Function}, FTARGETDATAKONFIG {varchar255Function}, FTYP int, FVALUE {varchar255Function}, ISTAKTIV int default 0, TRIGGERALWAYS int default 0", "id", DBConnectionType.ConfigConnection)
            ' OPERATOR here is also sized by varchar10Function, like BOPERATOR in TREGEL.
            CreateTable(cmd, "TREGELDETAIL", $"ID int not null, REFSNAME {varchar255Function}, OPERATOR {varchar10Function}, REFDATAKONFIG {varchar255Function}, CTYP int, CVALUE {varchar255Function}", "id", DBConnectionType.ConfigConnection)
            ' ERGTYP, REGTYP and POS default to 0, and the text columns have no default.
            CreateTable(cmd, "TREGELERG", $"ID int not null, REFSNAME {varchar255Function}, ERGTYP int default 0, REGTYP int default 0, ERGVALUE {varchar255Function}, TARGETDATAKONFIG {varchar255Function}, POS int default 0", "id", DBConnectionType.ConfigConnection)
            ' IP here is varchar(50), wider than the 15 characters used for IP columns elsewhere
            ' in this method.
            CreateTable(cmd, "TS7BASE", $"ID int not null, SNAME {varchar255Function}, IP varchar(50), RACK int default 0, SLOT int default 0, READINTERVAL bigint default 0, ISTAKTIV int default 0", "id", DBConnectionType.ConfigConnection)
            ' The read base names its block number DBNUMBER, while TS7READCONFIGS uses
            ' REFDBNUMBER.
            CreateTable(cmd, "TS7READBASE", $"ID int not null, REFSNAME {varchar255Function}, DBNUMBER int default 0, BUFFERSIZE int default 0, ISTAKTIV int default 0", "id", DBConnectionType.ConfigConnection)
            ' MPOSITION, BITPOSITION and TYP default to 0 here and in TS7WRITECONFIGS.
            CreateTable(cmd, "TS7READCONFIGS", $"ID int not null, REFSNAME {varchar255Function}, REFDBNUMBER int default 0, MPOSITION int default 0, BITPOSITION int default 0, TYP int default 0, REFDK {varchar255Function}, ISTAKTIV int default 0", "id", DBConnectionType.ConfigConnection)
            ' REFDK comes before DBNUMBER here but after it in TS7READCONFIGS. Code that reads
            ' columns by position must follow each table's own order.
            CreateTable(cmd, "TS7WRITECONFIGS", $"ID int not null, REFSNAME {varchar255Function}, REFDK {varchar255Function}, DBNUMBER int default 0, MPOSITION int default 0, BITPOSITION int default 0, TYP int default 0, ISTAKTIV int default 0", "id", DBConnectionType.ConfigConnection)
            ' BXAML is a text BLOB with no length limit from the varchar helpers.
            CreateTable(cmd, "TSCHEMA", $"ID int not null, BEZ {varchar255Function}, SNAME {varchar255Function}, BXAML BLOB SUB_TYPE TEXT", "id", DBConnectionType.ConfigConnection)
            ' The IP column defaults to the IPv4 limited broadcast address. A new row with no
            ' address set therefore carries that address, not an empty value.
            CreateTable(cmd, "TUDPRECEIVE", $"ID int not null, SNAME {varchar255Function} default '', PORT int default 0, IP varchar(20) default '255.255.255.255', REFSNAME {varchar255Function} default '', CRYPT int default 0, AKTIV int default 1", "id", DBConnectionType.ConfigConnection)
            ' Both a PASSWORT text column and the PasswortHash, HashSalt and HashIterations
            ' columns are created, so a user row can carry either form.
            CreateTable(cmd, "TUSER", $"ID int not null, BENUTZERNAME {varchar255Function}, PASSWORT {varchar255Function}, STARTUPSCHEMA {varchar255Function}, RIGHTCONFIG int default 0, RIGHTUSER int default 0, RIGHTREGELN int default 0, RIGHTXAML int default 0, RIGHTDK int default 0, RIGHTCALC int default 0, USERXAMLTAG {varchar255Function}, PasswortHash BLOB, HashSalt BLOB, HashIterations int", "id", DBConnectionType.ConfigConnection)
            ' BHTML is a text BLOB, as BXAML is in TSCHEMA.
            CreateTable(cmd, "TWWWSCHEMA", $"ID int not null, SNAME {varchar255Function}, BEZ {varchar255Function}, BHTML BLOB SUB_TYPE TEXT", "id", DBConnectionType.ConfigConnection)
            ' integer and int are the same type in Firebird.
            CreateTable(cmd, "TConfigBACnetServerProp", $"REFDK {varchar255Function}, BACnetKey {varchar255Function}, BACnetType integer default 0", "", DBConnectionType.ConfigConnection)
            ' This table's name comes from getXNSystemNameByConnType. It must exist before the
            ' schreibeXNSystem calls below write their rows into it, so it has to stay ahead of
            ' them.
            CreateTable(cmd, getXNSystemNameByConnType(DBConnectionType.ConfigConnection), $"ID int not null, BEZ {varchar255Function}, WERTNR int, WERTTEXT BLOB SUB_TYPE TEXT", "id", DBConnectionType.ConfigConnection)
            ' Every default is stored as text in WERTTEXT, including the version, the intervals,
            ' the ports and the 0/1 flags. Readers must parse these values, and an empty string
            ' has to be handled wherever a number is expected.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "version", .WERTTEXT = "10.5"}, DBConnectionType.ConfigConnection)
            ' This row and the other keys written with "" exist after setup but hold an empty
            ' WERTTEXT, so a reader finds the key present without a value.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "tdb", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' Colours are stored as '#' followed by eight hex digits. appfont uses the same form.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "appbackground", .WERTTEXT = "#FFFFFFF0"}, DBConnectionType.ConfigConnection)
            ' appfont uses the same '#' plus eight hex digit form as appbackground.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "appfont", .WERTTEXT = "#FFFF000F"}, DBConnectionType.ConfigConnection)
            ' Each *_istaktiv and *_aktiv key is written as "0" except router_istaktiv.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "mig_istaktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            ' mig_interval is stored as the text "60" and has to be parsed before use.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "mig_interval", .WERTTEXT = "60"}, DBConnectionType.ConfigConnection)
            ' iname is one of the few defaults with a fixed non-empty text value.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "iname", .WERTTEXT = "SiMon"}, DBConnectionType.ConfigConnection)
            ' tudp starts empty, like tdb.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "tudp", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' sms_user, sms_custid and sms_pwd all start empty. DBUpdate104_105 encrypts sms_pwd
            ' only when it is not blank, so an empty default stays empty.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "sms_user", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "sms_custid", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "sms_pwd", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' The weather keys start inactive.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "wetter_istaktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            ' wetter_interval is stored as the text "3600".
            schreibeXNSystem(New clsXNSystem With {.BEZ = "wetter_interval", .WERTTEXT = "3600"}, DBConnectionType.ConfigConnection)
            ' Longitude and latitude start as empty text, not as a number, so a numeric parse of
            ' them fails until they are set.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "wetter_longitude", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "wetter_latitude", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' The CMI read and write keys each pair an "_aktiv" flag with a "_port" value.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "cancmiread_aktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            ' cancmiread_port and cancmiwrite_port default to the same port value.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "cancmiread_port", .WERTTEXT = "5441"}, DBConnectionType.ConfigConnection)
            ' The write flag also starts at "0".
            schreibeXNSystem(New clsXNSystem With {.BEZ = "cancmiwrite_aktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "cancmiwrite_port", .WERTTEXT = "5441"}, DBConnectionType.ConfigConnection)
            ' fehlerprotokoll starts at "0".
            schreibeXNSystem(New clsXNSystem With {.BEZ = "fehlerprotokoll", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            ' IOLucid_aktiv and IOSainSmart_aktiv both start at "0".
            schreibeXNSystem(New clsXNSystem With {.BEZ = "IOLucid_aktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "IOSainSmart_aktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "udplisten", .WERTTEXT = "0.0.0.0"}, DBConnectionType.ConfigConnection)
            ' TWCF and targetrouter hold host names as plain text.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "TWCF", .WERTTEXT = "stats.host.example"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "targetrouter", .WERTTEXT = "router.host.example"}, DBConnectionType.ConfigConnection)
            ' routerport is the text "80", and any reader must convert it to a number.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "routerport", .WERTTEXT = "80"}, DBConnectionType.ConfigConnection)
            ' router_istaktiv is the only flag written here as "1".
            schreibeXNSystem(New clsXNSystem With {.BEZ = "router_istaktiv", .WERTTEXT = "1"}, DBConnectionType.ConfigConnection)
            ' DBCleaner_istaktiv starts at "0".
            schreibeXNSystem(New clsXNSystem With {.BEZ = "DBCleaner_istaktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            ' The email keys all start empty. Even email_port and email_ssl are "" and not "0", so
            ' they need the empty-string handling described above.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_host", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_user", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' DBUpdate104_105 encrypts email_pass only when it is not blank, so this empty default
            ' stays as it is.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_pass", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_port", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_box", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_ssl", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' router_allowednetworks starts empty. DBUpdate107_108 writes a separate
            ' AllowedCrossNetworks key with "*".
            schreibeXNSystem(New clsXNSystem With {.BEZ = "router_allowednetworks", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "redundanz_ip", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "macrocode", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' CPUUsageInterval is the last default. Any failure while writing a default skips the
            ' remaining ones and all three indexes.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "CPUUsageInterval", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            'neue indexe
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' Firebird rejects CREATE INDEX when an index of that name already exists. Running
            ' this on a database that already has these indexes throws here, and the catch below
            ' handles it.
            cmd.CommandText = "CREATE INDEX ""INDEXIDDATAKONFIG"" ON ""TDATAKONFIG"" (""ID"")"
            ' Just before this step, cmd is given a fresh connection from GetNewFBConnection,
            ' which replaces the one set at the start of the method.
            cmd.ExecuteNonQuery()
            ' This index covers lookups on TDATAKONFIG by SNAME. The preceding one covers lookups
            ' by ID.
            cmd.CommandText = "CREATE INDEX ""INDEXSNAMEDATAKONFIG"" ON ""TDATAKONFIG"" (""SNAME"")"
            ' If INDEXIDDATAKONFIG already exists, the exception above skips this index and the
            ' next one too.
            cmd.ExecuteNonQuery()
            ' The name is quoted, so it is used exactly as written. TLASTGANG already declares its
            ' ID as unique not null in its CreateTable call.
            cmd.CommandText = "CREATE UNIQUE INDEX ""RDB$1"" ON ""TLASTGANG"" (""ID"")"
            ' This statement is last, so if it fails, both TDATAKONFIG indexes have already been
            ' created and stay in place.
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' The exception is logged and not rethrown, so the caller cannot tell whether setup
            ' finished or stopped partway.
            LogError(ex, True, True)
        End Try
    End Sub

End Class
