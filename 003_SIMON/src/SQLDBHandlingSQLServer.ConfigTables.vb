Imports System.Data.SqlClient
Imports PelnoVia

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Creates the configuration schema in a fixed order: all tables, then the default settings
    ''' rows, then the indexes. Each step depends on the one before, since the settings rows need
    ''' the settings table and the indexes need TDATAKONFIG and TLASTGANG.
    ''' </summary>
    Public Overrides Sub alleTabellenInConfigDBanlegenNew()
        ' Any exception ends the whole sequence at that point. Tables already created stay in
        ' place, and later tables, settings rows and indexes are not written. The exception goes
        ' to LogError rather than being rethrown here.
        Try
            ' One SqlCommand serves all CreateTable calls and the later index statements.
            Dim CommandSQL As New SqlCommand
            ' The connection type requested here is the same one passed as the last argument to
            ' every CreateTable call below, so all these tables are created in the config database
            ' through this one command object.
            CommandSQL.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            ' These four columns are the ones the image loaders in this class read back. binary
            ' uses BlobFunction, the only column in this method built from it; all other large
            ' columns use BlobTextFunction. The loaders cast binary to Byte() and null-check both
            ' orgname and binary, which default to NULL here.
            CreateTable(CommandSQL, "TBILDER", String.Format("ID {0}, pfad {1}, orgname {2} default NULL, binary {3} default NULL", autoincText, varcharMaxFunction, varchar255Function, BlobFunction), DBConnectionType.ConfigConnection)
            ' Three placeholders take three arguments. SNAME is declared not null, so an insert
            ' without it is rejected. CLASS_BODY uses the large text type, so its length is not
            ' held to the 255 characters of SNAME.
            CreateTable(CommandSQL, "TCONFIGAPICLASS", String.Format("ID {0}, SNAME {1} not null, CLASS_BODY {2}", autoincText, varchar255Function, BlobTextFunction), DBConnectionType.ConfigConnection)
            ' RETURNVALUETYPE is both defaulted and not null, so an insert that leaves it out
            ' stores 'object' rather than failing. minversion and maxversion have no default and
            ' stay NULL unless written, while IS_ACTIVE starts at 0.
            CreateTable(CommandSQL, "TCONFIGAPIMETHOD", String.Format("ID {0}, SNAME {1} not null, RETURNVALUETYPE {2} default 'object' not null, METHOD_BODY {3}, IS_ACTIVE int default 0, minversion int, maxversion int", autoincText, varchar255Function, varchar255Function, BlobTextFunction), DBConnectionType.ConfigConnection)
            ' TCONFIGBACNETPROP and TCONFIGBACNETTRANSPORT have no ID column, unlike most tables
            ' here.
            CreateTable(CommandSQL, "TCONFIGBACNETPROP", String.Format("DEVICE {0} default '', INSTANCE {1} default '', REFDK {2} default '', IP {3} default '', INTERVAL int default 0", varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' 47808 is the standard BACnet/IP UDP port.
            CreateTable(CommandSQL, "TCONFIGBACNETTRANSPORT", String.Format("SNAME {0} default '', PORT int default 47808, TRANSPORTTYP int default 0", varchar255Function), DBConnectionType.ConfigConnection)
            ' Placeholders {0} to {4} take five arguments: the ID type and four varchar255
            ' columns. BTYPE is the only text column here without a default, so it is NULL when
            ' omitted. INTERVAL defaults to 1000 and appears only in this read table.
            CreateTable(CommandSQL, "TCONFIGBECKHOFFR", String.Format("ID {0}, PORT int default 0, IGRP {1} default '', IOFFS {2} default '', BTYPE {3}, DEZIMALEN int default 0, INTERVAL int default 1000, REFSNAME {4} default '', AKTIV int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Same layout as TCONFIGBECKHOFFR without the INTERVAL column. The placeholder
            ' numbering stays {0} to {4}, so the argument list is identical.
            CreateTable(CommandSQL, "TCONFIGBECKHOFFW", String.Format("ID {0}, PORT int default 0, IGRP {1} default '', IOFFS {2} default '', BTYPE {3}, DEZIMALEN int default 0, REFSNAME {4} default '', AKTIV int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' These are the columns schreibeConfigCMICGIDATA updates and inserts and
            ' readConfigCMICGIDATAfromDB reads. Nothing in this statement makes DIVTAG unique, so
            ' one row per divtag depends on writes going through that update-then-insert method.
            CreateTable(CommandSQL, "TCONFIGCMICGIDATA", String.Format("ID {0}, DIVTAG {1}, REFSNAME {2} default ''", autoincText, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            CreateTable(CommandSQL, "TCONFIGCMICGINET", String.Format("ID {0}, BEZ {1}, IP varchar(15), CGI {2}, USERNAME {3}, PASS {4}, INTERVAL int", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' 3671 is the standard KNXnet/IP port.
            CreateTable(CommandSQL, "TCONFIGKNXNET", String.Format("SNAME {0} default '', IP {1} default '', PORT int default 3671, IPTYP int default 0, INTERVAL int default 0", varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Five text columns take placeholders {0} to {4}. DOREQUEST exists only in this read
            ' table and defaults to 0.
            CreateTable(CommandSQL, "TCONFIGKNXR", String.Format("ID {0}, REFNET {1} default '', ADDRESS {2} default '', KNXTYP {3} default '', REFDK {4} default '', DOREQUEST int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Same layout as TCONFIGKNXR minus DOREQUEST, with the same five arguments.
            CreateTable(CommandSQL, "TCONFIGKNXW", String.Format("ID {0}, REFNET {1} default '', ADDRESS {2} default '', KNXTYP {3} default '', REFDK {4} default ''", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Four placeholders cover ID, SNAME, BEZ and IP. PORT defaults to 0 here, unlike the
            ' slave table's 502, so a master row needs an explicit port. DEFSLAVEID and both
            ' format columns default to 1.
            CreateTable(CommandSQL, "TCONFIGNMODBUSMASTER", String.Format("ID {0}, SNAME {1} default '', BEZ {2} default '', IP {3} default '', PORT int default 0, ACTIVE int default 0, DEFREGDATAFORMAT int default 1, DEFCROSSREGDATAFORMAT int default 1, DEFSLAVEID int default 1, INTERVAL int default 1000", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' The Modbus address tables have no ID column.
            CreateTable(CommandSQL, "TCONFIGNMODBUSMASTERREADADDR", String.Format("REFSNAME {0} default '', DK {1} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, SLAVEID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1, CYCLESINTERVAL int default 1", varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Identical to the read address table except that CYCLESINTERVAL is absent. TEILER
            ' defaults to 1 rather than 0, like TEILER in every other table here.
            CreateTable(CommandSQL, "TCONFIGNMODBUSMASTERWRITEADDR", String.Format("REFSNAME {0} default '', DK {1} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, SLAVEID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1", varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' 502 is the standard Modbus TCP port.
            CreateTable(CommandSQL, "TCONFIGNMODBUSSLAVE", String.Format("ID {0}, SNAME {1} default '', BEZ {2} default '', PORT int default 502, ACTIVE int default 0, DEFREGDATAFORMAT int default 1, DEFCROSSREGDATAFORMAT int default 1, UNITIDS {3} default ''", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Same column set as the master write address table, except that UNITID stands where
            ' the master tables have SLAVEID. Like those tables it has no ID column.
            CreateTable(CommandSQL, "TCONFIGNMODBUSSLAVEDKADDR", String.Format("REFSNAME {0} default '', DK {1} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, UNITID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1", varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' ENDPOINT is ordinary varchar255 text. INTERVAL defaults to 1000, matching the Modbus
            ' master and SNMP tables.
            CreateTable(CommandSQL, "TCONFIGOPCCLIENT", String.Format("ID {0}, SNAME {1} default '', BEZ {2} default '', ENDPOINT {3} default '', ACTIVE int default 0, INTERVAL int default 1000", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' The OPC read and write address tables share one layout, and unlike the Modbus
            ' address tables both carry an ID column.
            CreateTable(CommandSQL, "TCONFIGOPCCLIENTREADADD", String.Format("ID {0}, REFSNAME {1} default '', DK {2} default '', NODEID {3} default '', TEILER int default 1", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Column for column the same as TCONFIGOPCCLIENTREADADD, with the same four arguments.
            CreateTable(CommandSQL, "TCONFIGOPCCLIENTWRITEADD", String.Format("ID {0}, REFSNAME {1} default '', DK {2} default '', NODEID {3} default '', TEILER int default 1", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' 161 is the standard SNMP agent port. VERSION defaults to the text 'V1'.
            CreateTable(CommandSQL, "TCONFIGSNMP", String.Format("ID {0}, SNAME {1} default '', BEZ {2} default '', IP {3} default '', PORT int default 161, COMMUNITY {4} default '', VERSION {5} default 'V1', ACTIVE int default 0, INTERVAL int default 1000, TIMEOUT int default 5000", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' TIMEOUT defaults to 0 in this address table, while TCONFIGSNMP defaults its TIMEOUT
            ' to 5000. CYCLESINTERVAL defaults to 1.
            CreateTable(CommandSQL, "TCONFIGSNMPREADADDR", String.Format("ID {0}, REFSNAME {1} default '', DK {2} default '', OID {3} default '', CYCLESINTERVAL int default 1, TEILER int default 1, TIMEOUT int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' The write address table has neither CYCLESINTERVAL nor TIMEOUT. Otherwise it matches
            ' the read address table.
            CreateTable(CommandSQL, "TCONFIGSNMPWRITEADDR", String.Format("ID {0}, REFSNAME {1} default '', DK {2} default '', OID {3} default '', TEILER int default 1", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' ANALOG_DIGITAL is char(1), holding exactly the one-letter code that schreibeUDPCMI
            ' writes. This read table has no RAW, RAW_VALUE or AKTIV columns, which is why
            ' schreibeUDPCMI adds @aktiv only for the write table.
            CreateTable(CommandSQL, "TCONFIGUDPCMIREAD", String.Format("ID {0}, IP varchar(15), KNOTEN int, PDO int, ANALOG_DIGITAL char(1), REFSNAME {1} default ''", autoincText, varchar255Function), DBConnectionType.ConfigConnection)
            ' Three placeholders: ID, RAW_VALUE as numeric18_6Function and REFSNAME.
            ' readConfigUDPCMIWRITEfromDB reads RAW_VALUE back as Double and RAW and AKTIV as
            ' Integer. AKTIV defaults to 0.
            CreateTable(CommandSQL, "TCONFIGUDPCMIWRITE", String.Format("ID {0}, IP varchar(15), KNOTEN int, PDO int, ANALOG_DIGITAL char(1), RAW int default 0, RAW_VALUE {1}, AKTIV int default 0, REFSNAME {2} default ''", autoincText, numeric18_6Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Placeholder numbers must line up with the argument list. Here {0} to {14} take 15
            ' arguments; for example {2} EINHEIT gets varchar10Function and {5} LASTVALUEUPDATE
            ' gets timestampFunction. String.Format throws FormatException when a placeholder
            ' exceeds the argument count. A misplaced argument, though, only gives a column the
            ' wrong type, so inserting a column means renumbering every later placeholder.
            CreateTable(CommandSQL, "TDATAKONFIG", String.Format("ID {0}, BEZ {1}, DEZIMALEN int, EINHEIT {2}, VALUETYP int, LASTVALUENUMERIC {3}, LASTVALUEBOOL smallint, LASTVALUEINT int, LASTVALUETEXT {4}, LASTVALUEUPDATE {5}, TIMEPERIOD int default 0, SNAME {6} default '', HISTORY int default 0, FILTEROUT int default 0, ONLYONCHANGE int, TIME2CHANGE int, ONLYONCHANGELEVEL {7}, MINVALUE {8} default 0, MAXVALUE {9} default 0, VALUECHANGERANGE {10} default 0, VALUECHANGETIMERANGE int default 0, IGNOREVALUES {11}, ROUTERTARGETNETWORK {12}, MAXHISTORYCOUNT int default 0, REVISIONSSICHER int default 0, TIMEPERIODHISTORY int default 0, FALLBACKWERT {13} default 0, FALLBACKZEIT bigint default 0, INITWERTVERWENDEN int default 0, INITWERT {14} default 0", autoincText, varchar255Function, varchar10Function, numeric18_6Function, varcharMaxFunction, timestampFunction, varchar255Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, varchar255Function, varchar255Function, numeric18_6Function, numeric18_6Function), DBConnectionType.ConfigConnection)
            ' This table has no ID and is addressed only through its SNAME text. LASTVALUE uses
            ' the large text type.
            CreateTable(CommandSQL, "TDATAKONFIGBLOB", String.Format("SNAME {0} default '', LASTVALUE {1}", varchar255Function, BlobTextFunction), DBConnectionType.ConfigConnection)
            ' VON and BIS are plain varchar255 columns, not timestamps, so any date they hold is
            ' stored as text. Eight placeholders: VORLAGE takes BlobTextFunction at {6} and
            ' DATEITYP varchar255 at {7}.
            CreateTable(CommandSQL, "TEXPORT", String.Format("ID {0}, SNAME {1}, VON {2}, BIS {3}, PFAD {4}, FILENAME {5}, SINGLEFILE int, VORLAGE {6}, DATEITYP {7} default '', EXPORTTYP int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, BlobTextFunction, varchar255Function), DBConnectionType.ConfigConnection)
            ' REFEXPORT is a varchar255 column rather than an int, so any link it holds to TEXPORT
            ' is by text value.
            CreateTable(CommandSQL, "TEXPORTDATAKONFIGS", String.Format("ID {0}, SNAME {1}, REFEXPORT {2}", autoincText, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' None of the three text columns has a default, so each is NULL when an insert omits
            ' it.
            CreateTable(CommandSQL, "TFILTERIN", String.Format("ID {0}, SOURCESIMON {1}, SOURCESNAME {2}, ZIELSNAME {3}", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' FORMEL uses varcharMaxFunction, so formula text may exceed the 255 characters
            ' allowed for SNAME, BEZ and ZIELSNAME. ISTAKTIV starts at 0.
            CreateTable(CommandSQL, "TFORMEL", String.Format("ID {0}, SNAME {1}, BEZ {2}, FORMEL {3}, ZIELSNAME {4}, ISTAKTIV int default 0", autoincText, varchar255Function, varchar255Function, varcharMaxFunction, varchar255Function), DBConnectionType.ConfigConnection)
            ' Placeholders {5} to {7} all take timestampFunction and {4} takes BlobTextFunction,
            ' eight arguments in all. The unique index created at the end of this method is on
            ' this table's ID column.
            CreateTable(CommandSQL, "TLASTGANG", String.Format("ID {0}, SNAME {1} default '', REFSNAME {2} default '', BEZ {3} default '', CALCULATIONS {4}, LASTVALUEUPDATE {5}, CALCINTERVALBEGIN {6}, CALCINTERVALEND {7}, CALCMODE int default 0, AUTOCALC int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, BlobTextFunction, timestampFunction, timestampFunction, timestampFunction), DBConnectionType.ConfigConnection)
            ' This uses 49 placeholders, {0} to {48}. The argument lines follow the column blocks:
            ' four leading columns, ten PARAMNAME, ten NUMERICPARAM, then twenty-five STRINGPARAM
            ' spread over the last three lines (10 + 10 + 5). The INTPARAM columns use a literal
            ' int and take no argument.
            CreateTable(CommandSQL, "TMACROS", String.Format("ID {0}, SNAME {1}, REFMACROVORLAGE {2}, ISTAKTIV int, MACROTEXT {3}, PARAMNAME01 {4}, PARAMNAME02 {5}, PARAMNAME03 {6}, PARAMNAME04 {7}, PARAMNAME05 {8}, PARAMNAME06 {9}, PARAMNAME07 {10}, PARAMNAME08 {11}, PARAMNAME09 {12}, PARAMNAME10 {13}, NUMERICPARAM01 {14}, NUMERICPARAM02 {15}, NUMERICPARAM03 {16}, NUMERICPARAM04 {17}, NUMERICPARAM05 {18}, NUMERICPARAM06 {19}, NUMERICPARAM07 {20}, NUMERICPARAM08 {21}, NUMERICPARAM09 {22}, NUMERICPARAM10 {23}, INTPARAM01 int, INTPARAM02 int, INTPARAM03 int, INTPARAM04 int, INTPARAM05 int, INTPARAM06 int, INTPARAM07 int, INTPARAM08 int, INTPARAM09 int, INTPARAM10 int, STRINGPARAM01 {24}, STRINGPARAM02 {25}, STRINGPARAM03 {26}, STRINGPARAM04 {27}, STRINGPARAM05 {28}, STRINGPARAM06 {29}, STRINGPARAM07 {30}, STRINGPARAM08 {31}, STRINGPARAM09 {32}, STRINGPARAM10 {33}, STRINGPARAM11 {34}, STRINGPARAM12 {35}, STRINGPARAM13 {36}, STRINGPARAM14 {37}, STRINGPARAM15 {38}, STRINGPARAM16 {39}, STRINGPARAM17 {40}, STRINGPARAM18 {41}, STRINGPARAM19 {42}, STRINGPARAM20 {43}, STRINGPARAM21 {44}, STRINGPARAM22 {45}, STRINGPARAM23 {46}, STRINGPARAM24 {47}, STRINGPARAM25 {48}",
                                                       autoincText, varchar255Function, varchar255Function, BlobTextFunction,
                                                       varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function,
                                                       numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function,
                                                       varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function,
                                                       varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function,
                                                       varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Fourteen placeholders: ID, SNAME, two large text columns for MACROTEXT and
            ' MACROXAML, then ten PARAMNAME columns. Those names match TMACROS, but this table has
            ' no NUMERICPARAM, INTPARAM or STRINGPARAM value columns.
            CreateTable(CommandSQL, "TMACROVORLAGEN", String.Format("ID {0}, SNAME {1}, MACROTEXT {2}, MACROXAML {3}, PARAMNAME01 {4}, PARAMNAME02 {5}, PARAMNAME03 {6}, PARAMNAME04 {7}, PARAMNAME05 {8}, PARAMNAME06 {9}, PARAMNAME07 {10}, PARAMNAME08 {11}, PARAMNAME09 {12}, PARAMNAME10 {13}", autoincText, varchar255Function, BlobTextFunction, BlobTextFunction, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' SSL and PORT both default to 0. Five placeholders cover ID and the four text
            ' columns.
            CreateTable(CommandSQL, "TMAILING", String.Format("ID {0}, SNAME {1}, SERVER {2}, USERNAME {3}, PASSWORT {4}, SSL int default 0, PORT int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Only TEXT1, at {3}, uses varcharMaxFunction, so it is the only text column that can
            ' exceed 255 characters; ZIEL and TEXT2 to TEXT5 are varchar255. TYP has no default.
            CreateTable(CommandSQL, "TMELDUNG", String.Format("ID {0}, SNAME {1}, TYP int, ZIEL {2}, TEXT1 {3}, TEXT2 {4}, TEXT3 {5}, TEXT4 {6}, TEXT5 {7}", autoincText, varchar255Function, varchar255Function, varcharMaxFunction, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Fourteen placeholders, {0} to {13}. LEARNINGRATE {6}, MOMENTUM {7} and
            ' TRAINROWPERCENT {12} are numeric18_6, WEIGHTS {8} is large text, and TRAINLASTDATE
            ' {13} is a timestamp. Misplacing one argument would silently swap, for example, a
            ' numeric and a text type.
            CreateTable(CommandSQL, "TNEURALNETWORKBASE", String.Format("ID {0}, SNAME {1} default '', BEZ {2} default '', INPUTDK {3} default '', INPUTNEURONS {4} default '', NEURONTYPES {5} default '', HIDDENCOUNT int default 0, LEARNINGRATE {6} default 0, MOMENTUM {7} default 0, EPOCHS int default 0, WEIGHTS {8}, STDMEANS {9} default '', STDDEV {10} default '', STDDISTINCT {11} default '', STANDARDIZE int default 0, ISACTIVE int default 0, TRAINROWPERCENT {12} default 0, TRAININTERVAL int default 0, TRAININTERVALAMOUNT int default 0, TRAINLASTDATE {13}", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, numeric18_6Function, numeric18_6Function, BlobTextFunction, varchar255Function, varchar255Function, varchar255Function, numeric18_6Function, timestampFunction), DBConnectionType.ConfigConnection)
            ' BOPERATOR is limited to varchar10. The columns come in a T group and an F group,
            ' each with target, type and value; TTYP and FTYP are literal ints and take no
            ' argument.
            CreateTable(CommandSQL, "TREGEL", String.Format("ID {0}, SNAME {1}, BOPERATOR {2}, TTARGETDATAKONFIG {3}, TTYP int, TVALUE {4}, FTARGETDATAKONFIG {5}, FTYP int, FVALUE {6}, ISTAKTIV int default 0, TRIGGERALWAYS int default 0", autoincText, varchar255Function, varchar10Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' OPERATOR is varchar10 like BOPERATOR in TREGEL. CTYP is a literal int, so five
            ' placeholders remain.
            CreateTable(CommandSQL, "TREGELDETAIL", String.Format("ID {0}, REFSNAME {1}, OPERATOR {2}, REFDATAKONFIG {3}, CTYP int, CVALUE {4}", autoincText, varchar255Function, varchar10Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' ERGTYP, REGTYP and POS all default to 0, and only three text columns take arguments.
            CreateTable(CommandSQL, "TREGELERG", String.Format("ID {0}, REFSNAME {1}, ERGTYP int default 0, REGTYP int default 0, ERGVALUE {2}, TARGETDATAKONFIG {3}, POS int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' IP here is varchar(50), wider than the varchar(15) of the CMI tables. READINTERVAL
            ' is bigint rather than int.
            CreateTable(CommandSQL, "TS7BASE", String.Format("ID {0}, SNAME {1}, IP varchar(50), RACK int default 0, SLOT int default 0, READINTERVAL bigint default 0, ISTAKTIV int default 0", autoincText, varchar255Function), DBConnectionType.ConfigConnection)
            ' Only two placeholders: ID and REFSNAME. The remaining columns are literal ints
            ' defaulting to 0.
            CreateTable(CommandSQL, "TS7READBASE", String.Format("ID {0}, REFSNAME {1}, DBNUMBER int default 0, BUFFERSIZE int default 0, ISTAKTIV int default 0", autoincText, varchar255Function), DBConnectionType.ConfigConnection)
            ' REFDK at {2} is the only other text column. MPOSITION and BITPOSITION default to 0.
            CreateTable(CommandSQL, "TS7READCONFIGS", String.Format("ID {0}, REFSNAME {1}, REFDBNUMBER int default 0, MPOSITION int default 0, BITPOSITION int default 0, TYP int default 0, REFDK {2}, ISTAKTIV int default 0", autoincText, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Same columns as TS7READCONFIGS, except that DBNUMBER takes the place of REFDBNUMBER
            ' and REFDK comes before the numbers.
            CreateTable(CommandSQL, "TS7WRITECONFIGS", String.Format("ID {0}, REFSNAME {1}, REFDK {2}, DBNUMBER int default 0, MPOSITION int default 0, BITPOSITION int default 0, TYP int default 0, ISTAKTIV int default 0", autoincText, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' BXAML uses the large text type, so the stored markup is not limited to 255
            ' characters.
            CreateTable(CommandSQL, "TSCHEMA", String.Format("ID {0}, BEZ {1}, SNAME {2}, BXAML {3}", autoincText, varchar255Function, varchar255Function, BlobTextFunction), DBConnectionType.ConfigConnection)
            CreateTable(CommandSQL, "TUDPRECEIVE", String.Format("ID {0}, SNAME {1} default '', PORT int default 0, IP varchar(20) default '255.255.255.255', REFSNAME {2} default '', CRYPT int default 0, AKTIV int default 1", autoincText, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' varbinary(256) caps PasswortHash and HashSalt at 256 bytes each. HashIterations has
            ' no default, so it stays NULL unless written.
            CreateTable(CommandSQL, "TUSER", String.Format("ID {0}, BENUTZERNAME {1}, PASSWORT {2}, STARTUPSCHEMA {3}, RIGHTCONFIG int default 0, RIGHTUSER int default 0, RIGHTREGELN int default 0, RIGHTXAML int default 0, RIGHTDK int default 0, RIGHTCALC int default 0, USERXAMLTAG {4}, PasswortHash varbinary(256), HashSalt varbinary(256), HashIterations int", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.ConfigConnection)
            ' Parallel to TSCHEMA, with BHTML in place of BXAML, also large text.
            CreateTable(CommandSQL, "TWWWSCHEMA", String.Format("ID {0}, SNAME {1}, BEZ {2}, BHTML {3}", autoincText, varchar255Function, varchar255Function, BlobTextFunction), DBConnectionType.ConfigConnection)
            ' The settings table name comes from getXNSystemNameByConnType rather than a fixed
            ' literal. Its BEZ and WERTTEXT columns match the clsXNSystem properties set below,
            ' and it must exist before the first schreibeXNSystem call.
            CreateTable(CommandSQL, getXNSystemNameByConnType(DBConnectionType.ConfigConnection), String.Format("ID {0}, BEZ {1}, WERTNR int, WERTTEXT {2}", autoincText, varchar255Function, BlobTextFunction), DBConnectionType.ConfigConnection)

            ' Every default is stored as text in WERTTEXT, including numbers and flags such as
            ' "60" or "0"; WERTNR is not set here.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "version", .WERTTEXT = "10.4"}, DBConnectionType.ConfigConnection)
            ' Each settings row goes through schreibeXNSystem with the config connection type, the
            ' same one used to name the settings table above. Empty defaults are still written as
            ' the empty string.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "tdb", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' appbackground and appfont are stored as literal strings exactly as given.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "appbackground", .WERTTEXT = "#FFFFFFF0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "appfont", .WERTTEXT = "#FFFF000F"}, DBConnectionType.ConfigConnection)
            ' Feature flags are written as "0" or "1" text. Here the flag is "0", and the matching
            ' interval "60" follows as text, so a reader must parse it before using it as a
            ' number.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "mig_istaktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "mig_interval", .WERTTEXT = "60"}, DBConnectionType.ConfigConnection)
            ' iname is one of the few settings that starts with non-empty text.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "iname", .WERTTEXT = "SiMon"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "tudp", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "sms_user", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "sms_custid", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "sms_pwd", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' The weather flag starts as "0", with interval "3600" and longitude and latitude left
            ' empty.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "wetter_istaktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "wetter_interval", .WERTTEXT = "3600"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "wetter_longitude", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "wetter_latitude", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' The CAN read and write settings each get their own flag and port key, and both ports
            ' start at the same text "5441".
            schreibeXNSystem(New clsXNSystem With {.BEZ = "cancmiread_aktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "cancmiread_port", .WERTTEXT = "5441"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "cancmiwrite_aktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "cancmiwrite_port", .WERTTEXT = "5441"}, DBConnectionType.ConfigConnection)
            ' fehlerprotokoll starts at "0" like the other flags.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "fehlerprotokoll", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "IOLucid_aktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "IOSainSmart_aktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "udplisten", .WERTTEXT = "0.0.0.0"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "TWCF", .WERTTEXT = "statistik.example"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "targetrouter", .WERTTEXT = "router.example"}, DBConnectionType.ConfigConnection)
            ' routerport is the text "80", and the next row makes router_istaktiv the only flag
            ' among these defaults set to "1".
            schreibeXNSystem(New clsXNSystem With {.BEZ = "routerport", .WERTTEXT = "80"}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "router_istaktiv", .WERTTEXT = "1"}, DBConnectionType.ConfigConnection)
            ' DBCleaner_istaktiv starts at "0".
            schreibeXNSystem(New clsXNSystem With {.BEZ = "DBCleaner_istaktiv", .WERTTEXT = "0"}, DBConnectionType.ConfigConnection)
            ' All six email settings start empty. email_port and email_ssl are empty text rather
            ' than "0", so code parsing them as numbers must handle an empty value.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_host", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_user", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_pass", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_port", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_box", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "email_ssl", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' router_allowednetworks and redundanz_ip start empty.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "router_allowednetworks", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "redundanz_ip", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            schreibeXNSystem(New clsXNSystem With {.BEZ = "macrocode", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)
            ' CPUUsageInterval starts empty, unlike mig_interval and wetter_interval, which have
            ' numeric text defaults.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "CPUUsageInterval", .WERTTEXT = ""}, DBConnectionType.ConfigConnection)

            ' The index statements run on CommandSQL directly rather than through CreateTable. The
            ' command is therefore given a fresh config-database connection before
            ' ExecuteNonQuery.
            CommandSQL.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            ' Each CREATE INDEX throws if the index name already exists or the table is missing.
            ' The Catch then ends the method, so the remaining index statements are skipped.
            ' Double quotes delimit identifiers here, which needs QUOTED_IDENTIFIER ON, the
            ' SqlClient session default.
            CommandSQL.CommandText = "CREATE INDEX ""INDEXIDDATAKONFIG"" ON ""TDATAKONFIG"" (""ID"")"
            ' This runs only after every CreateTable and schreibeXNSystem call above has returned
            ' without an exception.
            CommandSQL.ExecuteNonQuery()

            ' This index is not unique, so duplicate SNAME values in TDATAKONFIG remain allowed.
            CommandSQL.CommandText = "CREATE INDEX ""INDEXSNAMEDATAKONFIG"" ON ""TDATAKONFIG"" (""SNAME"")"
            ' Reached only when the ID index above was created. Both TDATAKONFIG indexes are
            ' plain, non-unique ones.
            CommandSQL.ExecuteNonQuery()

            ' This index is unique on ID. Creation fails if TLASTGANG already holds duplicate ID
            ' values, and afterwards any row with an existing ID is rejected.
            CommandSQL.CommandText = "CREATE UNIQUE INDEX ""RDB$1"" ON ""TLASTGANG"" (""ID"")"
            ' This is the last statement. When it succeeds, the method ends without logging
            ' anything.
            CommandSQL.ExecuteNonQuery()
        Catch ex As Exception
            ' Every method in the image and CMI code of this class passes False as the last
            ' LogError argument, while this call passes True. The result still cannot tell a
            ' caller how far the schema creation got, because this Sub returns nothing.
            LogError(ex, True, True)
        End Try
    End Sub


End Class
