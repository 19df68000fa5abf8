' Stores and loads data configuration records (TDataKonfig), their last values (TDataKonfigBlob)
' and export definitions (TExport) on SQL Server through parameterized SqlClient commands. Most
' methods open their own config connection with GetNewSqlConnection, catch exceptions, pass them
' to LogError, return a default value, and hand connection, command and reader to
' ReleaseSQLObjects in a Finally block. Writes follow an update-then-insert pattern keyed on
' sName: an UPDATE that affects zero rows leads to an INSERT, which returns the new ID through
' OUTPUT Inserted.ID. Reads map each row with DataKonfigFromReader. LoadDataKonfig then calls
' LoadBlobValues to attach last values to the loaded dictionary, and DKChange writes a single
' property both to the table and to the in-memory object.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports System.Reflection
Imports FirebirdSql.Data.FirebirdClient
Imports SIMON.SiMonGlobals
Imports PelnoVia

''' <summary>
''' Klasse mit SqlClient-Befehlen zur Verwaltung einer SQL Server Datenbank
''' </summary>
Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

#Region "TDataKonfig"
    ''' <summary>
    ''' Einfügen unter Nutzung des Vergleich-Namens angepasst auf Kurz-Konfigs
    ''' </summary>
    ''' <param name="DK"></param>
    ''' <returns></returns>
    Public Overrides Function schreibeDataKonfigBySNameWithoutReload(DK As clsDataKonfig) As Long
        ' Returns the ID of a newly inserted row. It returns 0 when an existing row with the same
        ' sName was updated or when an error was logged, so callers cannot get the ID of an
        ' updated record from this result.
        Dim returnValue As Long = 0

        ' The command is created outside the Try so the Finally block can always reach it and its
        ' connection.
        Dim objCommand As New SqlClient.SqlCommand

        Try
            objCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            With objCommand
                ' sName is only the match key here and is not among the updated columns, so a
                ' record cannot be renamed through this method; an sName that does not exist yet
                ' takes the insert path.
                .CommandText = "UPDATE TDataKonfig SET bez=@bez,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp,timePeriod=@timePeriod,history=@history,MaxHistoryCount=@MaxHistoryCount,FilterOUT=@FilterOUT,onlyOnChange=@onlyOnChange,time2change=@time2change,onlyOnChangeLevel=@onlyOnChangeLevel,minValue=@minValue,maxValue=@maxValue,valueChangeRange=@valueChangeRange,valueChangeTimeRange=@valueChangeTimeRange,IgnoreValues=@IgnoreValues,RouterTargetNetwork=@RouterTargetNetwork,Revisionssicher=@Revisionssicher,TimeperiodHistory=@TimeperiodHistory,VIEWERVARIABLE=@VIEWERVARIABLE WHERE sName=@sName"

                .Parameters.Clear()
                .Parameters.AddWithValue("@bez", DK.bez)
                .Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                .Parameters.AddWithValue("@Einheit", DK.Einheit)
                .Parameters.AddWithValue("@valuetyp", DK.valuetyp)
                .Parameters.AddWithValue("@timePeriod", DK.timePeriod)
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
                ' These two columns take the string properties of DK, so any change to how those
                ' strings are built changes what is stored.
                .Parameters.AddWithValue("@IgnoreValues", DK.IgnoreValuesString)
                .Parameters.AddWithValue("@RouterTargetNetwork", DK.TargetNetworksString)
                .Parameters.AddWithValue("@Revisionssicher", DK.Revisionssicher)
                .Parameters.AddWithValue("@TimeperiodHistory", DK.TimeperiodHistory)
                .Parameters.AddWithValue("@VIEWERVARIABLE", DK.ViewerVariable)
                .Parameters.AddWithValue("@sName", DK.sName)

                ' Zero affected rows means no record with this sName exists, so the same command
                ' object is reused for an INSERT; the parameter list is rebuilt to match the
                ' INSERT's placeholders.
                If .ExecuteNonQuery = 0 Then
                    .CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,timePeriod,history,MaxHistoryCount,FilterOUT,onlyOnChange,time2change,onlyOnChangeLevel,minValue,maxValue,valueChangeRange,valueChangeTimeRange,IgnoreValues,RouterTargetNetwork,Revisionssicher,TimeperiodHistory,VIEWERVARIABLE) OUTPUT Inserted.ID VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,@timePeriod,@history,@MaxHistoryCount,@FilterOUT,@onlyOnChange,@time2change,@onlyOnChangeLevel,@minValue,@maxValue,@valueChangeRange,@valueChangeTimeRange,@IgnoreValues,@RouterTargetNetwork,@Revisionssicher,@TimeperiodHistory,@VIEWERVARIABLE)"

                    .Parameters.Clear()
                    .Parameters.AddWithValue("@bez", DK.bez)
                    .Parameters.AddWithValue("@sName", DK.sName)
                    .Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                    .Parameters.AddWithValue("@Einheit", DK.Einheit)
                    .Parameters.AddWithValue("@valuetyp", DK.valuetyp)
                    .Parameters.AddWithValue("@timePeriod", DK.timePeriod)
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
                    ' OUTPUT Inserted.ID makes the INSERT return the new identity as a one-row
                    ' result, which ExecuteScalar reads and CLng turns into the return value.
                    returnValue = CLng(.ExecuteScalar)
                End If
            End With
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Runs on success and on error, so the connection opened above is handed back even
            ' when the SQL failed.
            ReleaseSQLObjects(objCommand.Connection, objCommand, Nothing)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' On update, only bez, Dezimalen, Einheit and valuetyp are changed, so the history and filter
    ''' settings of an existing record stay as they are. Like the full version, it returns the new
    ''' ID only when a row is inserted, and 0 otherwise.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigBySNameWithoutReloadForWeatherDataK(DK As clsDataKonfig) As Long
        Dim returnValue As Long = 0

        Dim objCommand As New SqlClient.SqlCommand

        Try
            objCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            With objCommand
                .CommandText = "UPDATE TDataKonfig SET bez=@bez,Dezimalen=@Dezimalen,Einheit=@Einheit,valuetyp=@valuetyp WHERE sName=@sName"

                .Parameters.Clear()
                .Parameters.AddWithValue("@bez", DK.bez)
                .Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                .Parameters.AddWithValue("@Einheit", DK.Einheit)
                .Parameters.AddWithValue("@valuetyp", DK.valuetyp)
                .Parameters.AddWithValue("@sName", DK.sName)

                If .ExecuteNonQuery = 0 Then
                    ' New records get timePeriod=0, history=1 and FilterOUT=1 from the SQL text,
                    ' not from DK, so DK's own values for these fields are not used here.
                    .CommandText = "INSERT INTO TDataKonfig (bez,sName,Dezimalen,Einheit,valuetyp,timePeriod,history,FilterOUT) OUTPUT Inserted.ID VALUES (@bez,@sName,@Dezimalen,@Einheit,@valuetyp,0,1,1)"

                    .Parameters.Clear()
                    .Parameters.AddWithValue("@bez", DK.bez)
                    .Parameters.AddWithValue("@sName", DK.sName)
                    .Parameters.AddWithValue("@Dezimalen", DK.Dezimalen)
                    .Parameters.AddWithValue("@Einheit", DK.Einheit)
                    .Parameters.AddWithValue("@valuetyp", DK.valuetyp)

                    returnValue = CLng(.ExecuteScalar)
                End If
            End With
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(objCommand.Connection, objCommand, Nothing)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Ermittelt die ID einer Datenkonfiguration Anhand des Namens
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <returns></returns>
    Public Overrides Function getIDbySName(sName As String) As Integer
        ' -1 remains only when an exception occurs before the assignment. When no row matches,
        ' ExecuteScalar yields Nothing and CInt(Nothing) gives 0, so callers see 0 for an unknown
        ' sName.
        Dim returnValue As Integer = -1

        Dim objCommand As New SqlClient.SqlCommand

        Try
            objCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            With objCommand
                .CommandText = "SELECT ID FROM TDataKonfig WHERE sName=@sName"

                .Parameters.Clear()
                .Parameters.AddWithValue("@sName", sName)

                returnValue = CInt(.ExecuteScalar)
            End With
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(objCommand.Connection, objCommand, Nothing)
        End Try

        'Ausgabe Rückgabewert
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns True once the DELETE has run, whether or not a row matched sName, and False only
    ''' when an exception was logged. The Finally block still releases the command after the Return
    ''' inside the Try.
    ''' </summary>
    Public Overrides Function DeleteDataKonfig(sName As String) As Boolean
        Dim objCommand As New SqlClient.SqlCommand

        Try
            objCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            With objCommand
                .CommandText = "DELETE FROM TDATAKONFIG WHERE sName=@sName"

                .Parameters.Clear()
                .Parameters.AddWithValue("@sName", sName)

                Call .ExecuteNonQuery()
                Return True
            End With
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(objCommand.Connection, objCommand, Nothing)
        End Try

        Return False
    End Function

    Public Overrides Function LoadDataKonfigByID(ID As Long) As clsDataKonfig
        ' The default is a freshly constructed clsDataKonfig, so an unknown ID or a logged error
        ' yields an empty object rather than Nothing.
        Dim returnValue As New clsDataKonfig


        Dim objCommand As New SqlClient.SqlCommand
        ' Declared as Nothing outside the Try so the Finally block can pass it even when
        ' ExecuteReader was never reached.
        Dim objRead As SqlClient.SqlDataReader = Nothing

        Try
            objCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            With objCommand
                .CommandText = "Select * FROM TDataKonfig WHERE ID=@ID ORDER BY bez"

                .Parameters.Clear()
                .Parameters.AddWithValue("@ID", ID)

                objRead = .ExecuteReader

                Dim DKx As New clsDataKonfig
                ' Each row read replaces returnValue, so if several rows come back the last one
                ' wins; for a single matching ID the loop runs once.
                While objRead.Read
                    DKx = New clsDataKonfig
                    DataKonfigFromReader(DKx, objRead)
                    returnValue = DKx
                End While
            End With
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(objCommand.Connection, objCommand, objRead)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Builds a WHERE clause of OR-ed sName comparisons from DKColl; with WCFWithDate, the last
    ''' entry may instead be a lower limit on lastvalueupdate. An empty DKColl adds no WHERE clause,
    ''' so every record is returned.
    ''' </summary>
    Public Overrides Function LoadDataKonfigsByDataKonfigs(DKColl As ObservableCollection(Of String), Optional WCFWithDate As Boolean = False) As ObservableCollection(Of clsDataKonfig)
        Dim returnValue As New ObservableCollection(Of clsDataKonfig)

        Dim objCommand As New SqlClient.SqlCommand
        Dim objRead As SqlClient.SqlDataReader = Nothing

        Try
            objCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            With objCommand
                .CommandText = "Select * FROM TDataKonfig"

                .Parameters.Clear()
                Dim zusatz As String = ""
                Dim found As Boolean = False
                If DKColl.Count > 0 Then
                    Dim useklammer As Boolean = False
                    Dim paramIndex As Integer = 0
                    For Each objDK In DKColl
                        ' Each entry becomes its own parameter @p0, @p1 and so on, so only
                        ' parameter names are concatenated into the SQL text, never the values.
                        Dim paramName As String = "@p" & paramIndex.ToString
                        paramIndex += 1
                        .Parameters.AddWithValue(paramName, objDK)
                        'URSPRUNG sollte immer am Ende dran sein.. es ist also der letzte eintrag und type=String.. wenn jedoch kein eintrag vorhanden ist.. so kann es auch ein reguläres objDK sein!
                        If WCFWithDate Then
                            ' Only the final entry is tested as a date. IndexOf returns the first
                            ' match, so if the final value also occurs earlier in the list,
                            ' neither occurrence counts as last and both are compared as sName.
                            If DKColl.IndexOf(objDK) = DKColl.Count - 1 Then
                                Dim dt As DateTime 'Parse da.. was immer es ist!?!
                                ' Example: entries "A" and a parseable date give " WHERE
                                ' (sname=@p0" on the first pass, then ") AND
                                ' lastvalueupdate>=@p1", ending as " WHERE (sname=@p0) AND
                                ' lastvalueupdate>=@p1"; a date alone gives " WHERE
                                ' lastvalueupdate>=@p0".
                                If Date.TryParse(objDK, dt) Then
                                    If zusatz = "" Then
                                        zusatz = " WHERE lastvalueupdate>=" & paramName
                                    Else
                                        zusatz &= ") AND lastvalueupdate>=" & paramName
                                        ' The bracket was closed in the text just appended, so the
                                        ' final ")" must not be added again.
                                        useklammer = False
                                    End If
                                Else
                                    If zusatz = "" Then
                                        zusatz = " WHERE (sname=" & paramName
                                        useklammer = True
                                    Else
                                        zusatz &= " OR sname=" & paramName
                                    End If
                                End If
                            Else
                                ' Non-final entries in the date mode open a bracket, so that a
                                ' trailing date condition applies to the whole OR group and not
                                ' just to the last comparison.
                                If zusatz = "" Then
                                    zusatz = " WHERE (sname=" & paramName
                                    useklammer = True
                                Else
                                    zusatz &= " OR sname=" & paramName
                                End If
                            End If
                        Else
                            ' Without WCFWithDate no bracket is used: "A" and "B" give " WHERE
                            ' sname=@p0 OR sname=@p1".
                            If zusatz = "" Then
                                zusatz = " WHERE sname=" & paramName
                                useklammer = False
                            Else
                                zusatz &= " OR sname=" & paramName
                                useklammer = False
                            End If
                        End If
                    Next
                    ' Closes the OR group when the date mode ended on a non-date entry; for
                    ' example, "A" and "B" give " WHERE (sname=@p0 OR sname=@p1)".
                    If useklammer Then
                        zusatz &= ")"
                    End If
                End If

                ' The ordering by bez is appended after the optional WHERE clause in every
                ' variant.
                .CommandText &= zusatz & " ORDER BY bez"

                objRead = .ExecuteReader

                Dim DKx As New clsDataKonfig
                While objRead.Read
                    DKx = New clsDataKonfig
                    DataKonfigFromReader(DKx, objRead)
                    ' Results go into a plain collection in bez order, so any duplicate sName rows
                    ' in the table all appear in the result.
                    returnValue.Add(DKx)
                End While
            End With
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(objCommand.Connection, objCommand, objRead)
        End Try


        'Provide results
        Return returnValue
    End Function


    Public Overrides Function LoadDataKonfigBySName(sName As String) As clsDataKonfig
        ' As with LoadDataKonfigByID, an unknown sName or a logged error returns an empty
        ' clsDataKonfig. If several rows share the sName, the last one in bez order is returned.
        Dim returnValue As New clsDataKonfig

        Dim objCommand As New SqlClient.SqlCommand
        Dim objRead As SqlClient.SqlDataReader = Nothing

        Try
            objCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            With objCommand
                .CommandText = "SELECT * FROM TDataKonfig WHERE sName=@sName ORDER BY bez"

                .Parameters.Clear()
                .Parameters.AddWithValue("@sName", sName)

                objRead = .ExecuteReader

                Dim dkLocal As clsDataKonfig = Nothing
                While objRead.Read
                    dkLocal = New clsDataKonfig
                    DataKonfigFromReader(dkLocal, objRead)
                    returnValue = dkLocal
                End While
            End With
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(objCommand.Connection, objCommand, objRead)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Loads all records into a concurrent dictionary keyed by sName, then fills in their last
    ''' values from TDataKonfigBlob.
    ''' </summary>
    Public Overrides Function LoadDataKonfig() As Concurrent.ConcurrentDictionary(Of String, clsDataKonfig)
        Dim returnValue As New Concurrent.ConcurrentDictionary(Of String, clsDataKonfig)

        Dim objCommand As New SqlClient.SqlCommand
        Dim objRead As SqlClient.SqlDataReader = Nothing
        Try
            objCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            With objCommand
                .CommandText = "Select * FROM TDataKonfig ORDER BY Bez"
                .Parameters.Clear()
                objRead = .ExecuteReader
                If Not IsNothing(objRead) Then
                    Dim DKx As New clsDataKonfig
                    While objRead.Read
                        DKx = New clsDataKonfig
                        DataKonfigFromReader(DKx, objRead)
                        ' Records with a null or empty sName are skipped because they cannot serve
                        ' as keys. For a duplicate sName, TryAdd keeps the first record in bez
                        ' order and drops the later ones without an error.
                        If Not (IsNothing(DKx.sName) OrElse DKx.sName = "") Then returnValue.TryAdd(DKx.sName, DKx)
                    End While
                    ' Must run after all rows are in the dictionary, because LoadBlobValues
                    ' matches blob rows only against keys that already exist.
                    LoadBlobValues(returnValue)
                End If
            End With
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(objCommand.Connection, objCommand, objRead)
        End Try

        'Ausgabe Rückgabewert
        Return returnValue
    End Function

    ''' <summary>
    ''' Stores a last value in two tables: the timestamp goes to TDataKonfig.lastvalueupdate and the
    ''' value text to TDataKonfigBlob, which is updated or, when no row exists yet for sName,
    ''' inserted.
    ''' </summary>
    Public Overrides Sub schreibeDataKonfigBlobLastValueBySName(sName As String, wert As String, datum As DateTime)
        Dim objCommand As New SqlClient.SqlCommand

        Try
            objCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            ' All three parameters are bound once and shared by the statements below; each
            ' statement uses only the placeholders it names.
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("@Value", wert)
            objCommand.Parameters.AddWithValue("@Date", datum)
            objCommand.Parameters.AddWithValue("@sName", sName)

            objCommand.CommandText = "UPDATE TDataKonfig SET lastvalueupdate=@Date where sName=@sName"
            ' The statements are not grouped in a transaction, so this timestamp update is kept
            ' even if the blob write after it fails.
            objCommand.ExecuteNonQuery()

            objCommand.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@Value where sName=@sName"
            If objCommand.ExecuteNonQuery() = 0 Then
                objCommand.CommandText = "INSERT INTO TDataKonfigBlob (sName, lastvalue) VALUES (@sName,@Value)"
                objCommand.ExecuteNonQuery()
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(objCommand.Connection, objCommand, Nothing)
        End Try


    End Sub

    ''' <summary>
    ''' Same two-table write as schreibeDataKonfigBlobLastValueBySName, but on a connection supplied
    ''' by the caller, which must already be open for ExecuteNonQuery to succeed.
    ''' </summary>
    Private Sub schreibeDataKonfigBlobLastValueBySNameWithExistingConnection(conn As SqlClient.SqlConnection, sName As String, wert As String, datum As DateTime)
        Dim objCommand As New SqlClient.SqlCommand

        Try
            objCommand.Connection = conn

            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("@Value", wert)
            objCommand.Parameters.AddWithValue("@Date", datum)
            objCommand.Parameters.AddWithValue("@sName", sName)

            objCommand.CommandText = "UPDATE TDataKonfig SET lastvalueupdate=@Date where sName=@sName"
            objCommand.ExecuteNonQuery()

            objCommand.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@Value where sName=@sName"
            If objCommand.ExecuteNonQuery() = 0 Then
                objCommand.CommandText = "INSERT INTO TDataKonfigBlob (sName, lastvalue) VALUES (@sName,@Value)"
                objCommand.ExecuteNonQuery()
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' The caller's connection is not passed here; it belongs to the caller, and only this
            ' method's command is released.
            ReleaseSQLObjects(Nothing, objCommand, Nothing)
        End Try


    End Sub

    ''' <summary>
    ''' Copies the lastvalue text from each TDataKonfigBlob row into lastvaluetext of the cached
    ''' record with the same sName; blob rows with no matching key in CachedDKs are ignored. The
    ''' dictionary is changed in place and the same instance is returned.
    ''' </summary>
    Public Overrides Function LoadBlobValues(ByRef CachedDKs As Concurrent.ConcurrentDictionary(Of String, clsDataKonfig)) As Concurrent.ConcurrentDictionary(Of String, clsDataKonfig)

        Dim objCommand As New SqlClient.SqlCommand
        Dim objRead As SqlClient.SqlDataReader = Nothing
        Try
            objCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            With objCommand
                .CommandText = "Select * FROM TDataKonfigBlob"
                .Parameters.Clear()
                objRead = .ExecuteReader
                If Not IsNothing(objRead) Then
                    While objRead.Read
                        Dim sName As String = ""
                        Dim lastvalue As String = ""
                        ' DBNull columns become empty strings, so a null lastvalue sets the cached
                        ' text to empty.
                        If Not IsDBNull(objRead.Item("sname")) Then sName = objRead.Item("sname").ToString
                        If Not IsDBNull(objRead.Item("lastvalue")) Then lastvalue = objRead.Item("lastvalue").ToString
                        Dim dk As clsDataKonfig = Nothing
                        If CachedDKs.TryGetValue(sName, dk) Then dk.lastvaluetext = lastvalue
                    End While
                End If
            End With
        Catch ex As Exception
            ' Unlike the other methods, this one calls LogError with its default arguments.
            LogError(ex)
        Finally
            ReleaseSQLObjects(objCommand.Connection, objCommand, objRead)
        End Try

        Return CachedDKs
    End Function

    ''' <summary>
    ''' Changes one property of dkobj, chosen by the enum value ChangeName, in the database and in
    ''' memory, and optionally pushes the updated object to clients.
    ''' </summary>
    Public Overrides Function DKChange(ByRef dkobj As clsDataKonfig, ChangeName As clsDataKonfig.enumDKProperties, ChangeValue As Object, Optional PushChange As Boolean = True) As Boolean
        Dim returnValue As Boolean = False
        Try
            ' GetAttDKPropTypeInfo maps the enum value to a PropertyInfo; Nothing means there is
            ' no such property, and the method returns False without changing anything.
            Dim pi As PropertyInfo = clsDataKonfig.GetAttDKPropTypeInfo(ChangeName)
            If Not IsNothing(pi) Then
                ' Records with an ID of 0 or less are changed only in memory; a property whose
                ' attribute has no SQL column name is not written to the table either.
                If dkobj.ID > 0 Then
                    Dim attr = DirectCast(pi.GetCustomAttribute(GetType(clsAttDKPropType)), clsAttDKPropType)
                    If Not String.IsNullOrWhiteSpace(attr._SQLName) Then
                        Dim params As New List(Of DbParameter)
                        params.Add(GetDBParameter("@v1", ChangeValue))
                        params.Add(GetDBParameter("@sname", dkobj.sName))
                        ' The column name comes from the attribute's _SQLName and is built into
                        ' the SQL text, while the new value and the sName are passed as
                        ' parameters.
                        DoExecuteNonQuery($"UPDATE TDATAKONFIG SET {attr._SQLName}=@v1 WHERE SNAME=@SNAME", DBConnectionType.ConfigConnection, params)
                    End If
                End If
                ' The in-memory value is set after the database write. If that write or SetValue
                ' throws, for example because ChangeValue does not fit the property type, the
                ' catch returns False and no push happens.
                pi.SetValue(dkobj, ChangeValue)
                returnValue = True
                ' Clients are notified only after the in-memory value has been set; with
                ' PushChange False, no push is sent.
                If PushChange Then PushSingleDKToClients(dkobj)
            Else
                returnValue = False
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            returnValue = False
        End Try

        Return returnValue
    End Function

#End Region

#Region "Export"
    ''' <summary>
    ''' Speichert einen Export samt seiner Zielvariablen
    ''' </summary>
    ''' <param name="Export"></param>
    ''' <returns></returns>
    Public Overrides Function schreibeExport(Export As clsExport) As Integer
        ' Returns 1 after the export and its target records were written, and the Integer default
        ' 0 if any step threw, including a failure while writing one of the targets.
        Dim returnValue As Integer

        Dim objCommand As New SqlClient.SqlCommand
        Try
            objCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            With objCommand
                .CommandText = "UPDATE TExport SET bis=@bis, filename=@filename, pfad=@pfad, singleFile=@singleFile, von=@von, dateityp=@dateityp, vorlage=@vorlage, exporttyp=@exporttyp where sName=@sName"

                .Parameters.Clear()
                .Parameters.AddWithValue("@bis", Export.bis)
                .Parameters.AddWithValue("@filename", Export.filename)
                .Parameters.AddWithValue("@pfad", Export.pfad)
                .Parameters.AddWithValue("@singleFile", Export.singleFile)
                .Parameters.AddWithValue("@sName", Export.sName)
                .Parameters.AddWithValue("@von", Export.von)
                .Parameters.AddWithValue("@dateityp", Export.DateiTyp)
                .Parameters.AddWithValue("@vorlage", Export.Vorlage)
                .Parameters.AddWithValue("@exporttyp", Export.Typ)

                ' The INSERT reuses the parameters already bound for the UPDATE, since both
                ' statements name the same placeholders, and the new ID is written back into
                ' Export.ID; on the update path Export.ID keeps the value passed in.
                If .ExecuteNonQuery = 0 Then
                    .CommandText = "INSERT INTO TExport (bis,filename,pfad,singleFile,von,dateityp,vorlage,exporttyp,sName) OUTPUT Inserted.ID VALUES (@bis,@filename,@pfad,@singleFile,@von,@dateityp,@vorlage,@exporttyp,@sName)"

                    Export.ID = CLng(.ExecuteScalar)
                End If

            End With

            'Einfügen Zielvariablen in Zuordnungstabelle
            For Each targetDK In Export.TargetDataKonfigs
                ' Target records are written after the export row, for both inserted and updated
                ' exports; schreibeExportDataKonfig is called once for each entry in
                ' TargetDataKonfigs.
                schreibeExportDataKonfig(targetDK)
            Next

            returnValue = 1

        Catch ex As Exception
            'Fehler aufgetreten
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(objCommand.Connection, objCommand, Nothing)
        End Try

        Return returnValue
    End Function

#End Region

End Class
