' Writes configuration rows to the SQL Server table TDataKonfig, keyed by sName, as an upsert:
' each write first runs an UPDATE and runs an INSERT only when no row matched.
' schreibeDataKonfigBySName writes only the configuration columns and then rebuilds
' _newDataConfigCache, while the WithoutReload variants leave that cache alone. The single and
' list WithLastValue entry points open one configuration connection and pass every entry to a
' private worker on that connection. The worker upserts the configuration and last-value columns
' and then calls a second private method that rewrites the last value in the column for the
' entry's value type. The returned IDs come from OUTPUT Inserted.ID, so they are nonzero only for
' newly inserted rows.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports PelnoVia

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase


    ''' <summary>
    ''' Upserts one entry without the filter columns (FilterOUT, onlyOnChange, time2change,
    ''' onlyOnChangeLevel) or the last-value columns, in both the UPDATE and the INSERT. A new row
    ''' therefore gets whatever the table supplies for those columns. After a successful write the
    ''' full configuration is reloaded into _newDataConfigCache.
    ''' </summary>
    Public Overrides Sub schreibeDataKonfigBySName(DK As clsDataKonfig)
        Dim conn As SqlConnection
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing

        Try

            ' Nothing in this method opens the connection, so GetNewSqlConnection must return it
            ' already open before ExecuteNonQuery can run.
            conn = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.Connection = conn
            ' The UPDATE matches on sName only. If several rows share the same sName, all of them
            ' are changed, the affected count is above zero, and no INSERT follows.
            cmd.CommandText = "UPDATE TDataKonfig SET bez=@bez,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,timePeriod=@timePeriod,history=@history,MaxHistoryCount=@MaxHistoryCount,minValue=@minValue,maxValue=@maxValue,valueChangeRange=@valueChangeRange,valueChangeTimeRange=@valueChangeTimeRange,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE sName=@sName"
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
            ' ExecuteNonQuery returns the number of rows affected. A count of 0 means no row has
            ' this sName yet, so the same command is reused for the INSERT.
            If cmd.ExecuteNonQuery = 0 Then

                cmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,timePeriod,history,MaxHistoryCount,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) " &
                    "VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@timePeriod,@history,@MaxHistoryCount,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE)"
                ' The parameter list is cleared and rebuilt for the INSERT so that each name is
                ' added only once. It holds the same values as the UPDATE, with @sName now used as
                ' a column value rather than as the filter.
                cmd.Parameters.Clear()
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
            ' This runs after either the UPDATE or the INSERT path, and only if neither threw. The
            ' whole cache is replaced with a fresh LoadDataKonfig result, which is the reload the
            ' WithoutReload variants skip.
            _newDataConfigCache = LoadDataKonfig()

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ' The connection is released through cmd.Connection. If GetNewSqlConnection threw,
            ' cmd.Connection was never assigned and is Nothing here.
            ReleaseSQLObjects(cmd.Connection, cmd, dr)
        End Try

    End Sub

    ''' <summary>
    ''' Wraps the shared worker for one entry on a fresh configuration connection. It returns the
    ''' new ID when a row was inserted and 0 when an existing row was updated.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigBySNameWithoutReloadWithLastValue(DK As clsDataKonfig) As Long
        Dim retValue As Long = 0
        Dim conn As SqlConnection = Nothing

        Try
            conn = GetNewSqlConnection(DBConnectionType.ConfigConnection)



            ' Returning from inside Try still runs the Finally block, so the connection is
            ' released after the worker has finished with it.
            Return schreibeDataKonfigBySNameWithoutReloadWithLastValueWithExistingConnection(conn, DK)

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ReleaseSQLObjects(conn, Nothing, Nothing)
        End Try
        ' Reached only when the Try block did not return, meaning the connection could not be
        ' obtained or an exception escaped, so the value is 0.
        Return retValue
    End Function

    ''' <summary>
    ''' Writes a list of entries over one shared connection instead of opening a connection per
    ''' entry. The result maps each entry to its ID, which is 0 for updated rows.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigsBySNameWithoutReloadWithLastValue(DKs As List(Of clsDataKonfig)) As Dictionary(Of clsDataKonfig, Long)
        ' The dictionary is created before Try, so the caller gets a dictionary even when the
        ' connection cannot be obtained or the list is Nothing (For Each over Nothing throws and
        ' is caught).
        Dim retValue As New Dictionary(Of clsDataKonfig, Long)
        Dim conn As SqlConnection = Nothing

        Try
            conn = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            ' The worker catches its own exceptions and returns 0, so a database error on one
            ' entry does not stop the loop. If the same key appears twice, Dictionary.Add throws
            ' on the second occurrence, which ends the loop and leaves the entries after it
            ' unwritten.
            For Each dk In DKs
                Dim ID = schreibeDataKonfigBySNameWithoutReloadWithLastValueWithExistingConnection(conn, dk)
                retValue.Add(dk, ID)
            Next

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ' Released only after every entry has been processed, because the worker deliberately
            ' leaves the connection open.
            ReleaseSQLObjects(conn, Nothing, Nothing)
        End Try

        Return retValue
    End Function

    ''' <summary>
    ''' Upserts one entry on a connection owned by the caller, including the filter and last-value
    ''' columns, then rewrites the typed last value. The Finally block releases only the command, so
    ''' the connection stays usable for the next entry in a batch.
    ''' </summary>
    Private Function schreibeDataKonfigBySNameWithoutReloadWithLastValueWithExistingConnection(conn As SqlConnection, DK As clsDataKonfig) As Long
        Dim retValue As Long = 0
        Dim cmd As New SqlCommand


        Try
            cmd.Connection = conn
            ' Unlike schreibeDataKonfigBySName, this UPDATE also overwrites the filter settings
            ' and all last-value columns with the values held in DK.
            cmd.CommandText = "UPDATE TDataKonfig SET bez=@bez,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,timePeriod=@timePeriod,history=@history,MaxHistoryCount=@MaxHistoryCount,FilterOUT=@FilterOUT,onlyOnChange=@onlyOnChange,time2change=@time2change,onlyOnChangeLevel=@onlyOnChangeLevel,lastvaluebool=@lastvaluebool,lastvalueint=@lastvalueint,lastvaluenumeric=@lastvaluenumeric,lastvaluetext=@lastvaluetext,lastvalueupdate=@lastvalueupdate,minValue=@minValue,maxValue=@maxValue,valueChangeRange=@valueChangeRange,valueChangeTimeRange=@valueChangeTimeRange,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@bez", DK.bez)
            cmd.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
            cmd.Parameters.AddWithValue("@Einheit", DK.Einheit)
            cmd.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
            cmd.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
            cmd.Parameters.AddWithValue("@history", DK.history)
            cmd.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
            cmd.Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
            cmd.Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
            cmd.Parameters.AddWithValue("@time2change", DK.time2change)
            cmd.Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
            cmd.Parameters.AddWithValue("@lastvaluebool", DK.lastvaluebool)
            cmd.Parameters.AddWithValue("@lastvalueint", DK.lastvalueint)
            cmd.Parameters.AddWithValue("@lastvaluenumeric", DK.lastvaluenumeric)
            cmd.Parameters.AddWithValue("@lastvaluetext", DK.lastvaluetext)
            cmd.Parameters.AddWithValue("@lastvalueupdate", DK.lastvalueupdate)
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
            ' Whichever path runs, the worker then calls
            ' schreibeDataKonfigLastValueWithExistingConnection on the same connection. That call
            ' writes the typed last value and lastvalueupdate again, or hands XAML text to the
            ' blob writer.
            If cmd.ExecuteNonQuery = 0 Then



                ' OUTPUT Inserted.ID returns the identity of the new row as a one-row result set,
                ' which lets ExecuteScalar read it in the same round trip.
                cmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,timePeriod,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,lastvaluebool,lastvalueint,lastvaluenumeric,lastvaluetext,lastvalueupdate,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) " &
                    "OUTPUT Inserted.ID VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@timePeriod,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@lastvaluebool,@lastvalueint,@lastvaluenumeric,@lastvaluetext,@lastvalueupdate,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@bez", DK.bez)
                cmd.Parameters.AddWithValue("@sName", DK.sName)
                cmd.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                cmd.Parameters.AddWithValue("@Einheit", DK.Einheit)
                cmd.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
                cmd.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
                cmd.Parameters.AddWithValue("@history", DK.history)
                cmd.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
                cmd.Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
                cmd.Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
                cmd.Parameters.AddWithValue("@time2change", DK.time2change)
                cmd.Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
                cmd.Parameters.AddWithValue("@lastvaluebool", DK.lastvaluebool)
                cmd.Parameters.AddWithValue("@lastvalueint", DK.lastvalueint)
                cmd.Parameters.AddWithValue("@lastvaluenumeric", DK.lastvaluenumeric)
                cmd.Parameters.AddWithValue("@lastvaluetext", DK.lastvaluetext)
                cmd.Parameters.AddWithValue("@lastvalueupdate", DK.lastvalueupdate)
                cmd.Parameters.AddWithValue("@minValue", DK.minValue)
                cmd.Parameters.AddWithValue("@maxValue", DK.maxValue)
                cmd.Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
                cmd.Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
                cmd.Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
                cmd.Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
                cmd.Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
                cmd.Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
                cmd.Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)

                ' Example: for an sName that is not yet in the table, the UPDATE affects 0 rows,
                ' the INSERT outputs the new ID, and that ID is returned. For an existing sName,
                ' retValue stays 0.
                retValue = Convert.ToInt64(cmd.ExecuteScalar())

            End If

            'schreibe neuen History-Wert
            schreibeDataKonfigLastValueWithExistingConnection(conn, DK)

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ReleaseSQLObjects(Nothing, cmd, Nothing)
        End Try

        Return retValue
    End Function

    ''' <summary>
    ''' Writes only the last-value column that matches dk.valuetyp, together with lastvalueupdate,
    ''' on the caller's connection. The _XAML type is passed to the blob writer, and the _nix type
    ''' and any unknown type write nothing.
    ''' </summary>
    Private Sub schreibeDataKonfigLastValueWithExistingConnection(conn As SqlConnection, dk As clsDataKonfig)
        Dim cmd As New SqlCommand


        Try

            Dim sValueName = dk.sName
            Dim dDate = dk.lastvalueupdate

            cmd.Connection = conn
            cmd.Parameters.Clear()
            ' @Date and @sName are added once before the branch because every UPDATE below uses
            ' both. Each branch then adds only its own @Value.
            cmd.Parameters.AddWithValue("@Date", dDate)
            cmd.Parameters.AddWithValue("@sName", sValueName)

            ' A Select Case on valuetyp chooses the target column, so exactly one of
            ' lastvaluebool, lastvalueint, lastvaluenumeric or lastvaluetext is written for a
            ' given entry.
            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    cmd.CommandText = "UPDATE TDataKonfig SET lastvaluebool=@Value, lastvalueupdate=@Date where sName=@sName"
                    cmd.Parameters.AddWithValue("@Value", dk.lastvaluebool)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    cmd.CommandText = "UPDATE TDataKonfig SET lastvalueint=@Value, lastvalueupdate=@Date where sName=@sName"
                    cmd.Parameters.AddWithValue("@Value", dk.lastvalueint)
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    cmd.CommandText = "UPDATE TDataKonfig SET lastvaluenumeric=@Value, lastvalueupdate=@Date where sName=@sName"
                    cmd.Parameters.AddWithValue("@Value", dk.lastvaluenumeric)
                Case clsDataKonfig.DataKonfigTyp._String
                    cmd.CommandText = "UPDATE TDataKonfig SET lastvaluetext=@Value, lastvalueupdate=@Date where sName=@sName"
                    Dim s As String = dk.lastvaluetext
                    ' The text is cut to its first 4000 characters, so a 5000-character value is
                    ' stored as characters 0 through 3999. If lastvaluetext is Nothing, s.Length
                    ' throws, the catch logs the error, and nothing is written.
                    If s.Length > 4000 Then s = s.Substring(0, 4000)
                    cmd.Parameters.AddWithValue("@Value", s)
                Case clsDataKonfig.DataKonfigTyp._XAML
                    ' XAML text goes through the blob writer with the same name and date. Exit Sub
                    ' skips ExecuteNonQuery below, and Finally still releases the unused command.
                    schreibeDataKonfigBlobLastValueBySNameWithExistingConnection(conn, sValueName, dk.lastvaluetext, dDate)
                    Exit Sub
                Case clsDataKonfig.DataKonfigTyp._nix
                    ' These types have no last-value column to write, so the method leaves before
                    ' executing a command that has no CommandText.
                    Exit Sub
                Case Else
                    Exit Sub
            End Select

            ' Reached only for the bool, integer, numeric and string branches, each of which has
            ' set both CommandText and @Value.
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ' Nothing is passed for the connection because the caller owns it and may still be
            ' using it.
            ReleaseSQLObjects(Nothing, cmd, Nothing)
        End Try


    End Sub
    ''' <summary>
    ''' Writes the last value only when the row is new. The UPDATE leaves lastvaluebool through
    ''' lastvalueupdate untouched, so an existing row keeps its stored last value, while the INSERT
    ''' seeds a new row from DK. No typed last-value rewrite follows either path.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigBySNameWithoutReloadWithLastValueOnlyOnInsert(DK As clsDataKonfig) As Long
        Dim retValue As Long = 0
        Dim cmd As New SqlCommand

        Try

            ' The connection is held only by cmd.Connection, and Finally releases it through that
            ' same property.
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            ' This UPDATE sets the filter columns but not the last-value columns. That difference
            ' from the worker's UPDATE is what makes the last value insert-only.
            cmd.CommandText = "UPDATE TDataKonfig SET bez=@bez,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,timePeriod=@timePeriod,history=@history,MaxHistoryCount=@MaxHistoryCount,FilterOUT=@FilterOUT,onlyOnChange=@onlyOnChange,time2change=@time2change,onlyOnChangeLevel=@onlyOnChangeLevel,minValue=@minValue,maxValue=@maxValue,valueChangeRange=@valueChangeRange,valueChangeTimeRange=@valueChangeTimeRange,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@bez", DK.bez)
            cmd.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
            cmd.Parameters.AddWithValue("@Einheit", DK.Einheit)
            cmd.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
            cmd.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
            cmd.Parameters.AddWithValue("@history", DK.history)
            cmd.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
            cmd.Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
            cmd.Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
            cmd.Parameters.AddWithValue("@time2change", DK.time2change)
            cmd.Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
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
            ' A count of 0 means the sName is unknown, so the INSERT with last values and OUTPUT
            ' Inserted.ID runs instead.
            If cmd.ExecuteNonQuery = 0 Then



                cmd.CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,timePeriod,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,lastvaluebool,lastvalueint,lastvaluenumeric,lastvaluetext,lastvalueupdate,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) " &
                    "OUTPUT Inserted.ID VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@timePeriod,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@lastvaluebool,@lastvalueint,@lastvaluenumeric,@lastvaluetext,@lastvalueupdate,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@bez", DK.bez)
                cmd.Parameters.AddWithValue("@sName", DK.sName)
                cmd.Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                cmd.Parameters.AddWithValue("@Einheit", DK.Einheit)
                cmd.Parameters.AddWithValue("@valuetyp", DK.valuetyp)
                cmd.Parameters.AddWithValue("@timePeriod", DK.timePeriod)
                cmd.Parameters.AddWithValue("@history", DK.history)
                cmd.Parameters.AddWithValue("@MaxHistoryCount", DK.MaxHistoryCount)
                cmd.Parameters.AddWithValue("@FilterOUT", DK.FilterOUT)
                cmd.Parameters.AddWithValue("@onlyOnChange", DK.onlyOnChange)
                cmd.Parameters.AddWithValue("@time2change", DK.time2change)
                cmd.Parameters.AddWithValue("@onlyOnChangeLevel", DK.onlyOnChangeLevel)
                cmd.Parameters.AddWithValue("@lastvaluebool", DK.lastvaluebool)
                cmd.Parameters.AddWithValue("@lastvalueint", DK.lastvalueint)
                cmd.Parameters.AddWithValue("@lastvaluenumeric", DK.lastvaluenumeric)
                cmd.Parameters.AddWithValue("@lastvaluetext", DK.lastvaluetext)
                cmd.Parameters.AddWithValue("@lastvalueupdate", DK.lastvalueupdate)
                cmd.Parameters.AddWithValue("@minValue", DK.minValue)
                cmd.Parameters.AddWithValue("@maxValue", DK.maxValue)
                cmd.Parameters.AddWithValue("@valueChangeRange", DK.valueChangeRange)
                cmd.Parameters.AddWithValue("@valueChangeTimeRange", DK.valueChangeTimeRange)
                cmd.Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
                cmd.Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
                cmd.Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
                cmd.Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
                cmd.Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)

                ' ExecuteScalar reads the single ID produced by OUTPUT Inserted.ID and converts it
                ' to Long.
                retValue = Convert.ToInt64(cmd.ExecuteScalar())

            End If

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try

        ' The value is 0 when an existing row was updated, or when an exception was caught before
        ' the INSERT finished.
        Return retValue
    End Function

End Class
