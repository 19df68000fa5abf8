' Writes data configuration records of table TDataKonfig to the Firebird configuration database.
' Each method opens its own connection through GetNewFBConnection, runs parameterized SQL on one
' FbCommand, and hands connection and command to ReleaseFBObjects in a Finally block. The list
' writers either replace the whole table or upsert item by item. They match existing rows by ID or
' by sName, and when an UPDATE touches no row they fall back to an INSERT. _newDataConfigCache,
' keyed by sName, is rebuilt from LoadDataKonfig after some writes, and the last-value writer
' reads it to pick the target column. Exceptions are caught and passed to LogError.
Option Explicit On
Imports System.Collections.ObjectModel
Imports FirebirdSql.Data.FirebirdClient
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase
    ''' <summary>
    ''' Replaces the table contents with DKList: every row is deleted, then each item with ID &gt; 0
    ''' is inserted with its own ID and all listed columns. Items with ID 0 or below are not
    ''' written. Returns 1 once the loop finishes, even if single items failed. Returns 0 when
    ''' opening the connection, the DELETE or anything else outside the per-item handler throws. No
    ''' cache reload happens here.
    ''' </summary>
    Public Overrides Function schreibeDKFurDKBaseTool(DKList As ObservableCollection(Of clsDataKonfig)) As Integer

        Dim cmd As New FbCommand
        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            ' The DELETE runs before any insert and removes every row, including rows whose IDs do
            ' not appear in DKList.
            cmd.CommandText = "DELETE FROM TDataKonfig"
            cmd.ExecuteNonQuery()
            ' CommandText is set once outside the loop; only the parameter values change from item
            ' to item.
            cmd.CommandText = "INSERT INTO TDataKonfig (ID,BEZ,DEZIMALEN,EINHEIT,VALUETYP,LASTVALUENUMERIC,LASTVALUEBOOL,LASTVALUEINT,LASTVALUETEXT,LASTVALUEUPDATE,TIMEPERIOD,SNAME,HISTORY,FILTEROUT,ONLYONCHANGE,TIME2CHANGE,ONLYONCHANGELEVEL,MINVALUE,MAXVALUE,VALUECHANGERANGE,VALUECHANGETIMERANGE,IGNOREVALUES,ROUTERTARGETNETWORK,MAXHISTORYCOUNT,REVISIONSSICHER,TIMEPERIODHISTORY,FALLBACKWERT,FALLBACKZEIT,INITWERTVERWENDEN,INITWERT,VIEWERVARIABLE) VALUES (@ID,@BEZ,@DEZIMALEN,@EINHEIT,@VALUETYP,@LASTVALUENUMERIC,@LASTVALUEBOOL,@LASTVALUEINT,@LASTVALUETEXT,@LASTVALUEUPDATE,@TIMEPERIOD,@SNAME,@HISTORY,@FILTEROUT,@ONLYONCHANGE,@TIME2CHANGE,@ONLYONCHANGELEVEL,@MINVALUE,@MAXVALUE,@VALUECHANGERANGE,@VALUECHANGETIMERANGE,@IGNOREVALUES,@ROUTERTARGETNETWORK,@MAXHISTORYCOUNT,@REVISIONSSICHER,@TIMEPERIODHISTORY,@FALLBACKWERT,@FALLBACKZEIT,@INITWERTVERWENDEN,@INITWERT,@VIEWERVARIABLE)"        'Create Record
            ' The filter is evaluated lazily while iterating, so an item with ID 0 is simply
            ' passed over without touching the command.
            For Each DK In DKList.Where(Function(x) x.ID > 0)
                Try
                    ' AddWithValue appends to the collection, so the Clear is needed per item;
                    ' without it the second item would add a second set of parameters with the
                    ' same names.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@ID", DK.ID)
                    cmd.Parameters.AddWithValue("@BEZ", DK.bez)
                    cmd.Parameters.AddWithValue("@DEZIMALEN", DK.Dezimalen)
                    cmd.Parameters.AddWithValue("@EINHEIT", DK.Einheit)
                    cmd.Parameters.AddWithValue("@VALUETYP", DK.valuetyp)
                    ' The five last-value members are read with the arguments (True, 1), the same
                    ' as in schreibeDataKonfigLoopBySName.
                    cmd.Parameters.AddWithValue("@LASTVALUENUMERIC", DK.lastvaluenumeric(True, 1))
                    cmd.Parameters.AddWithValue("@LASTVALUEBOOL", DK.lastvaluebool(True, 1))
                    cmd.Parameters.AddWithValue("@LASTVALUEINT", DK.lastvalueint(True, 1))
                    cmd.Parameters.AddWithValue("@LASTVALUETEXT", DK.lastvaluetext(True, 1))
                    cmd.Parameters.AddWithValue("@LASTVALUEUPDATE", DK.lastvalueupdate(True, 1))
                    cmd.Parameters.AddWithValue("@TIMEPERIOD", DK.timePeriod)
                    cmd.Parameters.AddWithValue("@SNAME", DK.sName)
                    cmd.Parameters.AddWithValue("@HISTORY", DK.history)
                    cmd.Parameters.AddWithValue("@FILTEROUT", DK.FilterOUT)
                    cmd.Parameters.AddWithValue("@ONLYONCHANGE", DK.onlyOnChange)
                    cmd.Parameters.AddWithValue("@TIME2CHANGE", DK.time2change)
                    cmd.Parameters.AddWithValue("@ONLYONCHANGELEVEL", DK.onlyOnChangeLevel)
                    cmd.Parameters.AddWithValue("@MINVALUE", DK.minValue)
                    cmd.Parameters.AddWithValue("@MAXVALUE", DK.maxValue)
                    cmd.Parameters.AddWithValue("@VALUECHANGERANGE", DK.valueChangeRange)
                    cmd.Parameters.AddWithValue("@VALUECHANGETIMERANGE", DK.valueChangeTimeRange)
                    cmd.Parameters.AddWithValue("@IGNOREVALUES", DK.IgnoreValuesString)
                    cmd.Parameters.AddWithValue("@ROUTERTARGETNETWORK", DK.TargetNetworksString)
                    cmd.Parameters.AddWithValue("@MAXHISTORYCOUNT", DK.MaxHistoryCount)
                    cmd.Parameters.AddWithValue("@REVISIONSSICHER", DK.Revisionssicher)
                    cmd.Parameters.AddWithValue("@TIMEPERIODHISTORY", DK.TimeperiodHistory)
                    cmd.Parameters.AddWithValue("@FALLBACKWERT", DK.FallBackWert)
                    cmd.Parameters.AddWithValue("@FALLBACKZEIT", DK.FallBackZeit)
                    cmd.Parameters.AddWithValue("@INITWERTVERWENDEN", DK.InitWertVerwenden)
                    cmd.Parameters.AddWithValue("@INITWERT", DK.InitWert)
                    cmd.Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    ' The per-item handler logs a record the database rejects and lets the loop go
                    ' on with the next item, so one bad record does not stop the rest of the list.
                    LogError(ex, True, False)
                End Try

            Next

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)

        Finally
            ' Runs on every exit path, including after Return 1 and Return 0.
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)

        End Try
        Return 0
    End Function
    Public Overrides Function schreibeDataKonfigLoop(DKList As ObservableCollection(Of clsDataKonfig), LoadCache As Boolean) As Integer
        Dim cmd As New FbCommand
        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' Parameters are declared once with fixed Firebird types, and only their Value is
            ' replaced per item. Every item must therefore supply values convertible to those
            ' types, e.g. an Integer for Dezimalen and a BigInt-compatible ID.
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@bez", FbDbType.VarChar)
            cmd.Parameters.Add("@sName", FbDbType.VarChar)
            cmd.Parameters.Add("@Dezimalen", FbDbType.Integer)
            cmd.Parameters.Add("@Einheit", FbDbType.VarChar)
            cmd.Parameters.Add("@valuetyp", FbDbType.Integer)
            cmd.Parameters.Add("@history", FbDbType.Integer)
            cmd.Parameters.Add("@MaxHistoryCount", FbDbType.Integer)
            cmd.Parameters.Add("@IgnoreValues", FbDbType.VarChar)
            cmd.Parameters.Add("@RouterTargetNetwork", FbDbType.VarChar)
            cmd.Parameters.Add("@Revisionssicher", FbDbType.Integer)
            cmd.Parameters.Add("@TimeperiodHistory", FbDbType.Integer)
            cmd.Parameters.Add("@VIEWERVARIABLE", FbDbType.Integer)
            cmd.Parameters.Add("@ID", FbDbType.BigInt)
            For Each dk In DKList
                ' CommandText is reassigned at the top of each pass because the fallback branch
                ' below leaves the INSERT-with-ID text in the command for the next item.
                If dk.ID = 0 Then
                    cmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,history,MaxHistoryCount,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@history,@MaxHistoryCount,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE)"        'Create Record
                Else
                    cmd.CommandText = "UPDATE TDataKonfig SET bez=@bez,sName=@sName,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,history=@history,MaxHistoryCount=@MaxHistoryCount,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE ID=@ID"        'Update Record
                End If

                cmd.Parameters("@bez").Value = dk.bez
                cmd.Parameters("@sName").Value = dk.sName
                cmd.Parameters("@Dezimalen").Value = dk.Dezimalen
                cmd.Parameters("@Einheit").Value = dk.Einheit
                cmd.Parameters("@valuetyp").Value = dk.valuetyp
                cmd.Parameters("@history").Value = dk.history
                cmd.Parameters("@MaxHistoryCount").Value = dk.MaxHistoryCount
                cmd.Parameters("@IgnoreValues").Value = dk.IgnoreValuesString
                cmd.Parameters("@RouterTargetNetwork").Value = dk.TargetNetworksString
                cmd.Parameters("@Revisionssicher").Value = dk.Revisionssicher
                cmd.Parameters("@TimeperiodHistory").Value = dk.TimeperiodHistory
                cmd.Parameters("@VIEWERVARIABLE").Value = dk.ViewerVariable
                ' For ID 0 the @ID value is not touched, because the INSERT text for that case
                ' does not reference it.
                If dk.ID <> 0 Then cmd.Parameters("@ID").Value = dk.ID

                If dk.ID <> 0 Then
                    ' ExecuteNonQuery returns the affected-row count. Example: an item with ID 17
                    ' and no row 17 in the table makes the UPDATE return 0. CommandText then
                    ' switches to the INSERT with ID, and row 17 is created from the parameter
                    ' values already set. If row 17 exists, the UPDATE returns 1 and nothing else
                    ' runs.
                    If cmd.ExecuteNonQuery = 0 Then
                        cmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,history,MaxHistoryCount,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE,ID) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@history,@MaxHistoryCount,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE,@ID)"        'Create Record
                        cmd.ExecuteNonQuery()
                    End If
                Else
                    cmd.ExecuteNonQuery()
                End If


            Next
            ' The cache is rebuilt once after all items rather than per item. If the loop throws,
            ' this step is skipped and the cache keeps its previous contents.
            If LoadCache Then
                _newDataConfigCache = LoadDataKonfig()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Same upsert flow as schreibeDataKonfigLoop, but existing rows are matched by sName instead
    ''' of ID. The written columns also include the five last values and the FilterOUT,
    ''' onlyOnChange, time2change and onlyOnChangeLevel settings. The ID only chooses the path: 0
    ''' gives a plain INSERT without ID, and any other value gives an UPDATE by sName with an INSERT
    ''' carrying that ID as fallback. So an item whose sName matches a stored row updates that row
    ''' and leaves the stored ID as it is, even if dk.ID differs.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigLoopBySName(DKList As ObservableCollection(Of clsDataKonfig), LoadCache As Boolean) As Integer
        Dim cmd As New FbCommand
        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@bez", FbDbType.VarChar)
            cmd.Parameters.Add("@sName", FbDbType.VarChar)
            cmd.Parameters.Add("@Dezimalen", FbDbType.Integer)
            cmd.Parameters.Add("@Einheit", FbDbType.VarChar)
            cmd.Parameters.Add("@valuetyp", FbDbType.Integer)
            cmd.Parameters.Add("@lastvaluebool", FbDbType.Integer)
            cmd.Parameters.Add("@lastvalueint", FbDbType.Integer)
            ' lastvaluenumeric is bound as Double and lastvalueupdate as TimeStamp, so the values
            ' read below must convert to those types.
            cmd.Parameters.Add("@lastvaluenumeric", FbDbType.Double)
            cmd.Parameters.Add("@lastvaluetext", FbDbType.VarChar)
            cmd.Parameters.Add("@lastvalueupdate", FbDbType.TimeStamp)
            cmd.Parameters.Add("@history", FbDbType.Integer)
            cmd.Parameters.Add("@MaxHistoryCount", FbDbType.Integer)
            cmd.Parameters.Add("@FilterOUT", FbDbType.Integer)
            cmd.Parameters.Add("@onlyOnChange", FbDbType.Integer)
            cmd.Parameters.Add("@time2change", FbDbType.Integer)
            cmd.Parameters.Add("@onlyOnChangeLevel", FbDbType.Integer)
            cmd.Parameters.Add("@IgnoreValues", FbDbType.VarChar)
            cmd.Parameters.Add("@RouterTargetNetwork", FbDbType.VarChar)
            cmd.Parameters.Add("@Revisionssicher", FbDbType.Integer)
            cmd.Parameters.Add("@TimeperiodHistory", FbDbType.Integer)
            cmd.Parameters.Add("@VIEWERVARIABLE", FbDbType.Integer)
            cmd.Parameters.Add("@ID", FbDbType.BigInt)
            ' As in schreibeDataKonfigLoop, there is no per-item handler: one failing item aborts
            ' the rest of the list and the method returns 0.
            For Each dk In DKList
                If dk.ID = 0 Then
                    cmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,lastvaluebool,lastvalueint,lastvaluenumeric,lastvaluetext,lastvalueupdate,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@lastvaluebool,@lastvalueint,@lastvaluenumeric,@lastvaluetext,@lastvalueupdate,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE)"        'Create Record
                Else
                    ' sName is both set and used in the WHERE through the same parameter, so this
                    ' UPDATE never renames a row. An sName not yet in the table matches nothing
                    ' and falls through to the fallback insert.
                    cmd.CommandText = "UPDATE TDataKonfig SET bez=@bez,sName=@sName,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,lastvaluebool=@lastvaluebool,lastvalueint=@lastvalueint,lastvaluenumeric=@lastvaluenumeric,lastvaluetext=@lastvaluetext,lastvalueupdate=@lastvalueupdate,history=@history,MaxHistoryCount=@MaxHistoryCount,FilterOUT=@FilterOUT,onlyOnChange=@onlyOnChange,time2change=@time2change,onlyOnChangeLevel=@onlyOnChangeLevel,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE sName=@sName"        'Update Record
                End If

                cmd.Parameters("@bez").Value = dk.bez
                cmd.Parameters("@sName").Value = dk.sName
                cmd.Parameters("@Dezimalen").Value = dk.Dezimalen
                cmd.Parameters("@Einheit").Value = dk.Einheit
                cmd.Parameters("@valuetyp").Value = dk.valuetyp
                ' Last values are read with (True, 1), as in schreibeDKFurDKBaseTool.
                cmd.Parameters("@lastvaluebool").Value = dk.lastvaluebool(True, 1)
                cmd.Parameters("@lastvalueint").Value = dk.lastvalueint(True, 1)
                cmd.Parameters("@lastvaluenumeric").Value = dk.lastvaluenumeric(True, 1)
                cmd.Parameters("@lastvaluetext").Value = dk.lastvaluetext(True, 1)
                cmd.Parameters("@lastvalueupdate").Value = dk.lastvalueupdate(True, 1)
                cmd.Parameters("@history").Value = dk.history
                cmd.Parameters("@MaxHistoryCount").Value = dk.MaxHistoryCount
                cmd.Parameters("@FilterOUT").Value = dk.FilterOUT
                cmd.Parameters("@onlyOnChange").Value = dk.onlyOnChange
                cmd.Parameters("@time2change").Value = dk.time2change
                cmd.Parameters("@onlyOnChangeLevel").Value = dk.onlyOnChangeLevel
                cmd.Parameters("@IgnoreValues").Value = dk.IgnoreValuesString
                cmd.Parameters("@RouterTargetNetwork").Value = dk.TargetNetworksString
                cmd.Parameters("@Revisionssicher").Value = dk.Revisionssicher
                cmd.Parameters("@TimeperiodHistory").Value = dk.TimeperiodHistory
                cmd.Parameters("@VIEWERVARIABLE").Value = dk.ViewerVariable
                ' If two rows share the item's sName, the UPDATE changes both and returns 2, so no
                ' insert follows.
                If dk.ID <> 0 Then
                    If cmd.ExecuteNonQuery = 0 Then
                        ' @ID is only given a value here, right before the INSERT that references
                        ' it, because the UPDATE matches on sName and does not use it.
                        cmd.Parameters("@ID").Value = dk.ID
                        cmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,lastvaluebool,lastvalueint,lastvaluenumeric,lastvaluetext,lastvalueupdate,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE,ID) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@lastvaluebool,@lastvalueint,@lastvaluenumeric,@lastvaluetext,@lastvalueupdate,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE,@ID)"        'Create Record
                        cmd.ExecuteNonQuery()
                    End If
                Else
                    cmd.ExecuteNonQuery()
                End If


            Next
            ' Optional cache rebuild after all items. It is skipped when the loop threw, as in
            ' schreibeDataKonfigLoop.
            If LoadCache Then
                _newDataConfigCache = LoadDataKonfig()
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)

        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)

        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Stores one current value for the record named sName, writing it into the lastvalue column
    ''' that matches the record's valuetyp, with datum as lastvalueupdate. The type comes from
    ''' _newDataConfigCache, not from the database, so an sName missing from the cache is ignored
    ''' and nothing is written. The cache must be filled before the first call, e.g. by LoadCache in
    ''' the loop writers or by schreibeDataKonfigBySName. wert arrives as a string and is bound as a
    ''' string for every type.
    ''' </summary>
    Public Overrides Sub schreibeDataKonfigLastValueBySName(sName As String, wert As String, datum As Date)

        Dim cmd As New FbCommand
        Try
            ' The connection is opened before the cache lookup, so each early exit below releases
            ' it itself.
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            Dim dkitem As New clsDataKonfig
            ' TryGetValue replaces the freshly created dkitem with the cached instance when the
            ' key is found.
            If Not _newDataConfigCache.TryGetValue(sName, dkitem) Then
                dkitem = Nothing
                ' cmd is set to Nothing after release so that the Finally block's IsNot Nothing
                ' check skips a second ReleaseFBObjects call on the same objects.
                If Not PortingFromFramework.IsNothing(cmd) Then
                    ReleaseFBObjects(cmd.Connection, cmd, Nothing)
                    cmd = Nothing
                End If
                Exit Sub
            End If
            ' Each handled type selects a different target column. All three UPDATE texts bind
            ' @Value, @Date and @sName, so the parameter code after the Select serves every
            ' branch.
            Select Case dkitem.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    cmd.CommandText = "UPDATE TDataKonfig SET lastvaluebool=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Integer
                    cmd.CommandText = "UPDATE TDataKonfig SET lastvalueint=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    cmd.CommandText = "UPDATE TDataKonfig SET lastvaluenumeric=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Decimal commas become points before binding, e.g. "12,5" is passed as
                    ' "12.5".
                    wert = wert.Replace(",", ".")
                Case clsDataKonfig.DataKonfigTyp._String
                    cmd.CommandText = "UPDATE TDataKonfig SET lastvaluetext=@Value, lastvalueupdate=@Date where sName=@sName"
                    'ggf auf 4000 begrenzen, da Textobjekte größer als 4000 in der Datenbank als Blobs gespeichert werden!
                    If wert.Length > 4000 Then wert = wert.Substring(0, 4000)
                ' XAML values go to schreibeDataKonfigBlobLastValueBySName with the unchanged
                ' sName, wert and datum. This method's own command is released without having
                ' executed anything.
                Case clsDataKonfig.DataKonfigTyp._XAML
                    'blobs auslagern!
                    schreibeDataKonfigBlobLastValueBySName(sName, wert, datum)
                    If Not PortingFromFramework.IsNothing(cmd) Then
                        ReleaseFBObjects(cmd.Connection, cmd, Nothing)
                        cmd = Nothing
                    End If
                    Exit Sub
                ' Records of type _nix have no value column; the command is released and nothing
                ' is written.
                Case clsDataKonfig.DataKonfigTyp._nix
                    If Not PortingFromFramework.IsNothing(cmd) Then
                        ReleaseFBObjects(cmd.Connection, cmd, Nothing)
                        cmd = Nothing
                    End If
                    Exit Sub
            End Select

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@Value", wert)
            cmd.Parameters.AddWithValue("@Date", datum)
            cmd.Parameters.AddWithValue("@sName", sName)
            ' The UPDATE matches by sName only. If the row was removed after the cache was loaded,
            ' it affects zero rows and no insert follows.
            cmd.ExecuteNonQuery()
            dkitem = Nothing
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Only reached with a non-Nothing cmd on the normal path or after an exception. The
            ' early exits above have already released and cleared it.
            If cmd IsNot Nothing Then ReleaseFBObjects(cmd.Connection, cmd, Nothing)

        End Try
    End Sub

    ''' <summary>
    ''' Upserts one record by sName. First comes an UPDATE of type, units, limits, change ranges,
    ''' history and viewer settings. If no row matched, an INSERT of the same columns follows, with
    ''' no ID column supplied. After either path the whole cache is rebuilt with LoadDataKonfig, so
    ''' each call costs one full reload; a list written through schreibeDataKonfigLoopBySName with
    ''' LoadCache True reloads only once.
    ''' </summary>
    Public Overrides Sub schreibeDataKonfigBySName(DK As clsDataKonfig)
        Dim cmd As New FbCommand
        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            'Die folgenden Parameter werden nicht via sName geschrieben (aber nur bei Kategorie "data"): 
            'Unnötig, da schreibeDataKonfigLastValueBySName immer dann ausgelöst wird, wenn vom procesiMon Data-config -werte neu gesetzt werden
            ' LastValueBool, LastValueInt, LastValueNumeric, LastValueText, LastValueUpdate: 
            'WICHTIG: überschreibt alle bestehenden Einträge!

            ' onlyOnChange and time2change wird in der procesiMon immer auf true (=immer schreiben) gesetzt, dies soll sich nicht vererben!
            ' 07.08.2008 sName wegen Inkonsistenzen nicht mehr heimlich auf die letzten 63 Zeichen des Objektnamens setzen, sondern komplett schreiben 

            ' 11.12.2012 Bei Umbenennung ginge nur DataKonfig als sName-kriterium, nicht DataKonfigName!!
            cmd.CommandText = "UPDATE TDataKonfig SET bez=@bez,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,timePeriod=@timePeriod,history=@history," & _
                "MaxHistoryCount=@MaxHistoryCount,minValue=@minValue,maxValue=@maxValue,valueChangeRange=@valueChangeRange,valueChangeTimeRange=@valueChangeTimeRange,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE sName=@sName"        'Update Record
            ', time2change&onlychage siehe liste oben!

            ' Parameters
            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@bez", DK.bez)
            cmd.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
            cmd.Parameters.AddWithValue("@Einheit", DK.Einheit)
            cmd.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
            cmd.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
            cmd.Parameters.AddWithValue("@history", DK.history)
            cmd.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
            cmd.Parameters.AddWithValue("@minValue", DK.minValue)
            cmd.Parameters.AddWithValue("@maxValue", DK.maxValue)
            cmd.Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
            cmd.Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
            cmd.Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
            cmd.Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
            cmd.Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
            cmd.Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
            cmd.Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
            cmd.Parameters.AddWithValue("@sName", DK.sName)
            ' If several rows share this sName, all are updated and the count is above 0, so no
            ' insert happens.
            If cmd.ExecuteNonQuery = 0 Then
                ' Update failed, so it doesn't exist -> insert
                cmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,timePeriod,history,MaxHistoryCount,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@timePeriod,@history,@MaxHistoryCount,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE)"        'Create Record

                ' Parameters
                cmd.Parameters.Clear()

                ' The INSERT uses the same values as the UPDATE, plus sName as a column rather
                ' than a WHERE key.
                cmd.Parameters.AddWithValue("@bez", DK.bez)
                cmd.Parameters.AddWithValue("@sName", DK.sName)
                cmd.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                cmd.Parameters.AddWithValue("@Einheit", DK.Einheit)
                cmd.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
                cmd.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
                cmd.Parameters.AddWithValue("@history", DK.history)
                cmd.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
                cmd.Parameters.AddWithValue("@minValue", DK.minValue)
                cmd.Parameters.AddWithValue("@maxValue", DK.maxValue)
                cmd.Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
                cmd.Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
                cmd.Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
                cmd.Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
                cmd.Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
                cmd.Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
                cmd.Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
                cmd.ExecuteNonQuery()
            End If
            'Wegen Problemen bei kopieren von Konfigurationen (insb. wg. Änderung von letzen Werten!) DK-Cache neu aufbauen:
            _newDataConfigCache = LoadDataKonfig()

        Catch ex As Exception
            ' An exception in the update or insert skips the cache rebuild, so the cache keeps its
            ' state from before the call.
            LogError(ex, True, False)

        Finally
            ' Runs on every exit path, releasing the connection opened at the start of the method.
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)

        End Try
    End Sub
End Class
