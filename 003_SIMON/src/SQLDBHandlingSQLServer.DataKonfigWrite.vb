' Writes data configuration records (clsDataKonfig) to the TDataKonfig table through SQL Server
' commands. Single records and lists are saved as insert-or-update. An ID of 0 means a new row. A
' nonzero ID is updated first and, when no row matched, inserted with that same ID. The list
' methods reuse one connection and one command for every item, and a full replace deletes the
' table before inserting again. After writing, callers can have _newDataConfigCache reloaded, and
' the last-value writer looks up an entry's value type in that cache by sName.
Imports PelnoVia
Imports System.Data.SqlClient

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

#Region "Datakonfig Functions"

    ''' <summary>
    ''' Saves one configuration as an insert or an update. Returns 1 when every statement succeeded
    ''' and 0 when any step threw; the error is logged, not rethrown. With LoadCache True, the cache
    ''' is rebuilt so later lookups by sName see the stored values.
    ''' </summary>
    Public Overrides Function schreibeDataKonfig(DK As clsDataKonfig, LoadCache As Boolean) As Integer
        Dim sqlcmd As New SqlClient.SqlCommand 'Cmd ist ein SQL-Befehl

        Try
            'Verbindung zur DB herstellen
            sqlcmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            ' ID 0 marks a record not yet stored, and its INSERT leaves the ID column out so the
            ' table supplies the value. Any other ID is tried as an UPDATE first.
            If DK.ID = 0 Then
                sqlcmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE)"
            Else
                sqlcmd.CommandText = "UPDATE TDataKonfig SET bez=@bez,sName=@sName,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,history=@history,MaxHistoryCount=@MaxHistoryCount,FilterOUT=@FilterOUT,onlyOnChange=@onlyOnChange,time2change=@time2change,onlyOnChangeLevel=@onlyOnChangeLevel,minValue=@minValue,maxValue=@maxValue,valueChangeRange=@valueChangeRange,valueChangeTimeRange=@valueChangeTimeRange,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE ID=@ID"
            End If

            ' Clears any parameters before binding the twenty value parameters named in both
            ' statements.
            sqlcmd.Parameters.Clear()
            With sqlcmd
                .Parameters.AddWithValue("@bez", DK.bez)
                .Parameters.AddWithValue("@sName", DK.sName)
                .Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                .Parameters.AddWithValue("@Einheit", DK.Einheit)
                .Parameters.AddWithValue("@valuetyp", DK.valuetyp)
                .Parameters.AddWithValue("@history", DK.history)
                .Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
                .Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
                .Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
                .Parameters.AddWithValue("@time2change", DK.time2change)
                .Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
                .Parameters.AddWithValue("@minValue", DK.minValue)
                .Parameters.AddWithValue("@maxValue", DK.maxValue)
                .Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
                .Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
                .Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
                .Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
                .Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
                .Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
                .Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
                ' @ID is referenced only by the UPDATE and by the fallback INSERT, so it is bound
                ' only when the record has an ID.
                If DK.ID <> 0 Then
                    .Parameters.AddWithValue("@ID", DK.ID)
                End If
            End With

            If DK.ID <> 0 Then
                ' Zero affected rows means no row with this ID exists yet. Example: a
                ' configuration with ID 17 that is absent from the table is inserted with ID 17
                ' kept, reusing the parameters already bound.
                If sqlcmd.ExecuteNonQuery = 0 Then
                    sqlcmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE,ID) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE,@ID)"
                    sqlcmd.ExecuteNonQuery()
                End If
            Else
                sqlcmd.ExecuteNonQuery()
            End If

            ' The reload runs after the write so the cache reflects the stored row. Without it,
            ' schreibeDataKonfigLastValueBySName keeps working from the older cache contents.
            If LoadCache Then
                _newDataConfigCache = LoadDataKonfig()
            End If

            ' Reached only when no statement threw; the Finally block still runs before the value
            ' is returned.
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Runs on success and on failure alike, so the connection opened above is released in
            ' either case.
            ReleaseSQLObjects(sqlcmd.Connection, sqlcmd, Nothing)

        End Try
        Return 0

    End Function

    ''' <summary>
    ''' Replaces the whole table with the given list. Every existing row is deleted, then each entry
    ''' is inserted with its own ID and all columns, including last values, fallback values and
    ''' initial values. Returns 1 once the loop finishes, and 0 only when the connection or the
    ''' DELETE failed.
    ''' </summary>
    Public Overrides Function schreibeDKFurDKBaseTool(DKList As ObjectModel.ObservableCollection(Of clsDataKonfig)) As Integer
        Dim sqlcmd As New SqlClient.SqlCommand

        Try
            'Verbindung zur DB herstellen
            sqlcmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            ' Runs before any insert. If it throws, the outer handler logs the error, no rows are
            ' inserted and 0 is returned. An empty list leaves the table empty.
            sqlcmd.CommandText = "DELETE FROM TDataKonfig"
            sqlcmd.ExecuteNonQuery()

            ' The column list includes ID, so each restored row keeps exactly the ID it has in the
            ' list.
            sqlcmd.CommandText = "INSERT INTO TDataKonfig (ID,BEZ,DEZIMALEN,EINHEIT,VALUETYP,LASTVALUENUMERIC,LASTVALUEBOOL,LASTVALUEINT,LASTVALUETEXT,LASTVALUEUPDATE,TIMEPERIOD,SNAME,HISTORY,FILTEROUT,ONLYONCHANGE,TIME2CHANGE,ONLYONCHANGELEVEL,MINVALUE,MAXVALUE,VALUECHANGERANGE,VALUECHANGETIMERANGE,IGNOREVALUES,ROUTERTARGETNETWORK,MAXHISTORYCOUNT,REVISIONSSICHER,TIMEPERIODHISTORY,FALLBACKWERT,FALLBACKZEIT,INITWERTVERWENDEN,INITWERT,VIEWERVARIABLE) VALUES (@ID,@BEZ,@DEZIMALEN,@EINHEIT,@VALUETYP,@LASTVALUENUMERIC,@LASTVALUEBOOL,@LASTVALUEINT,@LASTVALUETEXT,@LASTVALUEUPDATE,@TIMEPERIOD,@SNAME,@HISTORY,@FILTEROUT,@ONLYONCHANGE,@TIME2CHANGE,@ONLYONCHANGELEVEL,@MINVALUE,@MAXVALUE,@VALUECHANGERANGE,@VALUECHANGETIMERANGE,@IGNOREVALUES,@ROUTERTARGETNETWORK,@MAXHISTORYCOUNT,@REVISIONSSICHER,@TIMEPERIODHISTORY,@FALLBACKWERT,@FALLBACKZEIT,@INITWERTVERWENDEN,@INITWERT,@VIEWERVARIABLE)"
            ' Entries with ID 0 or less are skipped, so only records that already carry an ID are
            ' written. Example: of IDs 0, 5 and 9, only rows 5 and 9 are inserted.
            For Each DK In DKList.Where(Function(x) x.ID > 0)
                ' Each row has its own handler. A failing insert, such as a duplicate ID in the
                ' list, is logged and the loop goes on with the next entry.
                Try
                    ' The same command is reused for every row, so the previous row's parameters
                    ' must be removed before the next row is bound.
                    sqlcmd.Parameters.Clear()
                    With sqlcmd
                        .Parameters.AddWithValue("@ID", DK.ID)
                        .Parameters.AddWithValue("@BEZ", DK.bez)
                        .Parameters.AddWithValue("@DEZIMALEN", DK.Dezimalen)
                        .Parameters.AddWithValue("@EINHEIT", DK.Einheit)
                        .Parameters.AddWithValue("@VALUETYP", DK.valuetyp)
                        .Parameters.AddWithValue("@LASTVALUENUMERIC", DK.lastvaluenumeric(True, 1))
                        .Parameters.AddWithValue("@LASTVALUEBOOL", DK.lastvaluebool(True, 1))
                        .Parameters.AddWithValue("@LASTVALUEINT", DK.lastvalueint(True, 1))
                        .Parameters.AddWithValue("@LASTVALUETEXT", DK.lastvaluetext(True, 1))
                        .Parameters.AddWithValue("@LASTVALUEUPDATE", DK.lastvalueupdate(True, 1))
                        .Parameters.AddWithValue("@TIMEPERIOD", DK.timePeriod)
                        .Parameters.AddWithValue("@SNAME", DK.sName)
                        .Parameters.AddWithValue("@HISTORY", DK.history)
                        .Parameters.AddWithValue("@FILTEROUT", DK.FilterOUT)
                        .Parameters.AddWithValue("@ONLYONCHANGE", DK.onlyOnChange)
                        .Parameters.AddWithValue("@TIME2CHANGE", DK.time2change)
                        .Parameters.AddWithValue("@ONLYONCHANGELEVEL", DK.onlyOnChangeLevel)
                        .Parameters.AddWithValue("@MINVALUE", DK.minValue)
                        .Parameters.AddWithValue("@MAXVALUE", DK.maxValue)
                        .Parameters.AddWithValue("@VALUECHANGERANGE", DK.valueChangeRange)
                        .Parameters.AddWithValue("@VALUECHANGETIMERANGE", DK.valueChangeTimeRange)
                        .Parameters.AddWithValue("@IGNOREVALUES", DK.IgnoreValuesString)
                        .Parameters.AddWithValue("@ROUTERTARGETNETWORK", DK.TargetNetworksString)
                        .Parameters.AddWithValue("@MAXHISTORYCOUNT", DK.MaxHistoryCount)
                        .Parameters.AddWithValue("@REVISIONSSICHER", DK.Revisionssicher)
                        .Parameters.AddWithValue("@TIMEPERIODHISTORY", DK.TimeperiodHistory)
                        .Parameters.AddWithValue("@FALLBACKWERT", DK.FallBackWert)
                        .Parameters.AddWithValue("@FALLBACKZEIT", DK.FallBackZeit)
                        .Parameters.AddWithValue("@INITWERTVERWENDEN", DK.InitWertVerwenden)
                        .Parameters.AddWithValue("@INITWERT", DK.InitWert)
                        .Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
                    End With

                    sqlcmd.ExecuteNonQuery()
                Catch ex As Exception
                    LogError(ex, True, False)
                End Try
            Next

            ' Returned once the loop ends, whether or not individual inserts failed; no cache
            ' reload happens here.
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sqlcmd.Connection, sqlcmd, Nothing)

        End Try
        Return 0

    End Function

    ''' <summary>
    ''' Saves a list of configurations over one connection, using the same rule as
    ''' schreibeDataKonfig: ID 0 inserts, any other ID updates and falls back to an insert. Only
    ''' twelve value columns plus ID are written, so columns such as FilterOUT, onlyOnChange or
    ''' minValue keep their stored values on update. Returns 1 when the whole list was written.
    ''' Returns 0 when any item threw; items before it stay written and the rest are skipped.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigLoop(DKList As ObjectModel.ObservableCollection(Of clsDataKonfig), LoadCache As Boolean) As Integer
        Dim sqlcmd As New SqlClient.SqlCommand 'Cmd ist ein SQL-Befehl

        Try
            'Verbindung zur DB herstellen
            sqlcmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            ' The parameters are declared once with fixed SQL types; only their values change from
            ' item to item.
            With sqlcmd
                .Parameters.Clear()
                .Parameters.Add("@bez", SqlDbType.NVarChar)
                .Parameters.Add("@sName", SqlDbType.NVarChar)
                .Parameters.Add("@Dezimalen", SqlDbType.NChar)
                .Parameters.Add("@Einheit", SqlDbType.NChar)
                .Parameters.Add("@valuetyp", SqlDbType.NChar)
                .Parameters.Add("@history", SqlDbType.NChar)
                .Parameters.Add("@MaxHistoryCount", SqlDbType.NChar)
                .Parameters.Add("@IgnoreValues", SqlDbType.NVarChar)
                .Parameters.Add("@RouterTargetNetwork", SqlDbType.NVarChar)
                .Parameters.Add("@Revisionssicher", SqlDbType.NChar)
                .Parameters.Add("@TimeperiodHistory", SqlDbType.NChar)
                .Parameters.Add("@VIEWERVARIABLE", SqlDbType.NChar)
                .Parameters.Add("@ID", SqlDbType.Int)
            End With

            For Each DK In DKList
                ' The command text is chosen anew for each item because a list may mix new and
                ' already stored records.
                If DK.ID = 0 Then
                    sqlcmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,history,MaxHistoryCount,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@history,@MaxHistoryCount,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE)"
                Else
                    sqlcmd.CommandText = "UPDATE TDataKonfig SET bez=@bez,sName=@sName,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,history=@history,MaxHistoryCount=@MaxHistoryCount,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE ID=@ID"
                End If

                ' Assigning to the declared parameters overwrites the values left by the previous
                ' item.
                sqlcmd.Parameters("@bez").Value = DK.bez
                sqlcmd.Parameters("@sName").Value = DK.sName
                sqlcmd.Parameters("@Dezimalen").Value = DK.Dezimalen
                sqlcmd.Parameters("@Einheit").Value = DK.Einheit
                sqlcmd.Parameters("@valuetyp").Value = DK.valuetyp
                sqlcmd.Parameters("@history").Value = DK.history
                sqlcmd.Parameters("@MaxHistoryCount").Value = DK.MaxHistoryCount
                sqlcmd.Parameters("@IgnoreValues").Value = DK.IgnoreValuesString
                sqlcmd.Parameters("@RouterTargetNetwork").Value = DK.TargetNetworksString
                sqlcmd.Parameters("@Revisionssicher").Value = DK.Revisionssicher
                sqlcmd.Parameters("@TimeperiodHistory").Value = DK.TimeperiodHistory
                sqlcmd.Parameters("@VIEWERVARIABLE").Value = DK.ViewerVariable
                ' For an item with ID 0, @ID keeps whatever value an earlier item left. The plain
                ' INSERT does not reference it.
                If DK.ID <> 0 Then
                    sqlcmd.Parameters("@ID").Value = DK.ID
                End If

                If Not DK.ID = 0 Then
                    ' Same fallback as in schreibeDataKonfig: an update that matches no row
                    ' becomes an insert that keeps the item's ID.
                    If sqlcmd.ExecuteNonQuery = 0 Then
                        sqlcmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,history,MaxHistoryCount,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE,ID) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@history,@MaxHistoryCount,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE,@ID)"
                        sqlcmd.ExecuteNonQuery()
                    End If
                Else
                    sqlcmd.ExecuteNonQuery()
                End If
            Next

            ' The cache is rebuilt once after the whole list, not after each item.
            If LoadCache Then
                _newDataConfigCache = LoadDataKonfig()
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sqlcmd.Connection, sqlcmd, Nothing)

        End Try
        Return 0

    End Function

    ''' <summary>
    ''' Saves a list like schreibeDataKonfigLoop, but finds stored rows by sName instead of ID. It
    ''' also writes the last-value columns and the filter flags. An item with ID 0 is inserted
    ''' without an ID; any other item updates the row whose sName equals its own.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigLoopBySName(DKList As ObjectModel.ObservableCollection(Of clsDataKonfig), LoadCache As Boolean) As Integer
        Dim sqlcmd As New SqlClient.SqlCommand 'Cmd ist ein SQL-Befehl

        Try
            'Verbindung zur DB herstellen
            sqlcmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            With sqlcmd
                .Parameters.Clear()
                .Parameters.Add("@bez", SqlDbType.NVarChar)
                .Parameters.Add("@sName", SqlDbType.NVarChar)
                .Parameters.Add("@Dezimalen", SqlDbType.NChar)
                .Parameters.Add("@Einheit", SqlDbType.NChar)
                .Parameters.Add("@valuetyp", SqlDbType.NChar)
                .Parameters.Add("@lastvaluebool", SqlDbType.NChar)
                .Parameters.Add("@lastvalueint", SqlDbType.NChar)
                .Parameters.Add("@lastvaluenumeric", SqlDbType.Float)
                .Parameters.Add("@lastvaluetext", SqlDbType.NVarChar)
                .Parameters.Add("@lastvalueupdate", SqlDbType.SmallDateTime)
                .Parameters.Add("@history", SqlDbType.NChar)
                .Parameters.Add("@MaxHistoryCount", SqlDbType.NChar)
                .Parameters.Add("@FilterOUT", SqlDbType.NChar)
                .Parameters.Add("@onlyOnChange", SqlDbType.NChar)
                .Parameters.Add("@time2change", SqlDbType.NChar)
                .Parameters.Add("@onlyOnChangeLevel", SqlDbType.NChar)
                .Parameters.Add("@IgnoreValues", SqlDbType.NVarChar)
                .Parameters.Add("@RouterTargetNetwork", SqlDbType.NVarChar)
                .Parameters.Add("@Revisionssicher", SqlDbType.NChar)
                .Parameters.Add("@TimeperiodHistory", SqlDbType.NChar)
                .Parameters.Add("@VIEWERVARIABLE", SqlDbType.NChar)
                .Parameters.Add("@ID", SqlDbType.Int)
            End With

            For Each DK In DKList
                If DK.ID = 0 Then
                    sqlcmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,lastvaluebool,lastvalueint,lastvaluenumeric,lastvaluetext,lastvalueupdate,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@lastvaluebool,@lastvalueint,@lastvaluenumeric,@lastvaluetext,@lastvalueupdate,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE)"
                Else
                    ' The WHERE clause uses sName, so a nonzero ID only chooses between update and
                    ' insert; it plays no part in finding the row.
                    sqlcmd.CommandText = "UPDATE TDataKonfig SET bez=@bez,sName=@sName,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,lastvaluebool=@lastvaluebool,lastvalueint=@lastvalueint,lastvaluenumeric=@lastvaluenumeric,lastvaluetext=@lastvaluetext,lastvalueupdate=@lastvalueupdate,history=@history,MaxHistoryCount=@MaxHistoryCount,FilterOUT=@FilterOUT,onlyOnChange=@onlyOnChange,time2change=@time2change,onlyOnChangeLevel=@onlyOnChangeLevel,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE sName=@sName"
                End If

                sqlcmd.Parameters("@bez").Value = DK.bez
                sqlcmd.Parameters("@sName").Value = DK.sName
                sqlcmd.Parameters("@Dezimalen").Value = DK.Dezimalen
                sqlcmd.Parameters("@Einheit").Value = DK.Einheit
                sqlcmd.Parameters("@valuetyp").Value = DK.valuetyp
                sqlcmd.Parameters("@lastvaluebool").Value = DK.lastvaluebool(True, 1)
                sqlcmd.Parameters("@lastvalueint").Value = DK.lastvalueint(True, 1)
                sqlcmd.Parameters("@lastvaluenumeric").Value = DK.lastvaluenumeric(True, 1)
                sqlcmd.Parameters("@lastvaluetext").Value = DK.lastvaluetext(True, 1)
                sqlcmd.Parameters("@lastvalueupdate").Value = DK.lastvalueupdate(True, 1)
                sqlcmd.Parameters("@history").Value = DK.history
                sqlcmd.Parameters("@MaxHistoryCount").Value = DK.MaxHistoryCount
                sqlcmd.Parameters("@FilterOUT").Value = DK.FilterOUT
                sqlcmd.Parameters("@onlyOnChange").Value = DK.onlyOnChange
                sqlcmd.Parameters("@time2change").Value = DK.time2change
                sqlcmd.Parameters("@onlyOnChangeLevel").Value = DK.onlyOnChangeLevel
                sqlcmd.Parameters("@IgnoreValues").Value = DK.IgnoreValuesString
                sqlcmd.Parameters("@RouterTargetNetwork").Value = DK.TargetNetworksString
                sqlcmd.Parameters("@Revisionssicher").Value = DK.Revisionssicher
                sqlcmd.Parameters("@TimeperiodHistory").Value = DK.TimeperiodHistory
                sqlcmd.Parameters("@VIEWERVARIABLE").Value = DK.ViewerVariable

                ' Example: an item with ID 12 and sName "A" updates the row named "A" even if that
                ' row has ID 40. Only when no row is named "A" is the item inserted as ID 12.
                If Not DK.ID = 0 Then
                    If sqlcmd.ExecuteNonQuery = 0 Then
                        ' @ID is bound only here, just before the fallback insert, because the
                        ' UPDATE does not use it.
                        sqlcmd.Parameters("@ID").Value = DK.ID
                        sqlcmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,lastvaluebool,lastvalueint,lastvaluenumeric,lastvaluetext,lastvalueupdate,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE,ID) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@lastvaluebool,@lastvalueint,@lastvaluenumeric,@lastvaluetext,@lastvalueupdate,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE,@ID)"
                        sqlcmd.ExecuteNonQuery()
                    End If
                Else
                    sqlcmd.ExecuteNonQuery()
                End If
            Next

            If LoadCache Then
                ' Same single cache rebuild after the whole list as in the other save methods.
                _newDataConfigCache = LoadDataKonfig()
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sqlcmd.Connection, sqlcmd, Nothing)

        End Try
        Return 0

    End Function

    ''' <summary>
    ''' Writes one current value and its timestamp for the configuration named sName. The target
    ''' column is chosen from that entry's value type in _newDataConfigCache, and an entry missing
    ''' from the cache is not written at all. Errors are logged and not rethrown, and nothing is
    ''' returned to signal failure.
    ''' </summary>
    Public Overrides Sub schreibeDataKonfigLastValueBySName(sName As String, wert As String, datum As DateTime)

        Dim sqlcmd As New SqlClient.SqlCommand 'Cmd ist ein SQL-Befehl

        Try
            'Verbindung zur DB herstellen
            sqlcmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            ' The new instance only receives TryGetValue's output. On a miss the method returns
            ' without touching the database, and the Finally block still releases the connection
            ' opened above.
            Dim clsDK As New clsDataKonfig
            If _newDataConfigCache.TryGetValue(sName, clsDK) = False Then
                clsDK = Nothing
                Exit Sub
            End If

            ' Each value type has its own last-value column, and every branch that writes also
            ' sets lastvalueupdate to datum.
            Select Case clsDK.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    sqlcmd.CommandText = "UPDATE TDataKonfig SET lastvaluebool=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Integer
                    sqlcmd.CommandText = "UPDATE TDataKonfig SET lastvalueint=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    sqlcmd.CommandText = "UPDATE TDataKonfig SET lastvaluenumeric=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' A decimal comma is turned into a point, so "12,5" is sent as "12.5".
                    wert = wert.Replace(",", ".")
                Case clsDataKonfig.DataKonfigTyp._String
                    sqlcmd.CommandText = "UPDATE TDataKonfig SET lastvaluetext=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Text longer than 4000 characters is cut to its first 4000. Example: a
                    ' 4500-character value keeps characters 0 to 3999.
                    If wert.Length > 4000 Then wert = wert.Substring(0, 4000)
                ' XAML values are handed to schreibeDataKonfigBlobLastValueBySName, which does its
                ' own write. Returning keeps the shared UPDATE below from running without a
                ' command text.
                Case clsDataKonfig.DataKonfigTyp._XAML
                    'Do not use Blob because this is to big for lastvalue
                    schreibeDataKonfigBlobLastValueBySName(sName, wert, datum)
                    Exit Sub
                ' Entries without a value type are not written.
                Case clsDataKonfig.DataKonfigTyp._nix
                    Exit Sub
            End Select

            ' The value is always bound as a string, and the database converts it to the type of
            ' the chosen column.
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@Value", wert)
            sqlcmd.Parameters.AddWithValue("@Date", datum)
            sqlcmd.Parameters.AddWithValue("@sName", sName)
            ' The update matches by sName; if no row has that name, zero rows change and no error
            ' follows.
            sqlcmd.ExecuteNonQuery()

            clsDK = Nothing

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sqlcmd.Connection, sqlcmd, Nothing)

        End Try

    End Sub

#End Region

End Class
