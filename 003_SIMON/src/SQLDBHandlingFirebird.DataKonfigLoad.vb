' Reads and writes the configuration records of measurement units (TDataKonfig, with their last
' text value kept in TDataKonfigBlob) and the export definitions (TExport, with their target rows
' in TExportDataKonfigs) in a Firebird database. Most methods open their own config connection via
' GetNewFBConnection, run parameterised commands and hand connection, command and reader to
' ReleaseFBObjects in a Finally block; the existing-connection writer leaves the caller's
' connection open, and DKChange goes through DoExecuteNonQuery. Rows become objects through
' DataKonfigFromReader, and LoadDataKonfig chains into LoadBlobValues so the returned dictionary
' carries the last values. Errors are logged and swallowed, so callers get False, 0, an empty or
' partial collection or a default object instead of an exception. Export deletion removes the
' target rows before the export row.
Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports SIMON.modLogWrapperDLL
Imports PelnoVia
Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase
#Region "DataKonfig"

    ''' <summary>
    ''' Löscht DataKonfig per sName aus DB
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function DeleteDataKonfig(sName As String) As Boolean
        ' Deletes every TDATAKONFIG row with this name; True only means the statement ran without
        ' an exception, also when no row matched. Rows in TDataKonfigBlob for the name are not
        ' touched here.
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "DELETE FROM TDATAKONFIG WHERE sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Runs on both the success and the error path, so the connection opened above is
            ' released even after a failure.
            Me.ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Lädt die Parameterdefinition zu einer Messeinheit (records in Tdatakonfig)
    ''' </summary>
    ''' <param name="ID">Record ID in Tdatakonfig</param>
    ''' <returns>Datakonfig Klasse</returns>
    ''' <remarks></remarks>
    Public Overrides Function LoadDataKonfigByID(ID As Long) As clsDataKonfig
        ' Starts as a default object, so when no row matches or the query fails the caller gets an
        ' empty clsDataKonfig rather than Nothing.
        Dim dk As clsDataKonfig = New clsDataKonfig
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim DataReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Try
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "Select * FROM TDataKonfig WHERE ID=@ID ORDER BY bez"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            DataReader = cmd.ExecuteReader
            Dim tempKonfig As clsDataKonfig = New clsDataKonfig
            ' Each row overwrites dk, so with ORDER BY bez the last row, the one with the highest
            ' bez, wins if several rows share the ID.
            While (DataReader.Read())
                tempKonfig = New clsDataKonfig
                Dim r As System.Data.Common.DbDataReader = DataReader
                DataKonfigFromReader(tempKonfig, r)
                dk = tempKonfig
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, DataReader)
        End Try

        Return dk
    End Function


    ''' <summary>
    ''' Lädt die Parameterdefinition zu der bestimmten Messeinheit(-en) (records in Tdatakonfig)
    ''' </summary>
    ''' <param name="DKColl">Collection mit den svMessEinheit der gewünschten Datakonfigs</param>
    ''' <param name="WCFWithDate">Optional (Default = False) True bedeutet, dass in der Collection DKColl zuletzt ein Datum zum abruf sämtlicher DataKonfiguration seit diesem Datum übergeben wurde</param>
    ''' <returns>Observablecollection(Of Datakonfig Klasse)</returns>
    ''' <remarks></remarks>
    Public Overrides Function LoadDataKonfigsByDataKonfigs(DKColl As ObservableCollection(Of String), Optional WCFWithDate As Boolean = False) As ObservableCollection(Of clsDataKonfig)
        Dim dk As ObservableCollection(Of clsDataKonfig) = New ObservableCollection(Of clsDataKonfig)
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim DataReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Try

            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' Base query; with an empty DKColl no WHERE is appended and every row of the table is
            ' returned.
            cmd.CommandText = "Select * FROM TDataKonfig"
            cmd.Parameters.Clear()
            Dim prefix As String = ""
            If DKColl.Count > 0 Then
                Dim iveropened As Boolean = False
                Dim paramIndex As Integer = 0
                ' Every element, a trailing date included, is bound as its own parameter @p0, @p1,
                ' ... in list order; only the WHERE text built below differs per case.
                For Each smesseinheit As String In DKColl
                    Dim paramName As String = "@p" & paramIndex.ToString
                    paramIndex += 1
                    cmd.Parameters.AddWithValue(paramName, smesseinheit)
                    If WCFWithDate = True Then
                        ' With WCFWithDate only the last element is tried as a date; names are
                        ' OR-ed inside an opened parenthesis so the date condition can be AND-ed
                        ' after it. Example: {"A","B",D} with D a parseable date string gives "
                        ' WHERE (sname=@p0 OR sname=@p1) AND lastvalueupdate>=@p2".
                        If DKColl.IndexOf(smesseinheit) = DKColl.Count - 1 Then
                            'letztes Element enthält das Datum
                            Dim datum As Date
                            If Date.TryParse(smesseinheit, datum) = True Then
                                ' A date as the only element filters by date alone, giving " WHERE
                                ' lastvalueupdate>=@p0".
                                If prefix = "" Then
                                    prefix = " WHERE lastvalueupdate>=" & paramName
                                Else
                                    ' Closes the name group here and clears iveropened so that no
                                    ' second closing parenthesis is appended after the loop.
                                    prefix = prefix & ") AND lastvalueupdate>=" & paramName
                                    iveropened = False
                                End If
                            Else
                                ' A last element that does not parse as a date is treated as one
                                ' more name, and the parenthesis stays open for the step after the
                                ' loop.
                                If prefix = "" Then
                                    prefix = " WHERE (sname=" & paramName
                                    iveropened = True
                                Else
                                    prefix = prefix & " OR sname=" & paramName
                                End If
                            End If

                        Else
                            If prefix = "" Then
                                prefix = " WHERE (sname=" & paramName
                                iveropened = True
                            Else
                                prefix = prefix & " OR sname=" & paramName
                            End If
                        End If

                    Else
                        ' Without WCFWithDate the names are plain OR terms without parentheses,
                        ' e.g. {"A","B"} gives " WHERE sname=@p0 OR sname=@p1".
                        If prefix = "" Then
                            prefix = " WHERE sname=" & paramName
                            iveropened = False
                        Else
                            prefix = prefix & " OR sname=" & paramName
                            iveropened = False
                        End If
                    End If
                Next
                ' Closes a name group that no date condition closed, e.g. {"A","B"} with
                ' WCFWithDate and no parseable date at the end gives " WHERE (sname=@p0 OR
                ' sname=@p1)".
                If iveropened = True Then prefix = prefix & ")"
            End If
            cmd.CommandText = cmd.CommandText & prefix & " ORDER BY bez"
            DataReader = cmd.ExecuteReader
            Dim tempKonfig As clsDataKonfig = New clsDataKonfig
            While (DataReader.Read())
                tempKonfig = New clsDataKonfig
                Dim r As System.Data.Common.DbDataReader = DataReader
                DataKonfigFromReader(tempKonfig, r)
                ' Unlike the single-record loaders, every matching row is kept, in bez order.
                dk.Add(tempKonfig)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, DataReader)
        End Try

        ' After an error the objects read up to that point are returned.
        Return dk
    End Function

    ''' <summary>
    ''' Lädt die Parameterdefinition zu der bestimmten Messeinheit(-en) (records in Tdatakonfig)
    ''' </summary>
    ''' <param name="sName">Name der Messeinheit die geladen werden soll</param>
    ''' <returns>Datakonfig Klasse</returns>
    ''' <remarks></remarks>
    Public Overrides Function LoadDataKonfigBySName(sName As String) As clsDataKonfig
        ' Same pattern as LoadDataKonfigByID: a default object when nothing matches, and the last
        ' row in bez order when several rows share the name.
        Dim dk As clsDataKonfig = New clsDataKonfig
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim DataReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Try
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "SELECT * FROM TDataKonfig WHERE sName=@sName ORDER BY bez"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            DataReader = cmd.ExecuteReader
            Dim tempKonfig As clsDataKonfig = Nothing
            While (DataReader.Read())
                tempKonfig = New clsDataKonfig
                Dim r As System.Data.Common.DbDataReader = DataReader
                DataKonfigFromReader(tempKonfig, r)
                dk = tempKonfig
            End While
        Catch ex As Exception

            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, DataReader)
        End Try
        Return dk
    End Function
    ''' <summary>
    ''' Lädt die Parameterdefinition zu den Kunden in Tdatakonfig und gibt diese als Collection zurück
    ''' </summary>
    ''' <returns>ConcurrentDictionary(Of String, Datakonfig Klasse)</returns>
    ''' <remarks></remarks>
    Public Overrides Function LoadDataKonfig() As ConcurrentDictionary(Of String, clsDataKonfig)
        ' Keyed by sName; because rows are read in Bez order and TryAdd ignores existing keys, the
        ' first row in that order wins when names repeat.
        Dim dk As New ConcurrentDictionary(Of String, clsDataKonfig)
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim DataReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Try
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "Select * FROM TDataKonfig ORDER BY Bez"
            cmd.Parameters.Clear()
            DataReader = cmd.ExecuteReader
            If Not IsNothing(DataReader) Then
                Dim tempKonfig As clsDataKonfig = New clsDataKonfig
                While (DataReader.Read())
                    tempKonfig = New clsDataKonfig
                    Dim r As System.Data.Common.DbDataReader = DataReader
                    DataKonfigFromReader(tempKonfig, r)
                    ' Rows with a null or empty sName cannot be keyed and are left out of the
                    ' dictionary.
                    If Not IsNothing(tempKonfig.sName) AndAlso tempKonfig.sName <> "" Then dk.TryAdd(tempKonfig.sName, tempKonfig) 'Datakonfig der DB Datakonfig-liste hinzufügen
                End While
                ' Sets lastvaluetext on the collected objects in place; it opens its own
                ' connection while this reader is still open.
                LoadBlobValues(dk)
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, DataReader)
        End Try
        ' After an error the entries read so far are returned, possibly without their last values.
        Return dk
    End Function
#End Region 'DataKonfig

#Region "DataKonfigBlob"
    ''' <summary>
    ''' Schreibt den wert in die DB unter der Annahme, dass der Datensatz vorhanden ist.
    ''' </summary>
    ''' <param name="sName">Säulenname</param>
    ''' <param name="wert">Text String</param>
    ''' <remarks></remarks>
    Public Overrides Sub schreibeDataKonfigBlobLastValueBySName(sName As String, wert As String, datum As Date)
        ' All three parameters are added once and shared by both statements below.
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Value", wert)
            cmd.Parameters.AddWithValue("@Date", datum)
            cmd.Parameters.AddWithValue("@sName", sName)
            ' First stamps the time of the last value on the config row; if no row has this name
            ' the update changes nothing and the blob value is still written.
            cmd.CommandText = "UPDATE TDataKonfig SET lastvalueupdate=@Date where sName=@sName"
            cmd.ExecuteNonQuery()
            ' Firebird's UPDATE OR INSERT ... MATCHING (sName) updates the blob row for the name
            ' or creates it, so repeated calls keep one row per name.
            cmd.CommandText = "UPDATE OR INSERT INTO TDataKonfigBlob (sName, lastvalue) VALUES (@sName,@Value) MATCHING (sName)"
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Schreibt den wert in die DB unter der Annahme, dass der Datensatz vorhanden ist. Verwendet eine existierende Connection
    ''' </summary>
    ''' <param name="connection">Bereits offene SQL Connection, die verwendet werden soll</param>
    ''' <param name="sName">Säulenname</param>
    ''' <param name="wert">Text String</param>
    ''' <remarks></remarks>
    Public Sub schreibeDataKonfigBlobLastValueBySNameWithExistingConnection(connection As FirebirdSql.Data.FirebirdClient.FbConnection, sName As String, wert As String, datum As Date)
        ' Runs the same two statements as schreibeDataKonfigBlobLastValueBySName, but on the
        ' caller's connection, which is not opened here and so must already be open.
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            cmd.Connection = connection
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Value", wert)
            cmd.Parameters.AddWithValue("@Date", datum)
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.CommandText = "UPDATE TDataKonfig SET lastvalueupdate=@Date where sName=@sName"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "UPDATE OR INSERT INTO TDataKonfigBlob (sName, lastvalue) VALUES (@sName,@Value) MATCHING (sName)"
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Nothing is passed for the connection so only the command is released and the
            ' caller's connection stays usable.
            Me.ReleaseFBObjects(Nothing, cmd, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Lädt alle Einträge aus der Tabelle TDatakonfigBlob und setzt die Blobfelder der übergebenen Datakonfigs
    ''' </summary>
    ''' <returns>ConcurrentDictionary(Of String, Datakonfig Klasse)</returns>
    ''' <remarks></remarks>
    Public Overrides Function LoadBlobValues(ByRef CachedDKs As ConcurrentDictionary(Of String, clsDataKonfig)) As ConcurrentDictionary(Of String, clsDataKonfig)
        ' Reads every blob row, not only those for the given names, and matches each against the
        ' dictionary by sname.
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim DataReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Try
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "Select * FROM TDataKonfigBlob"
            cmd.Parameters.Clear()
            DataReader = cmd.ExecuteReader
            If Not IsNothing(DataReader) Then
                Dim tempName As String = ""
                Dim tempValstr As String = ""
                While (DataReader.Read())
                    tempName = ""
                    tempValstr = ""
                    ' A NULL sname or lastvalue becomes an empty string, so a NULL value sets
                    ' lastvaluetext of a matching object to an empty string.
                    If Not IsDBNull(DataReader.Item(DataReader.GetOrdinal("sname"))) Then tempName = DataReader.Item(DataReader.GetOrdinal("sname")).ToString
                    If Not IsDBNull(DataReader.Item(DataReader.GetOrdinal("lastvalue"))) Then tempValstr = DataReader.Item(DataReader.GetOrdinal("lastvalue")).ToString
                    Dim tempkonfig As clsDataKonfig = Nothing
                    ' Rows whose name is not in the dictionary are skipped; matching objects are
                    ' changed in place, and the same dictionary instance is returned.
                    If CachedDKs.TryGetValue(tempName, tempkonfig) Then tempkonfig.lastvaluetext = tempValstr
                End While
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, DataReader)
        End Try
        Return CachedDKs
    End Function


#End Region 'DataKonfigBlob

    ''' <summary>
    ''' Change DataKonfigProperty an writes the selected property to the DB, but not a complete object (only the Value selected)
    ''' </summary>
    ''' <param name="dkobj">The existing DK Object that shall be changed</param>
    ''' <param name="ChangeName">a valid DK Mangement Property that menas this specific Value can be written to the DB</param>
    ''' <param name="ChangeValue">The Value that shall be writen</param>
    ''' <returns>true, if ok, otherwise false</returns>
    ''' <remarks>If this method is used all complete export strings must be fully regenerated (except in the DKChange event handler when the objetc can be updated accordingly as it is passes ByRef </remarks>
    Public Overrides Function DKChange(ByRef dkobj As clsDataKonfig, ChangeName As clsDataKonfig.enumDKProperties, ChangeValue As Object, Optional PushChange As Boolean = True) As Boolean
        DKChange = False
        Try
            ' Maps the enum value to the clsDataKonfig property that carries a clsAttDKPropType
            ' attribute; if none is found the change is refused and False is returned.
            Dim propinfovalue As Reflection.PropertyInfo = clsDataKonfig.GetAttDKPropTypeInfo(ChangeName)
            If Not IsNothing(propinfovalue) Then
                ' Only objects with a positive ID are written to the database; others are changed
                ' in memory only.
                If dkobj.ID > 0 Then
                    Dim tempattdkproptype As clsAttDKPropType = CType(propinfovalue.GetCustomAttribute(GetType(clsAttDKPropType)), clsAttDKPropType)
                    ' A property whose attribute has no SQL column name is likewise changed in
                    ' memory only.
                    If Not String.IsNullOrWhiteSpace(tempattdkproptype._SQLName) Then
                        Dim collparam As New List(Of System.Data.Common.DbParameter)
                        collparam.Add(GetDBParameter("@v1", ChangeValue))
                        collparam.Add(GetDBParameter("@sname", dkobj.sName))
                        ' The column name comes from the attribute and is formatted into the
                        ' statement, while value and name are bound as parameters; the row is
                        ' found by sName, not by ID.
                        DoExecuteNonQuery(String.Format("UPDATE TDATAKONFIG SET {0}=@v1 WHERE SNAME=@SNAME", tempattdkproptype._SQLName), DBConnectionType.ConfigConnection, collparam)
                    End If
                End If
                ' The object is changed after the database step, and also when no write took
                ' place.
                propinfovalue.SetValue(dkobj, ChangeValue)
                DKChange = True
                ' With PushChange=False the object is only changed and written, not sent to
                ' clients.
                If PushChange = True Then PushSingleDKToClients(dkobj)
            Else
                DKChange = False
            End If
        Catch ex As Exception
            ' Any exception, also one raised by the push, yields False even if the database row or
            ' the object was already changed.
            LogError(ex, True, False)
            DKChange = False
        End Try
    End Function



#Region "Export"
    ''' <summary>
    ''' Writes the export by sName: the UPDATE runs first and, if it matched no row, the INSERT
    ''' below reuses the same parameters and returns the generated ID.
    ''' </summary>
    Public Overrides Function schreibeExport(Export As clsExport) As Integer
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "UPDATE TExport SET bis=@bis, filename=@filename, pfad=@pfad, singleFile=@singleFile, von=@von, dateityp=@dateityp, vorlage=@vorlage, exporttyp=@exporttyp where sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@bis", Export.bis)
            cmd.Parameters.AddWithValue("@filename", Export.filename)
            cmd.Parameters.AddWithValue("@pfad", Export.pfad)
            cmd.Parameters.AddWithValue("@singleFile", Export.singleFile)
            cmd.Parameters.AddWithValue("@sName", Export.sName)
            cmd.Parameters.AddWithValue("@von", Export.von)
            cmd.Parameters.AddWithValue("@dateityp", Export.DateiTyp)
            cmd.Parameters.AddWithValue("@vorlage", Export.Vorlage)
            cmd.Parameters.AddWithValue("@exporttyp", Export.Typ)

            If cmd.ExecuteNonQuery() = 0 Then
                cmd.CommandText = "INSERT INTO TExport (bis,filename,pfad,singleFile,von,dateityp,vorlage,exporttyp,sName) VALUES (@bis,@filename,@pfad,@singleFile,@von,@dateityp,@vorlage,@exporttyp,@sName) returning ID"
                ' Export.ID is set only on insert; after an update it keeps whatever value the
                ' object already had.
                Export.ID = Convert.ToInt64(cmd.ExecuteScalar())
            End If
            ' Each target row is then written on its own connection; their return values are not
            ' checked, so 1 reports only that the export row was written.
            For Each DKExport As clsExportDataKonfigs In Export.TargetDataKonfigs
                schreibeExportDataKonfig(DKExport)
            Next
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
        ' Reached only when an exception was raised in this method itself.
        Return 0
    End Function
    ''' <summary>
    ''' Updates the target row by ID; if no row has that ID it inserts a new one and writes the
    ''' generated ID back, so a second call on the same object updates instead of inserting again.
    ''' </summary>
    Public Overrides Function schreibeExportDataKonfig(Export As clsExportDataKonfigs) As Integer
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "UPDATE TExportDataKonfigs SET sName=@sName, refExport=@refExport where ID=@ID"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", Export.sName)
            cmd.Parameters.AddWithValue("@refExport", Export.refExport)
            cmd.Parameters.AddWithValue("@ID", Export.ID)
            If cmd.ExecuteNonQuery() = 0 Then
                cmd.CommandText = "INSERT INTO TExportDataKonfigs (sName,refExport) VALUES (@sName,@refExport) returning ID"
                Export.ID = Convert.ToInt64(cmd.ExecuteScalar())
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Löscht Export per sNamen aus db
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <remarks></remarks>
    Public Overrides Sub LoescheExport(sName As String)
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            ' Target rows, matched by refExport equal to the export's sName, are removed first;
            ' that call has its own connection and catches its own errors, so the export row below
            ' is deleted even if this step failed.
            LoescheExportDataKonfigs(sName)
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.CommandText = "DELETE FROM TExport WHERE sName=@sName"
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes all target rows of one export, where refExport holds the export's sName.
    ''' </summary>
    Public Overrides Sub LoescheExportDataKonfigs(sName As String)
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.CommandText = "DELETE FROM TExportDataKonfigs WHERE refExport=@sName"
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Removes a single target row by its own ID, leaving the export and its other target rows in
    ''' place.
    ''' </summary>
    Public Overrides Sub LoescheExportDataKonfigsByID(ID As Long)
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            cmd.CommandText = "DELETE FROM TExportDataKonfigs WHERE ID=@ID"
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Sub
    Public Overrides Function LoadExports() As ObservableCollection(Of clsExport)
        Dim exports As ObservableCollection(Of clsExport) = New ObservableCollection(Of clsExport)
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim DataReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Try
            ' Loads every export with no filter or order; each row is followed by a separate load
            ' of its targets.
            cmd.CommandText = "SELECT * FROM TExport"
            cmd.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            DataReader = cmd.ExecuteReader()
            While DataReader.Read()
                Dim e As clsExport = New clsExport
                ' ID is converted without a NULL check, so a NULL ID raises and ends the load,
                ' returning the exports read so far.
                e.ID = Convert.ToInt32(DataReader.Item(DataReader.GetOrdinal("ID")))
                If Not IsDBNull(DataReader.Item(DataReader.GetOrdinal("sName"))) Then
                    e.sName = DataReader.Item(DataReader.GetOrdinal("sName")).ToString
                End If
                If Not IsDBNull(DataReader.Item(DataReader.GetOrdinal("bis"))) Then
                    ' bis and von are kept as their string form, whatever type the columns have.
                    e.bis = DataReader.Item(DataReader.GetOrdinal("bis")).ToString
                End If
                If Not IsDBNull(DataReader.Item(DataReader.GetOrdinal("von"))) Then
                    e.von = DataReader.Item(DataReader.GetOrdinal("von")).ToString
                End If
                If Not IsDBNull(DataReader.Item(DataReader.GetOrdinal("filename"))) Then
                    e.filename = DataReader.Item(DataReader.GetOrdinal("filename")).ToString
                End If
                If Not IsDBNull(DataReader.Item(DataReader.GetOrdinal("pfad"))) Then
                    e.pfad = DataReader.Item(DataReader.GetOrdinal("pfad")).ToString
                End If
                If Not IsDBNull(DataReader.Item(DataReader.GetOrdinal("singleFile"))) Then
                    e.singleFile = Convert.ToInt32(DataReader.Item(DataReader.GetOrdinal("singleFile")))
                End If
                If Not IsDBNull(DataReader.Item(DataReader.GetOrdinal("dateityp"))) Then
                    e.DateiTyp = DataReader.Item(DataReader.GetOrdinal("dateityp")).ToString
                End If
                If Not IsDBNull(DataReader.Item(DataReader.GetOrdinal("exporttyp"))) Then
                    ' DirectCast unboxes the column value, so its runtime type must match the
                    ' underlying type of enumExportTyp or the cast throws.
                    e.Typ = DirectCast(DataReader.Item(DataReader.GetOrdinal("exporttyp")), enumExportTyp)
                End If
                If Not IsDBNull(DataReader.Item(DataReader.GetOrdinal("vorlage"))) Then
                    e.Vorlage = DataReader.Item(DataReader.GetOrdinal("vorlage")).ToString
                End If
                ' Targets are loaded by the export's sName, the same value
                ' LoescheExportDataKonfigs matches against refExport.
                e.TargetDataKonfigs = LoadExportDataKonfigs(e.sName)

                exports.Add(e)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmd.Connection, cmd, DataReader)
        End Try
        Return exports
    End Function

#End Region 'Exports


End Class
