' Builds the Firebird history schema, checks for tables through the system catalog, creates
' tables, generators, triggers and procedures by dropping and recreating them, and applies queued
' write items to the config and history databases. alleTabellenInHistoryDBanlegenNew creates five
' tables through CreateTable, which adds a generator and trigger through erzeugeAutoincrement when
' asked. It then confirms each table with GibtsTabelleNew before it writes a version row and adds
' indexes. ExecuteDBStackItem dispatches on the item type and returns 0 on success, -1 for an
' unhandled type and -99 after an exception. The obsolete overload opens its own connections,
' while the other works on connections the caller supplies and keeps open.
Imports System.Data.Common
Imports System.Runtime.CompilerServices
Imports FirebirdSql.Data.FirebirdClient
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird : Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Recreates the history tables from scratch, so every row they held is lost. The version row
    ''' and the indexes are written only when all five tables can be found again afterwards.
    ''' </summary>
    Public Overrides Sub alleTabellenInHistoryDBanlegenNew()
        Dim cmd As New FbCommand
        Try
            ' CreateTable opens its own connection only when cmd.Connection is Nothing, so the
            ' five calls below run on this command and the connection assigned here.
            cmd.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)
            ' The four value tables differ only in the type of WERT, with booleans stored as
            ' smallint. Each holds REFID and DATUM, which ExecuteDBStackItem matches on.
            CreateTable(cmd, "TDATAWERTEBOOL", "REFID int not null, WERT smallint, DATUM timestamp", "", DBConnectionType.HistoryConnection)
            CreateTable(cmd, "TDATAWERTEINT", "REFID int not null, WERT int, DATUM timestamp", "", DBConnectionType.HistoryConnection)
            CreateTable(cmd, "TDATAWERTENUMERIC", $"REFID int not null, WERT {numeric18_6Function}, DATUM timestamp", "", DBConnectionType.HistoryConnection)
            CreateTable(cmd, "TDATAWERTETEXT", $"REFID int not null, WERT {varcharMaxFunction}, DATUM timestamp", "", DBConnectionType.HistoryConnection)
            ' Passing "id" makes CreateTable add a generator and a before-insert trigger, so rows
            ' inserted with a null or zero ID get numbered automatically.
            CreateTable(cmd, getXNSystemNameByConnType(DBConnectionType.HistoryConnection), $"ID int not null, BEZ {varchar255Function}, WERTNR int, WERTTEXT BLOB SUB_TYPE TEXT", "id", DBConnectionType.HistoryConnection)

            ' GibtsTabelleNew returns 0 only when the table exists, so any nonzero result (-1
            ' missing, -99 error) ends the method. The Finally block still releases the
            ' connection.
            For Each tabname As String In {"TDATAWERTEBOOL", "TDATAWERTEINT", "TDATAWERTENUMERIC", "TDATAWERTETEXT", getXNSystemNameByConnType(DBConnectionType.HistoryConnection)}
                If GibtsTabelleNew(tabname, DBConnectionType.HistoryConnection) <> 0 Then Exit Sub
            Next

            ' The version row is written only after all five tables above exist.
            schreibeXNSystem(New clsXNSystem() With {.BEZ = "version", .WERTTEXT = "10.5"}, DBConnectionType.HistoryConnection)

            ' A new connection is assigned because each CreateTable call passed the earlier one to
            ' ReleaseFBObjects in its Finally block.
            cmd.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)

            ' The quoted names must stay uppercase, because Firebird stores the unquoted names
            ' from CREATE TABLE in uppercase. The (REFID, DATUM) key serves the MATCHING
            ' (refID,Datum) upserts and the count queries in ExecuteDBStackItem. If one index
            ' statement fails, the remaining ones are skipped.
            cmd.CommandText = "CREATE INDEX ""INDEXIDDATUMBOOL"" ON ""TDATAWERTEBOOL"" (""REFID"", ""DATUM"")"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX ""INDEXIDDATUMINT"" ON ""TDATAWERTEINT"" (""REFID"", ""DATUM"")"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX ""INDEXIDDATUMNUMERIC"" ON ""TDATAWERTENUMERIC"" (""REFID"", ""DATUM"")"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE INDEX ""INDEXIDDATUMTEXT"" ON ""TDATAWERTETEXT"" (""REFID"", ""DATUM"")"
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, True)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when the table is listed in RDB$RELATIONS, -1 when the query runs but finds no
    ''' row, and -99 when an exception occurs. A true/false reading of this result would therefore
    ''' be inverted.
    ''' </summary>
    Public Overrides Function GibtsTabelleNew(tabelle_name As String, conntype As DBConnectionType) As Integer
        Dim reader As FbDataReader = Nothing
        Dim Command As New FbCommand
        ' Unquoted Firebird names are stored in uppercase, so "tdatawertebool" must be looked up
        ' as "TDATAWERTEBOOL".
        Dim tabelleNameUpper As String = tabelle_name.ToUpper
        Dim sql = "SELECT RDB$RELATION_NAME FROM RDB$RELATIONS WHERE RDB$RELATION_NAME = @tabelle_name"
        Dim ergebnis As Integer = 0
        Try
            Command.CommandText = sql
            Command.Parameters.AddWithValue("@tabelle_name", tabelleNameUpper)
            Command.Connection = GetNewFBConnection(conntype)
            reader = Command.ExecuteReader
            ' The value is set to -1 only after the query has executed, so -1 means "not found"
            ' and never "not queried".
            ergebnis = -1
            If reader.Read Then
                If Not IsDBNull(reader("RDB$RELATION_NAME")) Then
                    Dim name As String = reader("RDB$RELATION_NAME").ToString

                    ergebnis = 0
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, True)
            ergebnis = -99
        Finally
            ReleaseFBObjects(Command.Connection, Command, reader)
        End Try
        Return ergebnis
    End Function

    ''' <summary>
    ''' Drops any table of that name, then creates it from the column list in data. tableName and
    ''' data are inserted into the SQL verbatim. ConnType is used only when cmd has no connection
    ''' yet. The Finally block hands cmd.Connection to ReleaseFBObjects, so a caller that reuses cmd
    ''' afterwards must assign a new connection.
    ''' </summary>
    Public Sub CreateTable(ByRef cmd As FbCommand, ByVal tableName As String, ByVal data As String, Optional autoincrementField As String = "", Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection)
        Try
            If IsNothing(cmd.Connection) Then
                cmd.Connection = GetNewFBConnection(ConnType)
            End If
            Try
                ' The drop has its own Try so that a missing table (the first run) is only logged
                ' and does not prevent the CREATE.
                cmd.CommandText = String.Format("DROP TABLE {0}", tableName)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
            cmd.CommandText = String.Format("CREATE TABLE {0} ({1})", tableName, data)
            cmd.ExecuteNonQuery()
            ' An empty autoincrementField means no generator and no trigger are created.
            If autoincrementField <> "" Then
                erzeugeAutoincrement(autoincrementField, tableName, cmd)
            End If
        Catch ex As Exception
            LogError(ex, True, True)
        Finally
            ReleaseFBObjects(cmd.Connection, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' For table T and column id, this creates generator gen_T_id, resets it to 0 and adds trigger
    ''' trg_T. The first insert with a null or zero id then gets 1, the next gets 2. Each statement
    ''' has its own Try, so one failure does not stop the rest. Because the trigger name depends
    ''' only on the table, a table can have just one such column.
    ''' </summary>
    Private Sub erzeugeAutoincrement(colName As String, tableName As String, ByRef cmd As FbCommand)
        ' DROP TABLE removes the table's triggers but not its generator. When a table is
        ' recreated, this statement fails and is logged, and the SET below still resets the count
        ' to 0.
        cmd.CommandText = "CREATE GENERATOR gen_" & tableName & "_" & colName & ";"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try

        cmd.CommandText = "Set GENERATOR gen_" & tableName & "_" & colName & " To 0;"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try

        cmd.CommandText = "CREATE TRIGGER trg_" & tableName & " For " & tableName & " active before insert position 0 As begin If ((New." & colName & " Is null) Or (New." & colName & " = 0)) Then begin New." & colName & " = gen_id( gen_" & tableName & "_" & colName & ", 1 );End End"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the procedure if present, then creates "Create PROCEDURE name (Params) As [declare
    ''' Variables] BEGIN CommandText END". Params are placed in the input list and no RETURNS clause
    ''' is built, so procedures made here have no output parameters.
    ''' </summary>
    Public Sub CreateProcedure(ByRef cmd As FbCommand, ByVal name As String, ByVal CommandText As String, ByVal Params As String, Optional Variables As String = "")
        Try
            Try
                cmd.CommandText = String.Format("DROP PROCEDURE {0}", name)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                LogError(ex, True, False)
            End Try

            Dim strVariables As String = "BEGIN"

            If Variables <> "" Then
                ' For Variables "x int;", the header becomes "declare x int; BEGIN". With an empty
                ' value, only "BEGIN" is used.
                strVariables = "declare " & Variables & " BEGIN"
            End If

            cmd.CommandText = String.Format("Create PROCEDURE {0} ({1}) As {2} ", name, Params, strVariables) & String.Format("{0}", CommandText) & " END"

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Because the Obsolete attribute has its error flag set, any call to this overload fails to
    ''' compile. It opens and releases its own connections for each item.
    ''' </summary>
    <Obsolete("Should not be used, use ExecuteDBStackItem(myItem As DBStackStructNew, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateOutput As Boolean) As Integer", True)>
    Public Overrides Function ExecuteDBStackItem(myItem As DBStackStructNew) As Integer
        Dim cmd As New FbCommand
        Try
            cmd.Parameters.Clear()

            Select Case myItem.myType
                Case DBStackStructType.unknown
                    Return -1

                Case DBStackStructType.doLastValue
                    ' Wert is turned into a string for this overload, while the other overload
                    ' passes it unchanged.
                    schreibeDataKonfigLastValueBySName(myItem.sName, myItem.Wert.ToString, myItem.Datum)
                Case DBStackStructType.pwritewerte
                    ' XAML items are keyed by sName and store their value in TDataKonfigBlob. All
                    ' other types are keyed by ID and write to the TDataKonfig column and the
                    ' history table chosen by DKType.
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        Dim conn As FbConnection = GetNewFBConnection(DBConnectionType.ConfigConnection)
                        Try
                            cmd.Connection = conn
                            cmd.CommandText = "UPDATE TDataKonfig set lastvalueupdate=@Datum WHERE sname=@refsname"
                            cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            cmd.ExecuteNonQuery()

                            ' The same parameter names are added again, so the old ones must be
                            ' removed first.
                            cmd.Parameters.Clear()
                            cmd.Connection = conn
                            ' MATCHING (sname) keeps one blob row per sName, and each write
                            ' replaces the previous value.
                            cmd.CommandText = "UPDATE OR INSERT INTO TDataKonfigBlob (sname, lastvalue) values (@refsname,@wert) MATCHING (sname)"
                            cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            cmd.Parameters.AddWithValue("@wert", myItem.Wert)
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            LogError(ex, True, False)
                            ' Return runs this Finally block and then the outer one before the
                            ' method exits.
                            Return -99
                        Finally
                            ReleaseFBObjects(conn, cmd, Nothing)
                        End Try
                    Else
                        Dim connHistory As FbConnection = GetNewFBConnection(DBConnectionType.HistoryConnection)
                        Dim connConfig As FbConnection = GetNewFBConnection(DBConnectionType.ConfigConnection)
                        Try
                            cmd.Connection = connConfig
                            ' Column and table names cannot be bound as parameters, so they are
                            ' formatted into the SQL, while the values stay parameterised.
                            cmd.CommandText = String.Format("UPDATE TDataKonfig set {0}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID", GetDKDBFieldNameByType(myItem.DKType))
                            cmd.Parameters.AddWithValue("@refID", myItem.ID)
                            cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            cmd.ExecuteNonQuery()

                            cmd.Parameters.Clear()
                            cmd.Connection = connHistory
                            ' With MATCHING (refID,Datum), a second write for ID 7 at the same
                            ' timestamp overwrites that row's Wert instead of adding a row.
                            cmd.CommandText = String.Format("UPDATE OR INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum) MATCHING (refID,Datum)", GetHistroyDBNameByType(myItem.DKType))
                            cmd.Parameters.AddWithValue("@refID", myItem.ID)
                            cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            LogError(ex, True, False)
                            Return -99
                        Finally
                            ReleaseFBObject(connHistory)
                            ReleaseFBObject(connConfig)
                            ReleaseFBObject(cmd)
                        End Try
                    End If
                ' Writes only the value store, either the blob or the history table, and leaves
                ' lastvalueupdate in TDataKonfig untouched. Both branches share the
                ' ExecuteNonQuery call below.
                Case DBStackStructType.pwritewerteWOL
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
                        cmd.CommandText = "UPDATE OR INSERT INTO TDataKonfigBlob (sname, lastvalue) VALUES (@refsname, @Wert) MATCHING (sname)"
                        cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                        cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                    Else
                        cmd.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)
                        cmd.CommandText = String.Format("UPDATE OR INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum) MATCHING (refID,Datum)", GetHistroyDBNameByType(myItem.DKType))
                        cmd.Parameters.AddWithValue("@refID", myItem.ID)
                        cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                        cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                    End If
                    cmd.ExecuteNonQuery()
                ' Applies the value only if it is not older than what is stored. If
                ' lastvalueupdate is 10:05 and Datum is 10:00, no row matches.
                Case DBStackStructType.revisionsave
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        Dim conn As FbConnection = GetNewFBConnection(DBConnectionType.ConfigConnection)
                        Try
                            cmd.Connection = conn
                            cmd.CommandText = "UPDATE TDataKonfig set lastvalueupdate=@Datum WHERE sname=@refsname AND lastvalueupdate<=@Datum"
                            cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            ' The blob is written only when exactly one TDataKonfig row accepted
                            ' the new timestamp, so an older revision never overwrites a newer
                            ' value.
                            If cmd.ExecuteNonQuery = 1 Then
                                cmd.CommandText = "UPDATE OR INSERT INTO TDataKonfigBlob (sname, lastvalue) values (@refsname, @wert) MATCHING (sname)"
                                ' The parameters are not cleared, so @refsname is reused and only
                                ' @wert is added.
                                cmd.Parameters.AddWithValue("@wert", myItem.Wert)
                                cmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            LogError(ex, True, False)
                            Return -99
                        Finally
                            ReleaseFBObjects(conn, cmd, Nothing)
                        End Try
                    Else
                        Dim connConfig As FbConnection = GetNewFBConnection(DBConnectionType.ConfigConnection)
                        Dim connHistory As FbConnection = GetNewFBConnection(DBConnectionType.HistoryConnection)
                        Try
                            cmd.Connection = connConfig
                            ' The config row is updated only for a newer or equal timestamp, but
                            ' the history step below runs whether or not that update hit a row.
                            cmd.CommandText = String.Format("UPDATE TDataKonfig set {0}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID AND lastvalueupdate<=@Datum", GetDKDBFieldNameByType(myItem.DKType))
                            cmd.Parameters.AddWithValue("@refID", myItem.ID)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            cmd.ExecuteNonQuery()

                            cmd.Connection = connHistory
                            ' The three parameters stay bound for the count and the insert. An
                            ' existing (refID, Datum) row is left unchanged, unlike the
                            ' overwriting upsert in pwritewerte.
                            cmd.CommandText = String.Format("SELECT Count(*) from {0} where refID=@refID and Datum=@Datum", GetHistroyDBNameByType(myItem.DKType))
                            If Convert.ToInt32(cmd.ExecuteScalar) = 0 Then
                                cmd.CommandText = String.Format("INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)", GetHistroyDBNameByType(myItem.DKType))
                                cmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            LogError(ex, True, False)
                            Return -99
                        Finally
                            ReleaseFBObject(connConfig)
                            ReleaseFBObject(connHistory)
                            ReleaseFBObjects(Nothing, cmd, Nothing)
                        End Try
                    End If
                Case Else
                    ' Item types not handled above are reported as -1, the same as unknown.
                    Return -1
            End Select

        Catch ex As Exception
            LogError(ex, True, False)
            Return -99
        Finally
            ' The null-conditional guards the case where cmd is Nothing.
            ReleaseFBObjects(cmd?.Connection, cmd, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Uses the caller's config and history connections and releases only its own command, so the
    ''' caller owns the connections and can share them across many items. Exceptions are logged
    ''' through LogExOutputFromDBStackExecute only when GenerateExOutput is True, and -99 is
    ''' returned either way.
    ''' </summary>
    Public Overrides Function ExecuteDBStackItem(myItem As DBStackStructNew, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Dim cmd As New FbCommand
        Try
            cmd.Parameters.Clear()

            Select Case myItem.myType
                Case DBStackStructType.unknown
                    Return -1

                Case DBStackStructType.doLastValue
                    ' Unlike the obsolete overload, this passes Wert unconverted and reuses the
                    ' caller's connection and output flag.
                    schreibeDataKonfigLastValueBySName(myItem.sName, myItem.Wert, myItem.Datum, connConfig, GenerateExOutput)
                Case DBStackStructType.pwritewerte
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        ' The DbConnection is narrowed implicitly to FbConnection. A connection of
                        ' any other provider throws an InvalidCastException, which the outer Catch
                        ' turns into -99.
                        Dim conn As FbConnection = connConfig
                        Try
                            cmd.Connection = conn
                            cmd.CommandText = "UPDATE TDataKonfig set lastvalueupdate=@Datum WHERE sname=@refsname"
                            cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            cmd.ExecuteNonQuery()

                            cmd.Parameters.Clear()
                            cmd.Connection = conn
                            cmd.CommandText = "UPDATE OR INSERT INTO TDataKonfigBlob (sname, lastvalue) values (@refsname,@wert) MATCHING (sname)"
                            cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            cmd.Parameters.AddWithValue("@wert", myItem.Wert)
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            If GenerateExOutput = True Then
                                LogExOutputFromDBStackExecute(ex, myItem.sName, myItem.Wert, myItem.Datum, myItem.myType)
                            End If
                            Return -99
                        Finally
                            ' Only the command is released, so the caller's connection stays
                            ' usable for the next item.
                            ReleaseFBObjects(Nothing, cmd, Nothing)
                        End Try
                    Else
                        Dim connHistoryFB As FbConnection = connHistory
                        Dim connConfigFB As FbConnection = connConfig

                        Try
                            cmd.Connection = connConfigFB
                            cmd.CommandText = String.Format("UPDATE TDataKonfig set {0}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID", GetDKDBFieldNameByType(myItem.DKType))
                            cmd.Parameters.AddWithValue("@refID", myItem.ID)
                            cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            cmd.ExecuteNonQuery()

                            cmd.Parameters.Clear()
                            ' The config update and the history upsert run on two separate
                            ' connections, so the first is not undone if the second fails.
                            cmd.Connection = connHistoryFB
                            cmd.CommandText = String.Format("UPDATE OR INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum) MATCHING (refID,Datum)", GetHistroyDBNameByType(myItem.DKType))
                            cmd.Parameters.AddWithValue("@refID", myItem.ID)
                            cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            If GenerateExOutput = True Then
                                LogExOutputFromDBStackExecute(ex, myItem.sName, myItem.Wert, myItem.Datum, myItem.myType)
                            End If
                            Return -99
                        Finally
                            ReleaseFBObject(cmd)
                        End Try
                    End If
                ' As in the obsolete overload, only the value store is written, on the caller's
                ' connection, and lastvalueupdate is not touched.
                Case DBStackStructType.pwritewerteWOL
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        cmd.Connection = connConfig
                        cmd.CommandText = "UPDATE OR INSERT INTO TDataKonfigBlob (sname, lastvalue) VALUES (@refsname, @Wert) MATCHING (sname)"
                        cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                        cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                    Else
                        cmd.Connection = connHistory
                        cmd.CommandText = String.Format("UPDATE OR INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum) MATCHING (refID,Datum)", GetHistroyDBNameByType(myItem.DKType))
                        cmd.Parameters.AddWithValue("@refID", myItem.ID)
                        cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                        cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                    End If
                    cmd.ExecuteNonQuery()
                Case DBStackStructType.revisionsave
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        Dim conn As FbConnection = connConfig
                        Try
                            cmd.Connection = conn
                            cmd.CommandText = "UPDATE TDataKonfig set lastvalueupdate=@Datum WHERE sname=@refsname AND lastvalueupdate<=@Datum"
                            cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            ' The blob is written only if exactly one row was updated, meaning the
                            ' stored timestamp was not newer than Datum.
                            If cmd.ExecuteNonQuery = 1 Then
                                cmd.CommandText = "UPDATE OR INSERT INTO TDataKonfigBlob (sname, lastvalue) values (@refsname, @wert) MATCHING (sname)"
                                cmd.Parameters.AddWithValue("@wert", myItem.Wert)
                                cmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            If GenerateExOutput = True Then
                                LogExOutputFromDBStackExecute(ex, myItem.sName, myItem.Wert, myItem.Datum, myItem.myType)
                            End If
                            Return -99
                        Finally
                            ReleaseFBObjects(Nothing, cmd, Nothing)
                        End Try
                    Else
                        Dim connConfigFB As FbConnection = connConfig
                        Dim connHistoryFB As FbConnection = connHistory
                        Try
                            cmd.Connection = connConfigFB
                            ' The parameter order here differs from the SET clause, but that does
                            ' not matter because the parameters are bound by name.
                            cmd.CommandText = String.Format("UPDATE TDataKonfig set {0}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID AND lastvalueupdate<=@Datum", GetDKDBFieldNameByType(myItem.DKType))
                            cmd.Parameters.AddWithValue("@refID", myItem.ID)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            cmd.ExecuteNonQuery()

                            cmd.Connection = connHistoryFB
                            cmd.CommandText = String.Format("SELECT Count(*) from {0} where refID=@refID and Datum=@Datum", GetHistroyDBNameByType(myItem.DKType))
                            ' The insert happens only when no history row exists for this refID
                            ' and Datum. A replayed item therefore adds no duplicate.
                            If Convert.ToInt32(cmd.ExecuteScalar) = 0 Then
                                cmd.CommandText = String.Format("INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)", GetHistroyDBNameByType(myItem.DKType))
                                cmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            If GenerateExOutput = True Then
                                LogExOutputFromDBStackExecute(ex, myItem.sName, myItem.Wert, myItem.Datum, myItem.myType)
                            End If
                            Return -99
                        Finally
                            ReleaseFBObjects(Nothing, cmd, Nothing)
                        End Try
                    End If
                Case Else
                    Return -1
            End Select

        Catch ex As Exception
            If GenerateExOutput = True Then
                LogExOutputFromDBStackExecute(ex, myItem.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If
            Return -99
        Finally
            ' The inner Finally blocks have already released cmd on most paths, and this one
            ' covers the rest, including doLastValue and pwritewerteWOL.
            ReleaseFBObjects(Nothing, cmd, Nothing)
        End Try

        Return 0
    End Function

End Class
