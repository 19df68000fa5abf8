' Stores and loads configuration records in a Firebird database: export data configs, input
' filters, formulas, KNX network and KNX read/write data configs, and Lastgang records. Each
' method opens its own connection through GetNewFBConnection with ConfigConnection, runs one
' parameterized command, maps each row into a new object and passes connection, command and reader
' to ReleaseFBObjects in Finally. Exceptions are caught and passed to LogError instead of being
' rethrown, so loaders return whatever rows were read before a failure, and writers report failure
' only through their return value. Writers either run an UPDATE and fall back to INSERT when no
' row was affected, or pick INSERT ... returning ID when the object's ID is zero or negative and
' store the new key back into the object.
Option Strict On
Option Explicit On
Option Compare Binary

Imports System.Collections.ObjectModel
Imports PelnoVia
Imports FirebirdSql.Data.FirebirdClient


Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase
#Region "ExportConfig"
    ''' <summary>
    ''' Collects the export data configs whose refExport equals the argument. A NULL sName or
    ''' refExport leaves that property at the default of a new clsExportDataKonfigs.
    ''' </summary>
    Public Overrides Function LoadExportDataKonfigs(refExport As String) As ObservableCollection(Of clsExportDataKonfigs)
        Dim col As New ObservableCollection(Of clsExportDataKonfigs)
        Dim cmd As New FbCommand
        Dim reader As FbDataReader = Nothing

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "SELECT * FROM TExportDataKonfigs WHERE refExport=@refExport"
            cmd.Parameters.AddWithValue("@refExport", CObj(refExport))
            reader = cmd.ExecuteReader


            While reader.Read
                Dim NewKonfig As New clsExportDataKonfigs

                ' ID is read as Int32 and then widened to Long. A NULL ID or a value outside Int32
                ' range throws here, which ends the loop, and the rows added so far are still
                ' returned.
                NewKonfig.ID = CLng(Convert.ToInt32(reader("ID")))
                If Not IsDBNull(reader("sName")) Then
                    NewKonfig.sName = reader("sName").ToString()
                End If
                If Not IsDBNull(reader("refExport")) Then
                    NewKonfig.refExport = reader("refExport").ToString()
                End If

                col.Add(NewKonfig)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' When the failure happens before ExecuteReader, reader is still Nothing, and
            ' ReleaseFBObjects receives Nothing for it.
            ReleaseFBObjects(cmd.Connection, cmd, reader)
        End Try

        Return col


    End Function

#End Region

#Region "Filter"

    ''' <summary>
    ''' Loads every row of TFilterIN in the order the database returns them, because the query has
    ''' no ORDER BY.
    ''' </summary>
    Public Overrides Function LoadFilterIN() As ObservableCollection(Of clsFilterIN)
        Dim Liste As New ObservableCollection(Of clsFilterIN)
        Dim cmd As New FbCommand
        Dim reader As FbDataReader = Nothing

        Try
            cmd.Parameters.Clear()
            cmd.CommandText = "SELECT * FROM TFilterIN"

            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            reader = cmd.ExecuteReader

            While reader.Read
                Dim AktFilterIN As New clsFilterIN
                AktFilterIN.ID = CLng(Convert.ToInt32(reader("ID")))

                If Not IsDBNull(reader("sourceSimon")) Then
                    AktFilterIN.sourceSimon = reader("sourceSimon").ToString()
                End If
                If Not IsDBNull(reader("sourceSName")) Then
                    AktFilterIN.sourceSName = reader("sourceSName").ToString()
                End If
                If Not IsDBNull(reader("zielSName")) Then
                    AktFilterIN.zielSName = reader("zielSName").ToString()
                End If

                Liste.Add(AktFilterIN)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, reader)
        End Try

        Return Liste
    End Function

    ''' <summary>
    ''' Deletes by primary key. An ID that does not exist affects no rows and raises no error.
    ''' </summary>
    Public Overrides Sub LoescheFilterIN(ID As Long)
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "DELETE FROM TFilterIN WHERE ID=@ID"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", CObj(ID))
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Upserts a filter keyed by ID. The result is 1 when no exception occurred, whether a row was
    ''' updated or inserted, and 0 otherwise.
    ''' </summary>
    Public Overrides Function schreibeFilterINByID(Filter As clsFilterIN) As Integer
        Dim cmd As New FbCommand


        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            cmd.CommandText = "UPDATE TFilterIN SET zielSName=@zielSName,sourceSimon=@sourceSimon,sourceSName=@sourceSName where ID=@ID"
            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@ID", CObj(Filter.ID))
            cmd.Parameters.AddWithValue("@zielSName", CObj(Filter.zielSName))
            cmd.Parameters.AddWithValue("@sourceSimon", CObj(Filter.sourceSimon))
            cmd.Parameters.AddWithValue("@sourceSName", CObj(Filter.sourceSName))

            ' Example: a filter with ID 0 matches no row, so the same command is reused with
            ' INSERT text and the already bound values. The INSERT has no ID column, and Filter.ID
            ' is not updated with any key the database assigns.
            If cmd.ExecuteNonQuery() = 0 Then 'kein update, also entsprechenden Eintrag noch nicht vorhanden, also Insert
                cmd.CommandText = "INSERT INTO TFilterIN (zielSName,sourceSimon,sourceSName) VALUES (@zielSName,@sourceSimon,@sourceSName)"

                cmd.ExecuteNonQuery()
            End If

            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

        ' This line is reached only after an exception, because the Try block returns 1 on
        ' success.
        Return 0
    End Function

#End Region

#Region "Formeln"
    ''' <summary>
    ''' Rows are sorted by bez. Upload is not read in this method, so both calls return the same
    ''' result.
    ''' </summary>
    Public Overrides Function LoadFormeln(Optional Upload As Boolean = False) As ObservableCollection(Of clsFormel)
        Dim Liste As New ObservableCollection(Of clsFormel)
        Dim cmd As New FbCommand
        Dim reader As FbDataReader = Nothing

        Try
            cmd.CommandText = "SELECT * FROM TFormel ORDER BY bez"
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()

            reader = cmd.ExecuteReader

            While reader.Read
                Dim AktFormel As New clsFormel

                AktFormel.ID = CLng(Convert.ToInt32(reader("ID")))
                If Not IsDBNull(reader("sName")) Then
                    AktFormel.sName = reader("sName").ToString()
                End If
                If Not IsDBNull(reader("bez")) Then
                    AktFormel.bez = reader("bez").ToString()
                End If
                If Not IsDBNull(reader("formel")) Then
                    AktFormel.formel = reader("formel").ToString()
                End If

                If Not IsDBNull(reader("IstAktiv")) Then
                    ' IstAktiv goes through Int32 like ID, so a stored value outside Int32 range
                    ' ends the load.
                    AktFormel.IstAktiv = CLng(Convert.ToInt32(reader("IstAktiv")))
                End If

                Liste.Add(AktFormel)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, reader)
        End Try

        Return Liste

    End Function

    ''' <summary>
    ''' Deletes every TFormel row with this sName. If sName has no match, the call affects no rows
    ''' and raises no error.
    ''' </summary>
    Public Overrides Sub LoescheFormel(sName As String)
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", CObj(sName))
            cmd.CommandText = "DELETE FROM TFormel WHERE sName=@sName"

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Sub


#End Region


#Region "Schreiben"
    ''' <summary>
    ''' Upserts keyed by sName rather than ID. Formel.ID is neither bound nor updated after an
    ''' insert, so the caller's object keeps its old ID.
    ''' </summary>
    Public Overrides Function schreibeFormelBySName(Formel As clsFormel) As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "UPDATE TFormel Set bez=@bez, formel=@formel,IstAktiv=@IstAktiv where sName=@sName"
            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@sName", CObj(Formel.sName))
            cmd.Parameters.AddWithValue("@bez", CObj(Formel.bez))
            cmd.Parameters.AddWithValue("@formel", CObj(Formel.formel))
            cmd.Parameters.AddWithValue("@IstAktiv", CObj(Formel.IstAktiv))

            If cmd.ExecuteNonQuery() = 0 Then 'kein update, also entsprechenden Eintrag noch nicht vorhanden, also Insert
                cmd.CommandText = "INSERT INTO TFormel (sName,bez,formel,IstAktiv) VALUES (@sName,@bez,@formel,@IstAktiv)"

                cmd.ExecuteNonQuery()
            End If

            Return 1 'immer als Erfolg werten, wenn kein Fehler
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return 0 'Fehler sollte 0 zurückgeben
    End Function

    ''' <summary>
    ''' Formel.ID decides the path. An ID of zero or less inserts a row and writes the generated key
    ''' back into Formel. Any other ID updates the row with the same sName, and the ID itself is not
    ''' used in the WHERE clause.
    ''' </summary>
    Public Overrides Function schreibeFormel(Formel As clsFormel) As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            If Formel.ID <= 0 Then
                ' A leading "!" marks a formula that also needs a numeric data config. Example: ID
                ' 0 and sName "!Sum" become sName "Sum". A numeric data config "Sum" with the
                ' formula's bez is written first, and then TFormel gets a row named "Sum". If
                ' sName is Nothing, StartsWith throws, the exception is logged and 0 is returned.
                If Formel.sName.StartsWith("!") Then
                    ' The "!" is stripped on the caller's object, so the caller sees the shortened
                    ' name after the call. It also means that calling again with the same object
                    ' does not create the data config a second time.
                    Formel.sName = Formel.sName.Remove(0, 1)
                    ' The data config is written before the formula insert. If the insert then
                    ' fails, the data config stays in the database.
                    schreibeDataKonfigBySNameWithoutReload(New clsDataKonfig With {.sName = Formel.sName, .bez = Formel.bez, .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric})
                End If
                cmd.CommandText = "INSERT INTO TFormel (sName,bez,formel,IstAktiv) VALUES (@sName,@bez,@formel,@IstAktiv) returning ID"
            Else
                cmd.CommandText = "UPDATE TFormel SET bez=@bez, formel=@formel,IstAktiv=@IstAktiv where sName=@sName"
            End If

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@sName", CObj(Formel.sName))
            cmd.Parameters.AddWithValue("@bez", CObj(Formel.bez))
            cmd.Parameters.AddWithValue("@formel", CObj(Formel.formel))
            cmd.Parameters.AddWithValue("@IstAktiv", CObj(Formel.IstAktiv))

            If Formel.ID <= 0 Then
                ' ExecuteScalar returns the ID from the RETURNING clause. On the update path
                ' Formel.ID is left unchanged.
                Formel.ID = Convert.ToInt64(cmd.ExecuteScalar)
            Else
                cmd.ExecuteNonQuery()
            End If

            Return 1 'immer als Erfolg werten, wenn kein Fehler
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return 0 'Fehler sollte 0 zurückgeben
    End Function
#End Region

#Region "Config_KNX"
    ''' <summary>
    ''' With _onlyActive set, only networks with interval greater than 0 are returned. A NULL
    ''' interval fails that comparison, so such rows are excluded as well.
    ''' </summary>
    Public Overrides Function readConfigKNXNETfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigKNXNet)
        Dim Liste As New ObservableCollection(Of clsConfigKNXNet)
        Dim cmd As New FbCommand
        Dim reader As FbDataReader = Nothing

        Try
            If _onlyActive Then
                cmd.CommandText = "SELECT * FROM TConfigKNXNet WHERE interval>0"
            Else
                cmd.CommandText = "SELECT * FROM TConfigKNXNet"
            End If
            cmd.Parameters.Clear()

            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            reader = cmd.ExecuteReader

            While reader.Read
                Dim AktCfg As New clsConfigKNXNet

                If Not IsDBNull(reader("sname")) Then
                    AktCfg.sname = reader("sname").ToString()
                End If

                If Not IsDBNull(reader("ip")) Then
                    AktCfg.ip = reader("ip").ToString()
                End If

                If Not IsDBNull(reader("port")) Then
                    ' CInt converts the boxed column value. A value that cannot be converted
                    ' throws and ends the load with the rows read so far.
                    AktCfg.port = CInt(reader("port"))
                End If

                If Not IsDBNull(reader("ipTyp")) Then
                    ' DirectCast unboxes straight to the enum. This works only when the stored
                    ' column type matches the enum's underlying type; any other numeric type
                    ' throws InvalidCastException, which is logged and ends the loop.
                    AktCfg.ipTyp = DirectCast(reader("ipTyp"), clsConfigKNXNet.KNXipTyp)
                End If


                If Not IsDBNull(reader("interval")) Then
                    AktCfg.interval = CInt(reader("interval"))
                End If


                Liste.Add(AktCfg)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, reader)
        End Try

        Return Liste

    End Function

    ''' <summary>
    ''' Reads the read-side KNX data points. Unlike the write-side table, these rows also carry
    ''' doRequest.
    ''' </summary>
    Public Overrides Function readConfigKNXrfromDB() As ObservableCollection(Of clsConfigKNXData)
        Dim Liste As New ObservableCollection(Of clsConfigKNXData)
        Dim cmd As New FbCommand
        Dim reader As FbDataReader = Nothing

        Try
            cmd.CommandText = "SELECT * FROM TConfigKNXr"
            cmd.Parameters.Clear()

            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            reader = cmd.ExecuteReader

            While reader.Read
                Dim AktCfg As New clsConfigKNXData

                If Not IsDBNull(reader("refNet")) Then
                    AktCfg.refNet = reader("refNet").ToString()
                End If

                If Not IsDBNull(reader("refDK")) Then
                    AktCfg.refDK = reader("refDK").ToString()
                End If

                If Not IsDBNull(reader("address")) Then
                    AktCfg.address = reader("address").ToString()
                End If


                If Not IsDBNull(reader("KNXTyp")) Then
                    AktCfg.KNXTyp = reader("KNXTyp").ToString()
                End If

                If Not IsDBNull(reader("doRequest")) Then
                    ' doRequest stays at its default when the column is NULL.
                    AktCfg.doRequest = CInt(reader("doRequest"))
                End If

                Liste.Add(AktCfg)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, reader)
        End Try

        Return Liste

    End Function

    ''' <summary>
    ''' Same mapping as readConfigKNXrfromDB, but for TConfigKNXw and without doRequest, which
    ''' therefore keeps its default in every returned object.
    ''' </summary>
    Public Overrides Function readConfigKNXwfromDB() As ObservableCollection(Of clsConfigKNXData)
        Dim Liste As New ObservableCollection(Of clsConfigKNXData)
        Dim cmd As New FbCommand
        Dim reader As FbDataReader = Nothing

        Try
            cmd.CommandText = "SELECT * FROM TConfigKNXw"
            cmd.Parameters.Clear()

            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            reader = cmd.ExecuteReader

            While reader.Read
                Dim AktCfg As New clsConfigKNXData

                If Not IsDBNull(reader("refNet")) Then
                    AktCfg.refNet = reader("refNet").ToString()
                End If

                If Not IsDBNull(reader("refDK")) Then
                    AktCfg.refDK = reader("refDK").ToString()
                End If

                If Not IsDBNull(reader("address")) Then
                    AktCfg.address = reader("address").ToString()
                End If

                If Not IsDBNull(reader("KNXTyp")) Then
                    AktCfg.KNXTyp = reader("KNXTyp").ToString()
                End If

                Liste.Add(AktCfg)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, reader)
        End Try

        Return Liste

    End Function

#End Region

    ''' <summary>
    ''' Returns 0 for a Nothing argument and the new ID after a successful insert. It returns -1
    ''' after an update, even a successful one, and -1 after any failure. Callers therefore cannot
    ''' tell a successful update from an error by the result alone.
    ''' </summary>
    Public Overrides Function schreibeLastgang(ByRef Lastgang As clsLastgang) As Long
        If Lastgang Is Nothing Then
            Return 0
        End If

        ' -1 is overwritten only on the insert path, after ExecuteScalar has returned a key.
        Dim LastgangID As Long = -1

        Dim cmd As New FbCommand()

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            cmd.Parameters.Clear()
            ' ID zero or less means a new record. Any other ID updates the row matched by sName,
            ' so changing SName on an existing object updates a different row or none.
            If Lastgang.ID <= 0 Then
                cmd.CommandText = "INSERT INTO TLastgang (sName,refSName,bez,calculations,lastValueUpdate,calcIntervalBegin,calcIntervalEnd,calcMode,autoCalc) VALUES (@sName,@refSName,@bez,@calculations,@lastValueUpdate,@calcIntervalBegin,@calcIntervalEnd,@calcMode,@autoCalc) returning ID"
                ' sName is bound in both branches: the INSERT stores it, and the UPDATE uses it
                ' only in its WHERE clause, which is why the UPDATE cannot rename a record.
                cmd.Parameters.AddWithValue("@sName", CObj(Lastgang.SName))
            Else
                cmd.CommandText = "UPDATE TLastgang SET refSName=@refSName,bez=@bez,calculations=@calculations,lastValueUpdate=@lastValueUpdate,calcIntervalBegin=@calcIntervalBegin,calcIntervalEnd=@calcIntervalEnd,calcMode=@calcMode,autoCalc=@autoCalc where sName=@sName"
                cmd.Parameters.AddWithValue("@sName", CObj(Lastgang.SName))
            End If

            ' The remaining eight parameters are shared by both statements and are bound after the
            ' branch, so the INSERT and the UPDATE receive identical values.
            cmd.Parameters.AddWithValue("@refSName", CObj(Lastgang.RefSName))
            cmd.Parameters.AddWithValue("@bez", CObj(Lastgang.Bez))
            cmd.Parameters.AddWithValue("@calculations", CObj(Lastgang.Calculations))
            cmd.Parameters.AddWithValue("@lastValueUpdate", CObj(Lastgang.LastValueUpdate))
            cmd.Parameters.AddWithValue("@calcIntervalBegin", CObj(Lastgang.CalcIntervalBegin))
            cmd.Parameters.AddWithValue("@calcIntervalEnd", CObj(Lastgang.CalcIntervalEnd))
            cmd.Parameters.AddWithValue("@calcMode", CObj(Lastgang.CalcMode))
            cmd.Parameters.AddWithValue("@autoCalc", CObj(Lastgang.AutoCalc))

            If Lastgang.ID <= 0 Then
                ' The key is written into Lastgang.ID through the ByRef parameter. A second call
                ' with the same object therefore takes the update path.
                Lastgang.ID = Convert.ToInt64(cmd.ExecuteScalar)
                LastgangID = Lastgang.ID
            Else
                cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return LastgangID
    End Function



End Class
