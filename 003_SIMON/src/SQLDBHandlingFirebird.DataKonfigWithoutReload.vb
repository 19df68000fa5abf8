' Writes configuration records into the Firebird table TDataKonfig, matching rows by sName with an
' update-then-insert pattern. An UPDATE by sName runs first, and only when it affects no rows does
' an INSERT ... RETURNING ID create the row and return its new ID, so every writer returns 0 for a
' row that already existed. The variants differ in which columns they cover and in how they treat
' the stored last value: written after every upsert, written only on insert, or not written at
' all. Public writers open their own config connection. The private helpers use the caller's
' connection, which lets a whole list be written over one connection. Errors are logged and
' swallowed, so callers see only the fallback return values.
Imports FirebirdSql.Data.FirebirdClient
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Single-record entry point that opens a config connection, hands it to the shared helper and
    ''' releases it in Finally. The result is the new ID when a row was inserted, and 0 when the row
    ''' already existed or when opening the connection failed.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigBySNameWithoutReloadWithLastValue(DK As clsDataKonfig) As Int64
        schreibeDataKonfigBySNameWithoutReloadWithLastValue = 0
        Dim con As FirebirdSql.Data.FirebirdClient.FbConnection = Nothing
        Try
            ' The connection is opened inside Try so that a failure here is logged like any other.
            ' The helper leaves the connection open, so closing it is left to this method's
            ' Finally.
            con = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' The helper logs its own errors and returns 0, so exceptions reaching this Catch come
            ' only from opening the connection.
            schreibeDataKonfigBySNameWithoutReloadWithLastValue = schreibeDataKonfigBySNameWithoutReloadWithLastValueWithExistingConnection(con, DK)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(con, Nothing, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Writes a list of records over one shared config connection and maps each record to the value
    ''' the helper returned for it. Per-record database errors are caught inside the helper, which
    ''' yields 0 for that record and lets the loop continue. An exception here stops the loop and
    ''' returns the dictionary filled so far.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigsBySNameWithoutReloadWithLastValue(DKs As List(Of clsDataKonfig)) As Dictionary(Of clsDataKonfig, Int64)
        Dim con As FirebirdSql.Data.FirebirdClient.FbConnection = Nothing
        ' Created before Try so that the partial result is still returned after a logged error.
        Dim result As New Dictionary(Of clsDataKonfig, Int64)
        Try
            ' The connection is opened once for all records rather than once per record, which is
            ' the point of this method compared with calling the single-record writer in a loop.
            con = GetNewFBConnection(DBConnectionType.ConfigConnection)
            For Each DK In DKs
                ' A 0 here can mean either that an existing row was updated or that the helper
                ' failed, because the helper returns 0 in both cases.
                Dim dk_id As Int64 = schreibeDataKonfigBySNameWithoutReloadWithLastValueWithExistingConnection(con, DK)
                ' Dictionary.Add throws if a key equal to one already added appears again in DKs.
                ' That exception ends the loop through the Catch below, leaving the remaining
                ' records unwritten.
                result.Add(DK, dk_id)
            Next
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(con, Nothing, Nothing)
        End Try
        ' An empty list still opens and releases a connection and returns an empty dictionary.
        Return result
    End Function
    ''' <summary>
    ''' Upserts one record on a connection owned by the caller, then writes its last value on the
    ''' same connection. Only the command is released here; the connection is never closed by this
    ''' method.
    ''' </summary>
    Private Function schreibeDataKonfigBySNameWithoutReloadWithLastValueWithExistingConnection(fbConnection As FirebirdSql.Data.FirebirdClient.FbConnection, DK As clsDataKonfig) As Int64
        schreibeDataKonfigBySNameWithoutReloadWithLastValueWithExistingConnection = 0
        Dim objCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            objCommand.Connection = fbConnection
            ' Every configuration column is set except sName, which is the match key, and the
            ' last-value columns, which are written separately afterwards. IgnoreValues and
            ' RouterTargetNetwork receive the string forms produced by the record.
            objCommand.CommandText = "UPDATE TDataKonfig SET bez=@bez,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,timePeriod=@timePeriod,history=@history,MaxHistoryCount=@MaxHistoryCount,FilterOUT=@FilterOUT,onlyOnChange=@onlyOnChange,time2change=@time2change,onlyOnChangeLevel=@onlyOnChangeLevel,minValue=@minValue,maxValue=@maxValue,valueChangeRange=@valueChangeRange,valueChangeTimeRange=@valueChangeTimeRange,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE sName=@sName"
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("@bez", DK.bez)
            objCommand.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
            objCommand.Parameters.AddWithValue("@Einheit", DK.Einheit)
            objCommand.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
            objCommand.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
            objCommand.Parameters.AddWithValue("@history", DK.history)
            objCommand.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
            objCommand.Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
            objCommand.Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
            objCommand.Parameters.AddWithValue("@time2change", DK.time2change)
            objCommand.Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
            objCommand.Parameters.AddWithValue("@minValue", DK.minValue)
            objCommand.Parameters.AddWithValue("@maxValue", DK.maxValue)
            objCommand.Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
            objCommand.Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
            objCommand.Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
            objCommand.Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
            objCommand.Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
            objCommand.Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
            objCommand.Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
            objCommand.Parameters.AddWithValue("@sName", DK.sName)
            ' ExecuteNonQuery returns the affected row count. Zero means no row carries this sName
            ' yet. When one or more rows match, they are all updated, no ID is fetched and the
            ' function keeps its initial 0.
            If objCommand.ExecuteNonQuery = 0 Then 'no record was updated
                ' The INSERT uses the same values as the UPDATE but adds sName as a column.
                ' RETURNING ID makes the statement yield the generated key.
                objCommand.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,timePeriod,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@timePeriod,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE) RETURNING ID"
                ' The parameters are rebuilt from scratch for the INSERT; because they are bound
                ' by name, their order differs from the column list without effect.
                objCommand.Parameters.Clear()
                objCommand.Parameters.AddWithValue("@bez", DK.bez)
                objCommand.Parameters.AddWithValue("@sName", DK.sName)
                objCommand.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                objCommand.Parameters.AddWithValue("@Einheit", DK.Einheit)
                objCommand.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
                objCommand.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
                objCommand.Parameters.AddWithValue("@history", DK.history)
                objCommand.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
                objCommand.Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
                objCommand.Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
                objCommand.Parameters.AddWithValue("@time2change", DK.time2change)
                objCommand.Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
                objCommand.Parameters.AddWithValue("@minValue", DK.minValue)
                objCommand.Parameters.AddWithValue("@maxValue", DK.maxValue)
                objCommand.Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
                objCommand.Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
                objCommand.Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
                objCommand.Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
                objCommand.Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
                objCommand.Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
                objCommand.Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
                ' ExecuteScalar reads the single RETURNING value, which is converted to Int64 as
                ' the function result.
                schreibeDataKonfigBySNameWithoutReloadWithLastValueWithExistingConnection = Convert.ToInt64(objCommand.ExecuteScalar)
            End If
            ' This runs after both the update and the insert path, so the last value is rewritten
            ' on every call. If the upsert throws, control jumps to Catch and the last value is
            ' not written.
            schreibeDataKonfigLastValueWithExistingConnection(fbConnection, DK)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(Nothing, objCommand, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Writes the record's last value into the column that matches valuetyp, together with
    ''' lastvalueupdate, using a row matched by sName. XAML values are routed to a separate blob
    ''' writer, and the _nix type writes nothing.
    ''' </summary>
    Private Sub schreibeDataKonfigLastValueWithExistingConnection(conn As FbConnection, dk As clsDataKonfig)
        Dim objCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            Dim sName As String = dk.sName
            ' The timestamp is read once and reused by the SQL branches and the blob branch, so
            ' all paths store the same value.
            Dim LastValueUpdate As Date = dk.lastvalueupdate(True, 1)
            objCommand.Connection = conn
            objCommand.Parameters.Clear()
            ' @Date and @sName are bound before the Select because every SQL branch uses them.
            ' Each branch adds only its own @Value, with the CLR type of the matching last-value
            ' accessor.
            objCommand.Parameters.AddWithValue("@Date", LastValueUpdate)
            objCommand.Parameters.AddWithValue("@sName", sName)
            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    objCommand.CommandText = "UPDATE TDataKonfig SET lastvaluebool=@Value, lastvalueupdate=@Date where sName=@sName"
                    objCommand.Parameters.AddWithValue("@Value", dk.lastvaluebool(True, 1))
                Case clsDataKonfig.DataKonfigTyp._Integer
                    objCommand.CommandText = "UPDATE TDataKonfig SET lastvalueint=@Value, lastvalueupdate=@Date where sName=@sName"
                    objCommand.Parameters.AddWithValue("@Value", dk.lastvalueint(True, 1))
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    objCommand.CommandText = "UPDATE TDataKonfig SET lastvaluenumeric=@Value, lastvalueupdate=@Date where sName=@sName"
                    objCommand.Parameters.AddWithValue("@Value", dk.lastvaluenumeric(True, 1))
                Case clsDataKonfig.DataKonfigTyp._String
                    objCommand.CommandText = "UPDATE TDataKonfig SET lastvaluetext=@Value, lastvalueupdate=@Date where sName=@sName"
                    Dim text As String = dk.lastvaluetext(True, 1)
                    ' Text longer than 4000 characters is cut to its first 4000; a 4500-character
                    ' value, for example, is stored as characters 1 through 4000. If the accessor
                    ' returns Nothing, the Length call throws and the exception is logged by the
                    ' Catch below.
                    If text.Length > 4000 Then
                        text = text.Substring(0, 4000)
                    End If
                    objCommand.Parameters.AddWithValue("@Value", text)

                Case clsDataKonfig.DataKonfigTyp._XAML
                    ' XAML text is not truncated; it goes through the blob writer on the same
                    ' connection. Exit Sub skips the ExecuteNonQuery below, which has no
                    ' CommandText in this branch, while Finally still releases the command.
                    schreibeDataKonfigBlobLastValueBySNameWithExistingConnection(conn, sName, dk.lastvaluetext(True, 1), LastValueUpdate)
                    Exit Sub
                Case clsDataKonfig.DataKonfigTyp._nix
                    ' The _nix type has no value column, so nothing is written, not even
                    ' lastvalueupdate.
                    Exit Sub
            End Select
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(Nothing, objCommand, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Works like the upsert above, but puts last values into the INSERT only. An existing row
    ''' therefore keeps its stored last value and lastvalueupdate, and only its configuration
    ''' columns change. The connection is opened here and attached directly to the command.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigBySNameWithoutReloadWithLastValueOnlyOnInsert(DK As clsDataKonfig) As Int64
        schreibeDataKonfigBySNameWithoutReloadWithLastValueOnlyOnInsert = 0
        Dim objCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            objCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' Same UPDATE as in the helper, deliberately leaving out the last-value columns so
            ' that an existing row's last value survives.
            objCommand.CommandText = "UPDATE TDataKonfig SET bez=@bez,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,timePeriod=@timePeriod,history=@history,MaxHistoryCount=@MaxHistoryCount,FilterOUT=@FilterOUT,onlyOnChange=@onlyOnChange,time2change=@time2change,onlyOnChangeLevel=@onlyOnChangeLevel,minValue=@minValue,maxValue=@maxValue,valueChangeRange=@valueChangeRange,valueChangeTimeRange=@valueChangeTimeRange,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE sName=@sName"
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("@bez", DK.bez)
            objCommand.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
            objCommand.Parameters.AddWithValue("@Einheit", DK.Einheit)
            objCommand.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
            objCommand.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
            objCommand.Parameters.AddWithValue("@history", DK.history)
            objCommand.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
            objCommand.Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
            objCommand.Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
            objCommand.Parameters.AddWithValue("@time2change", DK.time2change)
            objCommand.Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
            objCommand.Parameters.AddWithValue("@minValue", DK.minValue)
            objCommand.Parameters.AddWithValue("@maxValue", DK.maxValue)
            objCommand.Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
            objCommand.Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
            objCommand.Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
            objCommand.Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
            objCommand.Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
            objCommand.Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
            objCommand.Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
            objCommand.Parameters.AddWithValue("@sName", DK.sName)
            ' Zero affected rows means the sName is new, and only then are the last values
            ' written.
            If objCommand.ExecuteNonQuery = 0 Then 'no record was updated
                ' Unlike the helper, all four last-value columns and lastvalueupdate are included
                ' in one statement, whatever valuetyp is.
                objCommand.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,timePeriod,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,lastvaluebool,lastvalueint,lastvaluenumeric,lastvaluetext,lastvalueupdate,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@timePeriod,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@lastvaluebool,@lastvalueint,@lastvaluenumeric,@lastvaluetext,@lastvalueupdate,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE) RETURNING ID"
                objCommand.Parameters.Clear()
                objCommand.Parameters.AddWithValue("@bez", DK.bez)
                objCommand.Parameters.AddWithValue("@sName", DK.sName)
                objCommand.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                objCommand.Parameters.AddWithValue("@Einheit", DK.Einheit)
                objCommand.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
                objCommand.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
                objCommand.Parameters.AddWithValue("@history", DK.history)
                objCommand.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
                objCommand.Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
                objCommand.Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
                objCommand.Parameters.AddWithValue("@time2change", DK.time2change)
                objCommand.Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
                ' All four typed accessors are called whatever valuetyp is, and the text is bound
                ' without the 4000-character cut or the XAML blob path used by the helper.
                objCommand.Parameters.AddWithValue("@lastvaluebool", DK.lastvaluebool(True, 1))
                objCommand.Parameters.AddWithValue("@lastvalueint", DK.lastvalueint(True, 1))
                objCommand.Parameters.AddWithValue("@lastvaluenumeric", DK.lastvaluenumeric(True, 1))
                objCommand.Parameters.AddWithValue("@lastvaluetext", DK.lastvaluetext(True, 1))
                objCommand.Parameters.AddWithValue("@lastvalueupdate", DK.lastvalueupdate(True, 1))
                objCommand.Parameters.AddWithValue("@minValue", DK.minValue)
                objCommand.Parameters.AddWithValue("@maxValue", DK.maxValue)
                objCommand.Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
                objCommand.Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
                objCommand.Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
                objCommand.Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
                objCommand.Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
                objCommand.Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
                objCommand.Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
                ' The generated ID is returned only on insert; an updated row yields 0.
                schreibeDataKonfigBySNameWithoutReloadWithLastValueOnlyOnInsert = Convert.ToInt64(objCommand.ExecuteScalar)
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' The connection is reached through the command because no separate variable holds it.
            ' If GetNewFBConnection threw, Connection is still Nothing at this point.
            ReleaseFBObjects(objCommand.Connection, objCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts only the configuration columns and never touches last values. A newly inserted row
    ''' gets whatever the table supplies for the omitted last-value columns.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigBySNameWithoutReload(DK As clsDataKonfig) As Int64
        schreibeDataKonfigBySNameWithoutReload = 0
        Dim objCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            ' Each call opens its own config connection; Finally releases it together with the
            ' command.
            objCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            objCommand.CommandText = "UPDATE TDataKonfig SET bez=@bez,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,timePeriod=@timePeriod,history=@history,MaxHistoryCount=@MaxHistoryCount,FilterOUT=@FilterOUT,onlyOnChange=@onlyOnChange,time2change=@time2change,onlyOnChangeLevel=@onlyOnChangeLevel,minValue=@minValue,maxValue=@maxValue,valueChangeRange=@valueChangeRange,valueChangeTimeRange=@valueChangeTimeRange,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE sName=@sName"
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("@bez", DK.bez)
            objCommand.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
            objCommand.Parameters.AddWithValue("@Einheit", DK.Einheit)
            objCommand.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
            objCommand.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
            objCommand.Parameters.AddWithValue("@history", DK.history)
            objCommand.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
            objCommand.Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
            objCommand.Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
            objCommand.Parameters.AddWithValue("@time2change", DK.time2change)
            objCommand.Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
            objCommand.Parameters.AddWithValue("@minValue", DK.minValue)
            objCommand.Parameters.AddWithValue("@maxValue", DK.maxValue)
            objCommand.Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
            objCommand.Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
            objCommand.Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
            objCommand.Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
            objCommand.Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
            objCommand.Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
            objCommand.Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
            objCommand.Parameters.AddWithValue("@sName", DK.sName)
            ' As in the other writers, an update returns 0 and only a fresh insert reports its ID.
            If objCommand.ExecuteNonQuery = 0 Then 'no record was updated
                objCommand.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,timePeriod,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@timePeriod,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE) RETURNING ID"
                objCommand.Parameters.Clear()
                objCommand.Parameters.AddWithValue("@bez", DK.bez)
                objCommand.Parameters.AddWithValue("@sName", DK.sName)
                objCommand.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                objCommand.Parameters.AddWithValue("@Einheit", DK.Einheit)
                objCommand.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
                objCommand.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
                objCommand.Parameters.AddWithValue("@history", DK.history)
                objCommand.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
                objCommand.Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
                objCommand.Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
                objCommand.Parameters.AddWithValue("@time2change", DK.time2change)
                objCommand.Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
                objCommand.Parameters.AddWithValue("@minValue", DK.minValue)
                objCommand.Parameters.AddWithValue("@maxValue", DK.maxValue)
                objCommand.Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
                objCommand.Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
                objCommand.Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
                objCommand.Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
                objCommand.Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
                objCommand.Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
                objCommand.Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
                ' RETURNING ID yields one value, converted to Int64 as the result.
                schreibeDataKonfigBySNameWithoutReload = Convert.ToInt64(objCommand.ExecuteScalar())
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(objCommand.Connection, objCommand, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Reduced upsert that covers only bez, Dezimalen, Einheit and valuetyp. On an existing row
    ''' every other configuration column is left unchanged.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigBySNameWithoutReloadForWeatherDataK(DK As clsDataKonfig) As Int64
        schreibeDataKonfigBySNameWithoutReloadForWeatherDataK = 0
        Dim objCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            objCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' Only four columns plus the key are bound, so settings such as history or FilterOUT
            ' already stored for the row are preserved.
            objCommand.CommandText = "UPDATE TDataKonfig SET bez=@bez,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp WHERE sName=@sName"
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("@bez", DK.bez)
            objCommand.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
            objCommand.Parameters.AddWithValue("@Einheit", DK.Einheit)
            objCommand.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
            objCommand.Parameters.AddWithValue("@sName", DK.sName)

            If objCommand.ExecuteNonQuery = 0 Then 'no record was updated
                ' A new row gets the literals 0, 1 and 1 for timePeriod, history and FilterOUT
                ' instead of values from DK. Any other column takes what the table supplies for
                ' omitted columns.
                objCommand.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,timePeriod,history,FilterOUT) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,0,1,1) RETURNING ID"
                objCommand.Parameters.Clear()
                objCommand.Parameters.AddWithValue("@bez", DK.bez)
                objCommand.Parameters.AddWithValue("@sName", DK.sName)
                objCommand.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                objCommand.Parameters.AddWithValue("@Einheit", DK.Einheit)
                objCommand.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
                ' The new ID is returned only on this insert path; an update leaves the result at
                ' 0.
                schreibeDataKonfigBySNameWithoutReloadForWeatherDataK = Convert.ToInt64(objCommand.ExecuteScalar())
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(objCommand.Connection, objCommand, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Looks up the ID of the row with the given sName. The result is -1 only when the lookup
    ''' throws, for example on a connection failure or an ID outside the Int32 range.
    ''' </summary>
    Public Overrides Function getIDbySName(sName As String) As Integer
        ' The -1 survives only when an exception occurs before the assignment below.
        getIDbySName = -1
        Dim objCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            objCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' If several rows share the sName, ExecuteScalar returns the ID from the first row the
            ' database delivers.
            objCommand.CommandText = "SELECT ID FROM TDataKonfig WHERE sName=@sName"
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("@sName", sName)
            ' When no row matches, ExecuteScalar returns Nothing, which Convert.ToInt32 turns into
            ' 0. A missing sName therefore yields 0, not -1.
            getIDbySName = Convert.ToInt32(objCommand.ExecuteScalar)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Releases the connection opened above together with the command, whether or not the
            ' lookup succeeded.
            ReleaseFBObjects(objCommand.Connection, objCommand, Nothing)
        End Try
    End Function

End Class
