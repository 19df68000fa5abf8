' Stores and loads CMI-related configuration in a Firebird database: CGI network settings, UDP
' read and write channel definitions, CGI data mappings and data configuration records. Each
' method opens its own configuration connection through GetNewFBConnection, runs parameterized SQL
' and hands the connection, command and any reader to ReleaseFBObjects in its Finally block. The
' readers resolve each row's refSName against the shared _newDataConfigCache. schreibeDataKonfig
' can rebuild that cache, so it must be current before the reads for their links to be filled.
' Exceptions are passed to LogError and not rethrown, so callers learn of a failure only from a 0
' return, a Nothing result or a partly filled collection.
Option Strict On

Imports FirebirdSql.Data.FirebirdClient
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Upserts one CGI network record keyed by bez: it runs an UPDATE first, and if no row matched
    ''' it inserts a new row. For example, a bez that is not yet in the table makes the UPDATE
    ''' affect 0 rows, which leads to the INSERT. Returns 1 when the statements complete and 0 after
    ''' a logged exception.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGINET(Config As PelnoVia.clsConfigCMICGINET) As Integer
        Dim myCMD As New FbCommand
        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myCMD.CommandText = "UPDATE TCONFIGCMICGINET SET ip=@ip, cgi=@cgi, username=@username, pass=@pass, interval=@interval where bez=@bez"
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@ip", Config.ip)
            myCMD.Parameters.AddWithValue("@cgi", Config.cgi)
            myCMD.Parameters.AddWithValue("@username", Config.username)
            myCMD.Parameters.AddWithValue("@pass", Config.pass)
            myCMD.Parameters.AddWithValue("@interval", Config.interval)
            myCMD.Parameters.AddWithValue("@bez", Config.bez)
            ' The INSERT reuses the parameters already bound for the UPDATE; only CommandText is
            ' swapped, so both statements must keep the same parameter names.
            If myCMD.ExecuteNonQuery = 0 Then
                myCMD.CommandText = "INSERT INTO TCONFIGCMICGINET (ip,cgi,username,pass,interval,bez) VALUES (@ip,@cgi,@username,@pass,@interval,@bez)"
                myCMD.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
        Return 0

    End Function

    ''' <summary>
    ''' Always inserts a new row and never updates, so calling it twice with the same values stores
    ''' two rows. The table argument chooses between the read-channel table and the write-channel
    ''' table, and the write table takes three extra columns.
    ''' </summary>
    Public Overrides Sub schreibeUDPCMI(UDPCMI As PelnoVia.clsConfigUDPCMI, table As clsConfigUDPCMI.CMIReadWrite)
        Dim myCMD As New FbCommand
        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' Only the read and write values set a statement; any other value leaves CommandText
            ' unset, so ExecuteNonQuery throws and the error is logged.
            Select Case table
                Case clsConfigUDPCMI.CMIReadWrite.read
                    myCMD.CommandText = "INSERT INTO TCONFIGUDPCMIREAD (ip,knoten,pdo,analog_digital,refSName) VALUES (@ip,@knoten,@pdo,@analog_digital,@refSName)"
                Case clsConfigUDPCMI.CMIReadWrite.write
                    myCMD.CommandText = "INSERT INTO TCONFIGUDPCMIWRITE (ip,knoten,pdo,analog_digital,refSName,raw,raw_value,aktiv) VALUES (@ip,@knoten,@pdo,@analog_digital,@refSName,@raw,@raw_value,@aktiv)"
            End Select
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@ip", UDPCMI.ipadresse)
            myCMD.Parameters.AddWithValue("@knoten", UDPCMI.knoten)
            myCMD.Parameters.AddWithValue("@pdo", UDPCMI.pdo)

            ' The value type is stored as a one-letter code, "a" for analog and "d" for digital;
            ' the readers below turn that code back into the enum.
            Select Case UDPCMI.analogdigital
                Case clsConfigUDPCMI.CMIvalueType.analog
                    myCMD.Parameters.AddWithValue("@analog_digital", "a")
                Case clsConfigUDPCMI.CMIvalueType.digital
                    myCMD.Parameters.AddWithValue("@analog_digital", "d")
            End Select
            myCMD.Parameters.AddWithValue("@refSName", UDPCMI.refSName)
            ' @raw and @raw_value are bound for both tables, but only the write INSERT names them
            ' in its SQL.
            myCMD.Parameters.AddWithValue("@raw", UDPCMI.raw)
            myCMD.Parameters.AddWithValue("@raw_value", UDPCMI.raw_value)
            ' @aktiv is bound only for the write table, because only that INSERT lists the aktiv
            ' column.
            If table = clsConfigUDPCMI.CMIReadWrite.write Then myCMD.Parameters.AddWithValue("@aktiv", UDPCMI.aktiv)
            myCMD.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Loads every CGI network row into a new collection. A NULL column leaves that field at the
    ''' default of a new clsConfigCMICGINET. On an exception it returns the rows collected so far,
    ''' not Nothing as the other readers do.
    ''' </summary>
    Public Overrides Function readConfigCMICGINETfromDB() As ObjectModel.ObservableCollection(Of clsConfigCMICGINET)
        Dim ObsColl As New ObjectModel.ObservableCollection(Of clsConfigCMICGINET)

        Dim myCMD As New FbCommand
        Dim myDBReader As FbDataReader = Nothing
        Try
            myCMD.CommandText = "SELECT ID, bez, ip, cgi, username, pass, interval FROM TCONFIGCMICGINET"
            myCMD.Parameters.Clear()
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myDBReader = myCMD.ExecuteReader()
            While myDBReader.Read
                Dim newcmi As New clsConfigCMICGINET
                ' ID and interval go through Convert.ToInt32, so a value that does not fit an
                ' Integer throws and ends the loop at that row.
                If Not IsDBNull(myDBReader.Item("ID")) Then newcmi.ID = Convert.ToInt32(myDBReader.Item("ID"))
                If Not IsDBNull(myDBReader.Item("bez")) Then newcmi.bez = myDBReader.Item("bez").ToString
                If Not IsDBNull(myDBReader.Item("ip")) Then newcmi.ip = myDBReader.Item("ip").ToString
                If Not IsDBNull(myDBReader.Item("cgi")) Then newcmi.cgi = myDBReader.Item("cgi").ToString
                If Not IsDBNull(myDBReader.Item("username")) Then newcmi.username = myDBReader.Item("username").ToString
                If Not IsDBNull(myDBReader.Item("pass")) Then newcmi.pass = myDBReader.Item("pass").ToString
                If Not IsDBNull(myDBReader.Item("interval")) Then newcmi.interval = Convert.ToInt32(myDBReader.Item("interval"))
                ObsColl.Add(newcmi)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myDBReader)
        End Try

        Return ObsColl
    End Function

    ''' <summary>
    ''' Loads all write-channel definitions and links each one to its cached data configuration.
    ''' Returns Nothing on any exception, so callers must check for it before iterating.
    ''' </summary>
    Public Overrides Function readConfigUDPCMIWRITEfromDB() As ObjectModel.ObservableCollection(Of clsConfigUDPCMI)
        Dim UDPCMIWRITEConfigs As New ObjectModel.ObservableCollection(Of clsConfigUDPCMI)
        Dim myCMD As New FbCommand
        Dim myDBReader As FbDataReader = Nothing

        Try
            myCMD.CommandText = "SELECT * FROM TConfigUDPCMIWrite"
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myDBReader = myCMD.ExecuteReader()
            While myDBReader.Read
                Dim actUDPCMIread As New clsConfigUDPCMI
                If Not IsDBNull(myDBReader.Item("ip")) Then actUDPCMIread.ipadresse = myDBReader.Item("ip").ToString
                ' CByte throws for pdo or knoten values outside 0 to 255, and that one row makes
                ' the whole method return Nothing.
                If Not IsDBNull(myDBReader.Item("pdo")) Then actUDPCMIread.pdo = CByte(myDBReader.Item("pdo"))
                If Not IsDBNull(myDBReader.Item("knoten")) Then actUDPCMIread.knoten = CByte(myDBReader.Item("knoten"))
                If Not IsDBNull(myDBReader.Item("analog_digital")) Then
                    ' Any code other than "a" becomes digital. For example, "d" and "x" both map
                    ' to digital, while a NULL column leaves the default value.
                    If myDBReader.Item("analog_digital").ToString = "a" Then
                        actUDPCMIread.analogdigital = clsConfigUDPCMI.CMIvalueType.analog
                    Else
                        actUDPCMIread.analogdigital = clsConfigUDPCMI.CMIvalueType.digital
                    End If
                End If
                If Not IsDBNull(myDBReader.Item("raw")) Then actUDPCMIread.raw = CInt(myDBReader.Item("raw"))
                If Not IsDBNull(myDBReader.Item("raw_value")) Then actUDPCMIread.raw_value = CDbl(myDBReader.Item("raw_value"))
                If Not IsDBNull(myDBReader.Item("aktiv")) Then actUDPCMIread.aktiv = CInt(myDBReader.Item("aktiv"))
                ' The column is read as "refsName"; Firebird folds unquoted identifiers to upper
                ' case, so this matches the refSName column written by schreibeUDPCMI.
                If Not IsDBNull(myDBReader.Item("refsName")) Then actUDPCMIread.refSName = myDBReader.Item("refsName").ToString
                ' The cached data configuration for refSName is written straight into DataKonfig
                ' by reference. If the cache has no entry for the name, the lookup reports a miss
                ' and no link is found.
                _newDataConfigCache.TryGetValue(actUDPCMIread.refSName, actUDPCMIread.DataKonfig)
                UDPCMIWRITEConfigs.Add(actUDPCMIread)
            End While
            Return UDPCMIWRITEConfigs
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myDBReader)
        End Try
    End Function

    ''' <summary>
    ''' Loads the CGI data mappings and fills each one's ID, value type and name from the cached
    ''' data configuration for its refSName. Rows whose name is not in the cache keep default values
    ''' in those three fields. Returns Nothing on an exception.
    ''' </summary>
    Public Overrides Function readConfigCMICGIDATAfromDB() As ObjectModel.ObservableCollection(Of clsConfigCMICGIDATA)
        Dim CGIDATAConfigs As New ObjectModel.ObservableCollection(Of clsConfigCMICGIDATA)
        Dim myCMD As New FbCommand
        Dim myDBReader As FbDataReader = Nothing

        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myCMD.CommandText = "SELECT * FROM TConfigCMICGIDATA"
            myDBReader = myCMD.ExecuteReader()
            While myDBReader.Read
                Dim actCMICGIDATA As New clsConfigCMICGIDATA
                If Not IsDBNull(myDBReader.Item("ID")) Then actCMICGIDATA.ID = CInt(myDBReader.Item("ID"))
                If Not IsDBNull(myDBReader.Item("divTag")) Then actCMICGIDATA.divTag = myDBReader.Item("divTag").ToString
                If Not IsDBNull(myDBReader.Item("refSName")) Then actCMICGIDATA.refSName = myDBReader.Item("refSName").ToString
                Dim refDataKonfig As clsDataKonfig = Nothing
                If _newDataConfigCache.TryGetValue(actCMICGIDATA.refSName, refDataKonfig) Then
                    ' The cached record's ID is narrowed with CInt, so the mapping holds the
                    ' foreign key as an Integer.
                    actCMICGIDATA.refDataKonfig = CInt(refDataKonfig.ID)
                    actCMICGIDATA.valuetyp = refDataKonfig.valuetyp
                    actCMICGIDATA.TDataKonfigBez = refDataKonfig.bez
                End If
                refDataKonfig = Nothing
                CGIDATAConfigs.Add(actCMICGIDATA)
            End While
            Return CGIDATAConfigs
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myDBReader)
        End Try
    End Function

    ''' <summary>
    ''' Loads the read-channel definitions in the same way as the write reader. The read table has
    ''' no raw, raw_value or aktiv columns, so those fields keep their defaults here.
    ''' </summary>
    Public Overrides Function readConfigUDPCMIREADfromDB() As ObjectModel.ObservableCollection(Of clsConfigUDPCMI)
        Dim UDPCMIREADConfigs As New ObjectModel.ObservableCollection(Of clsConfigUDPCMI)
        Dim myCMD As New FbCommand
        Dim myDBReader As FbDataReader = Nothing

        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myCMD.CommandText = "SELECT * FROM TConfigUDPCMIREAD"
            myDBReader = myCMD.ExecuteReader()
            While myDBReader.Read
                Dim actUDPCMIread As New clsConfigUDPCMI
                If Not IsDBNull(myDBReader.Item("ip")) Then actUDPCMIread.ipadresse = myDBReader.Item("ip").ToString
                If Not IsDBNull(myDBReader.Item("pdo")) Then actUDPCMIread.pdo = CByte(myDBReader.Item("pdo"))
                If Not IsDBNull(myDBReader.Item("knoten")) Then actUDPCMIread.knoten = CByte(myDBReader.Item("knoten"))
                If Not IsDBNull(myDBReader.Item("analog_digital")) Then
                    If myDBReader.Item("analog_digital").ToString = "a" Then
                        actUDPCMIread.analogdigital = clsConfigUDPCMI.CMIvalueType.analog
                    Else
                        actUDPCMIread.analogdigital = clsConfigUDPCMI.CMIvalueType.digital
                    End If
                End If
                If Not IsDBNull(myDBReader.Item("refsName")) Then actUDPCMIread.refSName = myDBReader.Item("refsName").ToString
                _newDataConfigCache.TryGetValue(actUDPCMIread.refSName, actUDPCMIread.DataKonfig)
                UDPCMIREADConfigs.Add(actUDPCMIread)
            End While
            Return UDPCMIREADConfigs
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myDBReader)
        End Try
    End Function

    ''' <summary>
    ''' Saves one data configuration. An ID of 0 means a new record, and the INSERT leaves the ID
    ''' column out. A nonzero ID is updated by ID, and if no row matched it is inserted with that
    ''' same ID. For example, DK.ID = 42 with no row 42 gives an UPDATE of 0 rows and then an INSERT
    ''' with ID 42. Returns 1 on success and 0 after a logged exception.
    ''' </summary>
    Public Overrides Function schreibeDataKonfig(DK As clsDataKonfig, LoadCache As Boolean) As Integer
        Dim myCmd As New FbCommand
        Try
            myCmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            If DK.ID = 0 Then
                myCmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,viewervariable) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@viewervariable)"
            Else
                myCmd.CommandText = "UPDATE TDataKonfig SET bez=@bez,sName=@sName,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,history=@history,MaxHistoryCount=@MaxHistoryCount,FilterOUT=@FilterOUT,onlyOnChange=@onlyOnChange,time2change=@time2change,onlyOnChangeLevel=@onlyOnChangeLevel,minValue=@minValue,maxValue=@maxValue,valueChangeRange=@valueChangeRange,valueChangeTimeRange=@valueChangeTimeRange,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,viewervariable=@viewervariable WHERE ID=@ID"
            End If
            myCmd.Parameters.Clear()
            myCmd.Parameters.AddWithValue("@bez", DK.bez)
            myCmd.Parameters.AddWithValue("@sName", DK.sName)
            myCmd.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
            myCmd.Parameters.AddWithValue("@Einheit", DK.Einheit)
            myCmd.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
            myCmd.Parameters.AddWithValue("@history", DK.history)
            myCmd.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
            myCmd.Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
            myCmd.Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
            myCmd.Parameters.AddWithValue("@time2change", DK.time2change)
            myCmd.Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
            myCmd.Parameters.AddWithValue("@minValue", DK.minValue)
            myCmd.Parameters.AddWithValue("@maxValue", DK.maxValue)
            myCmd.Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
            myCmd.Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
            ' The ignore list and the router target networks are stored in their string forms,
            ' IgnoreValuesString and TargetNetworksString, not as separate rows.
            myCmd.Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
            myCmd.Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
            myCmd.Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
            myCmd.Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
            myCmd.Parameters.AddWithValue("@viewervariable", DK.ViewerVariable)
            ' @ID is bound only for a nonzero ID because the ID = 0 INSERT has no @ID placeholder.
            ' The fallback INSERT below needs it, which is why it is bound before that branch.
            If DK.ID <> 0 Then
                myCmd.Parameters.AddWithValue("@ID", DK.ID)
            End If
            If DK.ID <> 0 Then
                If myCmd.ExecuteNonQuery = 0 Then
                    myCmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,viewervariable,ID) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@viewervariable,@ID)"
                    myCmd.ExecuteNonQuery()
                End If
            Else
                myCmd.ExecuteNonQuery()
            End If
            ' The cache is reloaded only after a successful write, since an exception skips this
            ' step. Readers that run afterwards then resolve refSName against the new record.
            ' Passing False lets a caller write several records and reload once.
            If LoadCache Then
                _newDataConfigCache = LoadDataKonfig()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCmd.Connection, myCmd, Nothing)
        End Try
        Return 0
    End Function

End Class
