' Creates and maintains SQL Server tables, procedures and columns for the history and config
' databases, and writes queued value items into them. Schema changes follow a drop-then-create
' pattern, so rebuilding a table discards its existing rows. Value writes go to TDataKonfig,
' TDataKonfigBlob and per-type history tables, usually as an update followed by an insert when
' nothing was updated. Each routine takes its own connection from GetNewSqlConnection and hands it
' to ReleaseSQLObjects in a Finally block. Errors go to LogError and become return codes such as
' -1, -99 or -999 instead of propagating.
Imports PelnoVia

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Rebuilds the history schema in a fixed order: create the five tables, confirm each one can
    ''' be queried, write the version row, then add the indexes. Any failure is logged and
    ''' swallowed, so the caller gets no signal that the schema is incomplete.
    ''' </summary>
    Public Overrides Sub alleTabellenInHistoryDBanlegenNew()
        Dim mycmd As New SqlClient.SqlCommand
        Try
            mycmd.Connection = Me.GetNewSqlConnection(DBConnectionType.HistoryConnection)

            ' Each CreateTable call drops the table first. For example, the INT table becomes
            ' "CREATE TABLE TDATAWERTEINT (REFID int not null, WERT int, DATUM …)", with the DATUM
            ' type taken from timestampFunction.
            Me.CreateTable(mycmd, "TDATAWERTEBOOL", String.Format("REFID int not null, WERT smallint, DATUM {0}", timestampFunction), DBConnectionType.HistoryConnection)
            Me.CreateTable(mycmd, "TDATAWERTEINT", String.Format("REFID int not null, WERT int, DATUM {0}", timestampFunction), DBConnectionType.HistoryConnection)
            Me.CreateTable(mycmd, "TDATAWERTENUMERIC", String.Format("REFID int not null, WERT {0}, DATUM {1}", numeric18_6Function, timestampFunction), DBConnectionType.HistoryConnection)
            Me.CreateTable(mycmd, "TDATAWERTETEXT", String.Format("REFID int not null, WERT {0}, DATUM {1}", varcharMaxFunction, timestampFunction), DBConnectionType.HistoryConnection)
            Me.CreateTable(mycmd, getXNSystemNameByConnType(DBConnectionType.HistoryConnection), String.Format("ID {0}, BEZ {1}, WERTNR int, WERTTEXT {2}", autoincText, varchar255Function, BlobTextFunction), DBConnectionType.HistoryConnection)

            ' If any table cannot be queried, the sub exits before writing the version row and
            ' building the indexes. The Finally block still releases the command.
            For Each tabname As String In {"TDATAWERTEBOOL", "TDATAWERTEINT", "TDATAWERTENUMERIC", "TDATAWERTETEXT", getXNSystemNameByConnType(DBConnectionType.HistoryConnection)}
                If Me.GibtsTabelleNew(tabname, DBConnectionType.HistoryConnection) <> 0 Then Exit Sub
            Next

            ' The version row is written only after all five tables pass the check, so its
            ' presence implies the tables exist.
            Dim neuxnsystem As New clsXNSystem
            neuxnsystem.BEZ = "version"
            neuxnsystem.WERTTEXT = "10.4"
            Me.schreibeXNSystem(neuxnsystem, DBConnectionType.HistoryConnection)

            'Indizes anlegen
            mycmd.Connection = Me.GetNewSqlConnection(DBConnectionType.HistoryConnection)
            ' The doubled quotes produce double-quoted identifiers in SQL. The (REFID, DATUM) key
            ' matches the refID/Datum lookups that ExecuteDBStackItem runs against these tables.
            ' If one index fails, the later ones are skipped.
            mycmd.CommandText = "CREATE INDEX ""INDEXIDDATUMBOOL"" ON ""TDATAWERTEBOOL"" (""REFID"", ""DATUM"")"
            mycmd.ExecuteNonQuery()
            mycmd.CommandText = "CREATE INDEX ""INDEXIDDATUMINT"" ON ""TDATAWERTEINT"" (""REFID"", ""DATUM"")"
            mycmd.ExecuteNonQuery()
            mycmd.CommandText = "CREATE INDEX ""INDEXIDDATUMNUMERIC"" ON ""TDATAWERTENUMERIC"" (""REFID"", ""DATUM"")"
            mycmd.ExecuteNonQuery()
            mycmd.CommandText = "CREATE INDEX ""INDEXIDDATUMTEXT"" ON ""TDATAWERTETEXT"" (""REFID"", ""DATUM"")"
            mycmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, True)
        Finally
            Me.ReleaseSQLObjects(mycmd.Connection, mycmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Probes for a table by running SELECT * against the upper-cased name. Any exception,
    ''' including a connection failure as well as a missing table, yields -1, and success yields 0.
    ''' myReader is never assigned, so Nothing is what gets released.
    ''' </summary>
    Public Overrides Function GibtsTabelleNew(tabelle_name As String, conntype As DBConnectionType) As Integer
        Dim myReader As SqlClient.SqlDataReader = Nothing
        Dim cmd As New SqlClient.SqlCommand
        Dim strSQL As String = String.Format("SELECT * FROM {0}", tabelle_name.ToUpper)
        Try
            cmd.CommandText = strSQL
            cmd.Connection = Me.GetNewSqlConnection(conntype)
            cmd.ExecuteNonQuery()
            Return 0
        Catch ex As Exception
            LogError(ex, True, True)
            Return -1
        Finally
            Me.ReleaseSQLObjects(cmd.Connection, cmd, myReader)
        End Try
    End Function

    ''' <summary>
    ''' cmd is passed ByRef so the caller can keep reusing the same command object. A connection is
    ''' opened only when none is set, using ConnType, which defaults to the config database.
    ''' </summary>
    Public Sub CreateTable(ByRef cmd As SqlClient.SqlCommand, tableName As String, data As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection)
        Try
            If IsNothing(cmd.Connection) Then
                cmd.Connection = Me.GetNewSqlConnection(ConnType)
            End If

            Try
                ' A failed DROP, for example because the table does not exist yet, is logged and
                ' ignored so that CREATE still runs.
                cmd.CommandText = String.Format("DROP TABLE {0}", tableName)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                LogError(ex, True, False)
            End Try

            ' data is inserted verbatim as the column list inside the parentheses.
            cmd.CommandText = String.Format("CREATE TABLE {0} ({1})", tableName, data)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)
        Finally
            ' Only the connection is released here. The command object stays with the caller.
            Me.ReleaseSQLObjects(cmd.Connection, Nothing, Nothing)
        End Try
    End Sub

    Public Sub CreateProcedure(ByRef cmd As SqlClient.SqlCommand, name As String, CommandText As String, Params As String, Optional Variables As String = "")
        Try
            Try
                ' As in CreateTable, a failing DROP is only logged so that creation still happens
                ' on first deployment.
                cmd.CommandText = String.Format("DROP PROCEDURE {0}", name)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
            Dim BeginStr As String = "BEGIN"
            'begin string
            If Variables <> "" Then
                BeginStr = "declare " & Variables & " BEGIN"
            End If
            cmd.CommandText = String.Format("Create PROCEDURE {0} ({1}) As {2} ", name, Params, BeginStr) & String.Format("{0}", CommandText) & " END"
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' SQL Server refuses to drop a column that still has a default constraint. This batch
    ''' therefore looks up that constraint's name in sys.default_constraints, drops it through
    ''' dynamic SQL, and then drops the column. The table and column names are interpolated straight
    ''' into the text.
    ''' </summary>
    Public Function DropColumn(tablename As String, columnname As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Dim myReader As SqlClient.SqlDataReader = Nothing
        Dim cmd As New SqlClient.SqlCommand
        ' When the column has no default, @default stays NULL. Under the default
        ' null-concatenation setting @sql is then NULL, and sp_executesql runs nothing before the
        ' ALTER.
        Dim strSQL As String = "-- first define variables" & System.Environment.NewLine &
                                "declare @default sysname, @sql nvarchar(max)" & System.Environment.NewLine &
                                "-- get name of default constraint" & System.Environment.NewLine &
                                "select @default = name " & System.Environment.NewLine &
                                "from sys.default_constraints " & System.Environment.NewLine &
                                $"where parent_object_id = object_id('{tablename}')" & System.Environment.NewLine &
                                "AND type = 'D'" & System.Environment.NewLine &
                                "AND parent_column_id = (" & System.Environment.NewLine &
                                "select column_id " & System.Environment.NewLine &
                                $"from sys.columns " & System.Environment.NewLine &
                                $"where object_id = object_id('{tablename}')" & System.Environment.NewLine &
                                $"and name = '{columnname}'" & System.Environment.NewLine &
                                ")" & System.Environment.NewLine &
                                "-- create alter table command as string and run it" & System.Environment.NewLine &
                                $"set @sql = N'alter table {tablename} drop constraint ' + @default" & System.Environment.NewLine &
                                "exec sp_executesql @sql" & System.Environment.NewLine &
                                "-- now we can finally drop column" & System.Environment.NewLine &
                                $"ALTER TABLE [{tablename}]" & System.Environment.NewLine &
                                $"DROP COLUMN {columnname} "
        Try
            cmd.CommandText = strSQL
            cmd.Connection = Me.GetNewSqlConnection(ConnType)
            ' The rows-affected count for a DDL batch can be -1 even on success, so only -999
            ' reliably signals failure to callers.
            Return cmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, True)
            Return -999
        Finally
            Me.ReleaseSQLObjects(cmd.Connection, cmd, myReader)
        End Try
    End Function

    ''' <summary>
    ''' Passing True to Obsolete turns any compiled call into an error. The method dispatches on
    ''' myType and returns 0 on success, -1 for an unhandled type, and -99 when a write fails.
    ''' </summary>
    <Obsolete("Should not be used, use ExecuteDBStackItem(myItem As DBStackStructNew, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateOutput As Boolean) As Integer", True)>
    Public Overrides Function ExecuteDBStackItem(myItem As DBStackStructNew) As Integer
        Dim cmd As New SqlClient.SqlCommand
        Try
            cmd.Parameters.Clear()
            Select Case myItem.myType
                Case DBStackStructType.doLastValue
                    schreibeDataKonfigLastValueBySName(myItem.sName, myItem.Wert.ToString, myItem.Datum)
                Case DBStackStructType.pwritewerte
                    ' XAML values are stored as blobs keyed by sName. All other types are
                    ' addressed by ID and also recorded in a history table.
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        Dim blobconn As SqlClient.SqlConnection = Me.GetNewSqlConnection(DBConnectionType.ConfigConnection)
                        Try
                            cmd.Connection = blobconn
                            ' The timestamp update and the blob write share one connection and run
                            ' in sequence.
                            cmd.CommandText = "UPDATE TDataKonfig set lastvalueupdate=@Datum WHERE sname=@refsname"
                            cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            cmd.ExecuteNonQuery()
                            ' The parameters are cleared because the next statement adds its own.
                            ' Re-adding @refsname without clearing would create a duplicate
                            ' parameter name.
                            cmd.Parameters.Clear()
                            cmd.Connection = blobconn
                            cmd.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@wert where sname=@refsname"
                            cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            cmd.Parameters.AddWithValue("@wert", myItem.Wert)
                            ' This is an upsert: when the UPDATE matches no row, the INSERT reuses
                            ' the same parameters.
                            If cmd.ExecuteNonQuery() = 0 Then
                                cmd.CommandText = "INSERT INTO TDataKonfigBlob (sname, lastvalue) values (@refsname,@wert)"
                                cmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            LogError(ex, True, False)
                            Return -99
                        Finally
                            Me.ReleaseSQLObjects(blobconn, cmd, Nothing)
                        End Try
                    Else
                        Dim histconn As SqlClient.SqlConnection = Me.GetNewSqlConnection(DBConnectionType.HistoryConnection)
                        Dim configconn As SqlClient.SqlConnection = Me.GetNewSqlConnection(DBConnectionType.ConfigConnection)
                        Try
                            cmd.Connection = configconn
                            ' GetDKDBFieldNameByType picks the TDataKonfig column for the value
                            ' type. This write has no date guard and overwrites whatever is
                            ' stored, unlike revisionsave.
                            cmd.CommandText = $"UPDATE TDataKonfig set {GetDKDBFieldNameByType(myItem.DKType)}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID"
                            cmd.Parameters.AddWithValue("@refID", myItem.ID)
                            cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            cmd.ExecuteNonQuery()
                            cmd.Parameters.Clear()

                            cmd.Connection = histconn
                            ' The history update is keyed by refID and Datum. Replaying an item
                            ' with the same Datum therefore overwrites that row rather than adding
                            ' a second one.
                            cmd.CommandText = $"UPDATE {GetHistroyDBNameByType(myItem.DKType)} set Wert=@Wert where refID=@refID and Datum=@Datum"
                            cmd.Parameters.AddWithValue("@refID", myItem.ID)
                            cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            If cmd.ExecuteNonQuery = 0 Then
                                cmd.CommandText = $"INSERT INTO {GetHistroyDBNameByType(myItem.DKType)} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)"
                                cmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            LogError(ex, True, False)
                            Return -99
                        Finally
                            Me.ReleaseSQLObject(histconn)
                            Me.ReleaseSQLObject(configconn)
                            Me.ReleaseSQLObject(cmd)
                        End Try

                    End If

                ' This variant writes only the value. It never touches lastvalueupdate in
                ' TDataKonfig, and its connection is released by the outer Finally.
                Case DBStackStructType.pwritewerteWOL
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        cmd.Connection = Me.GetNewSqlConnection(DBConnectionType.ConfigConnection)
                        cmd.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@Wert where sname=@refsname"
                        cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                        cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                        If cmd.ExecuteNonQuery = 0 Then
                            cmd.CommandText = "INSERT INTO TDataKonfigBlob (sname, lastvalue) VALUES (@refsname, @Wert)"
                            cmd.ExecuteNonQuery()
                        End If
                    Else
                        cmd.Connection = Me.GetNewSqlConnection(DBConnectionType.HistoryConnection)
                        cmd.CommandText = $"UPDATE {GetHistroyDBNameByType(myItem.DKType)} set Wert=@Wert where refID=@refID and Datum=@Datum"
                        cmd.Parameters.AddWithValue("@refID", myItem.ID)
                        cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                        cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                        If cmd.ExecuteNonQuery = 0 Then
                            cmd.CommandText = $"INSERT INTO {GetHistroyDBNameByType(myItem.DKType)} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)"
                            cmd.ExecuteNonQuery()
                        End If
                    End If
                Case DBStackStructType.revisionsave
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        Dim blobconn As SqlClient.SqlConnection = Me.GetNewSqlConnection(DBConnectionType.ConfigConnection)
                        Try
                            cmd.Connection = blobconn
                            ' The <= guard keeps an older revision from overwriting newer data. If
                            ' the stored time is 10:05 and the item says 10:00, zero rows change
                            ' and the blob is left alone.
                            cmd.CommandText = "UPDATE TDataKonfig set lastvalueupdate=@Datum WHERE sname=@refsname AND lastvalueupdate<=@Datum"
                            cmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            ' The blob is written only when exactly one TDataKonfig row matched.
                            ' Zero or several matches skip it.
                            If cmd.ExecuteNonQuery() = 1 Then
                                cmd.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@wert where sname=@refsname"
                                cmd.Parameters.AddWithValue("@wert", myItem.Wert)
                                If cmd.ExecuteNonQuery() = 0 Then
                                    cmd.CommandText = "INSERT INTO TDataKonfigBlob (sname, lastvalue) values (@refsname, @wert)"
                                    cmd.ExecuteNonQuery()
                                End If
                            End If
                        Catch ex As Exception
                            LogError(ex, True, False)
                            Return -99
                        Finally
                            Me.ReleaseSQLObjects(blobconn, cmd, Nothing)
                        End Try
                    Else
                        Dim configconn As SqlClient.SqlConnection = Me.GetNewSqlConnection(DBConnectionType.ConfigConnection)
                        Dim histconn As SqlClient.SqlConnection = Me.GetNewSqlConnection(DBConnectionType.HistoryConnection)
                        Try
                            cmd.Connection = configconn
                            ' The config update is date-guarded, but the history insert below runs
                            ' whether or not this guard matched.
                            cmd.CommandText = $"UPDATE TDataKonfig set {GetDKDBFieldNameByType(myItem.DKType)}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID AND lastvalueupdate<=@Datum"
                            cmd.Parameters.AddWithValue("@refID", myItem.ID)
                            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            cmd.ExecuteNonQuery()

                            cmd.Connection = histconn
                            ' Parameters are not cleared, so @refID, @Datum and @Wert carry over.
                            ' The history path here only inserts: an existing row at the same
                            ' refID and Datum is kept, whereas pwritewerte would overwrite it.
                            cmd.CommandText = $"SELECT Count(*) from {GetHistroyDBNameByType(myItem.DKType)} where refID=@refID and Datum=@Datum"
                            If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then
                                cmd.CommandText = $"INSERT INTO {GetHistroyDBNameByType(myItem.DKType)} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)"
                                cmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            LogError(ex, True, False)
                            Return -99
                        Finally
                            Me.ReleaseSQLObject(configconn)
                            Me.ReleaseSQLObject(histconn)
                            Me.ReleaseSQLObjects(Nothing, cmd, Nothing)
                        End Try
                    End If


                Case Else
                    ' The outer Finally still runs for an unhandled type.
                    Return -1
            End Select
        Catch ex As Exception
            LogError(ex, True, False)
            Return -99
        Finally
            ' This runs after any inner Finally has already released objects. For doLastValue no
            ' connection was ever set, so cmd.Connection is Nothing here.
            Me.ReleaseSQLObjects(cmd?.Connection, cmd, Nothing)
        End Try
        ' 0 is reached only when no branch returned early.
        Return 0
    End Function

End Class
