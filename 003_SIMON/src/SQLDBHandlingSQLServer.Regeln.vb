' Reads and writes rule configuration in SQL Server: rules in TRegel, their condition rows in
' TRegelDetail and their result rows in TRegelErg, where both child tables point at a rule's sName
' through refsName. It also reads OPC client write-add items and looks up each item's DK in
' _newDataConfigCache. Every method gets its own config connection from GetNewSqlConnection, runs
' parameterized statements and hands connection, command and reader to ReleaseSQLObjects in
' Finally. Exceptions are logged with LogError and not rethrown, so callers learn of failures only
' through return values. LoadRegeln calls the two child loaders once per rule, and LoescheRegel
' deletes the children before the parent.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon.modLogWrapperDLL
Imports SiMon.ProgEnums
Imports PelnoVia
Imports PelnoVia.clsRegel

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Returns every TConfigOPCClientWriteAdd row whose refsname matches. The result is an empty
    ''' collection when nothing matches, and Nothing when any step fails, so callers must check for
    ''' Nothing separately from an empty result.
    ''' </summary>
    Public Overrides Function readConfigOPCClientWriteAdd(refsname As String) As ObservableCollection(Of clsConfigOPCClientItem)
        Dim result As ObservableCollection(Of clsConfigOPCClientItem)

        Dim dbReader As SqlDataReader = Nothing
        Dim reader As New ObservableCollection(Of PelnoVia.clsConfigOPCClientItem)
        Dim cmd As New SqlCommand

        Try
            ' SELECT * is read by column name below, so a renamed or missing column throws inside
            ' the loop and the method returns Nothing.
            cmd.CommandText = "SELECT * FROM TConfigOPCClientWriteAdd WHERE refsname = @sname"

            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", refsname)

            dbReader = cmd.ExecuteReader()

            While dbReader.Read()
                Dim item As New clsConfigOPCClientItem

                ' Columns holding DBNull are skipped, so the item keeps whatever its constructor
                ' set for that property.
                If Not PortingFromFramework.IsDBNull(dbReader("refsname")) Then
                    item.RefSName = dbReader("refsname").ToString()
                End If

                If Not PortingFromFramework.IsDBNull(dbReader("dk")) Then
                    item.DKName = dbReader("dk").ToString()
                End If

                If Not PortingFromFramework.IsDBNull(dbReader("nodeid")) Then
                    item.NodeID = dbReader("nodeid").ToString()
                End If

                If Not PortingFromFramework.IsDBNull(dbReader("teiler")) Then
                    item.Teiler = CType(dbReader("teiler"), Integer)
                End If

                ' DK is resolved from the shared cache using the name just read; the Boolean
                ' result of TryGetValue is ignored, so an unknown name is not reported here.
                _newDataConfigCache.TryGetValue(item.DKName, item.DK)

                reader.Add(item)
            End While

            ' result is assigned only after the loop has finished, so a failure partway through
            ' never hands out a partly filled list.
            result = reader
        Catch ex As Exception
            LogError(ex, True, False)
            result = Nothing
        Finally
            ' If GetNewSqlConnection threw, cmd.Connection and dbReader are still Nothing when
            ' they are passed here.
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' An empty refsName selects all detail rows; any other value selects only that rule's rows.
    ''' For example, "" returns every row sorted by refsName, and "R1" returns only R1's rows. On an
    ''' error the collection holds the rows read before the failure, so it may be partial or empty
    ''' but is never Nothing.
    ''' </summary>
    Public Overrides Function LoadRegelnDetail(Optional refsName As String = "") As ObservableCollection(Of clsRegelDetail)
        Dim reader As New ObservableCollection(Of clsRegelDetail)
        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try

            cmd.Parameters.Clear()
            If refsName = "" Then
                cmd.CommandText = "SELECT * FROM TRegelDetail ORDER BY refsName"
            Else
                cmd.CommandText = "SELECT * FROM TRegelDetail WHERE refsName=@refsName ORDER BY refsName"
                cmd.Parameters.AddWithValue("@refsName", refsName)
            End If

            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            dbReader = cmd.ExecuteReader

            While dbReader.Read
                Dim item As New clsRegelDetail
                ' ID is read without a DBNull check; a null ID makes Convert throw, which ends the
                ' loop with the rows collected so far.
                item.ID = Convert.ToInt32(dbReader("ID"))
                If Not PortingFromFramework.IsDBNull(dbReader("refsName")) Then item.refsName = dbReader("refsName").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("Operator")) Then item.COperator = dbReader("Operator").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("refDataKonfig")) Then item.refDataKonfig = dbReader("refDataKonfig").ToString
                ' DirectCast from Object unboxes, so the stored column type must be exactly the
                ' underlying type of RegelCTyp; otherwise an InvalidCastException stops the read.
                If Not PortingFromFramework.IsDBNull(dbReader("CTyp")) Then item.CTyp = DirectCast(dbReader("CTyp"), RegelCTyp)
                If Not PortingFromFramework.IsDBNull(dbReader("CValue")) Then item.CValue = dbReader("CValue").ToString
                reader.Add(item)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try

        Return reader
    End Function

    ''' <summary>
    ''' Works like LoadRegelnDetail and uses the same empty-string rule, but it sorts by refsName,
    ''' then ErgTyp, then Pos, so each rule's results come out grouped by type and ordered by
    ''' position.
    ''' </summary>
    Public Overrides Function LoadRegelnErg(Optional refsName As String = "") As ObservableCollection(Of clsRegelErg)
        Dim reader As New ObservableCollection(Of clsRegelErg)
        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try

            cmd.Parameters.Clear()
            If refsName = "" Then
                cmd.CommandText = "SELECT * FROM TRegelErg ORDER BY refsName, ErgTyp, Pos"
            Else
                cmd.CommandText = "SELECT * FROM TRegelErg WHERE refsName=@refsName ORDER BY refsName, ErgTyp, Pos"
                cmd.Parameters.AddWithValue("@refsName", refsName)
            End If

            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            dbReader = cmd.ExecuteReader

            While dbReader.Read
                Dim item As New clsRegelErg
                ' The result ID and Pos are read as 64-bit values, while detail and rule IDs are
                ' read as 32-bit.
                item.ID = Convert.ToInt64(dbReader("ID"))
                If Not PortingFromFramework.IsDBNull(dbReader("refsName")) Then item.refsName = dbReader("refsName").ToString
                ' Convert.ToBoolean maps 0 to False and any other number to True; with ORDER BY
                ' ErgTyp, rows stored as 0 come before rows stored as 1.
                If Not PortingFromFramework.IsDBNull(dbReader("ErgTyp")) Then item.ErgTyp = Convert.ToBoolean(dbReader("ErgTyp"))
                If Not PortingFromFramework.IsDBNull(dbReader("ErgValue")) Then item.ErgValue = dbReader("ErgValue").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("RegTyp")) Then item.RegTyp = DirectCast(dbReader("RegTyp"), RegelCTyp)
                If Not PortingFromFramework.IsDBNull(dbReader("TargetDataKonfig")) Then item.TargetDataKonfig = dbReader("TargetDataKonfig").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("Pos")) Then item.Pos = Convert.ToInt64(dbReader("Pos"))
                reader.Add(item)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try

        Return reader
    End Function

    ''' <summary>
    ''' Loads all rules sorted by sName. With WithDetail, each rule also gets its detail and result
    ''' rows. As with the other loaders, errors leave a partial collection instead of Nothing.
    ''' </summary>
    Public Overrides Function LoadRegeln(Optional WithDetail As Boolean = True) As ObservableCollection(Of clsRegel)
        Dim reader As New ObservableCollection(Of clsRegel)
        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try
            cmd.CommandText = "SELECT * FROM TRegel ORDER BY sName"
            cmd.Parameters.Clear()

            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            dbReader = cmd.ExecuteReader

            While dbReader.Read
                Dim item As New clsRegel
                item.ID = Convert.ToInt32(dbReader("ID"))
                ' IstAktiv is converted to Int64, not to Boolean, unlike TriggerAlways below.
                If Not PortingFromFramework.IsDBNull(dbReader("IstAktiv")) Then item.IstAktiv = Convert.ToInt64(dbReader("IstAktiv"))
                If Not PortingFromFramework.IsDBNull(dbReader("sName")) Then item.sName = dbReader("sName").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("BOperator")) Then item.BOperator = dbReader("BOperator").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("TTargetDataKonfig")) Then item.TTargetDataKonfig = dbReader("TTargetDataKonfig").ToString
                ' TTyp and FTyp go through the same DirectCast unboxing as CTyp, so their column
                ' types must match RegelCTyp's underlying type.
                If Not PortingFromFramework.IsDBNull(dbReader("TTyp")) Then item.TTyp = DirectCast(dbReader("TTyp"), RegelCTyp)
                If Not PortingFromFramework.IsDBNull(dbReader("TValue")) Then item.TValue = dbReader("TValue").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("FTargetDataKonfig")) Then item.FTargetDataKonfig = dbReader("FTargetDataKonfig").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("FTyp")) Then item.FTyp = DirectCast(dbReader("FTyp"), RegelCTyp)
                If Not PortingFromFramework.IsDBNull(dbReader("FValue")) Then item.FValue = dbReader("FValue").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("TriggerAlways")) Then item.TriggerAlways = Convert.ToBoolean(dbReader("TriggerAlways"))
                ' The child loaders run while this reader is still open. They open their own
                ' connections, so this works, but each rule costs two more queries: 50 rules mean
                ' 101 queries in total.
                If WithDetail Then
                    ' Children are matched by item.sName, and an empty string means "all rows" to
                    ' the child loaders; a rule whose sName is "" would therefore receive every
                    ' detail and result row.
                    item.RegelDetails = LoadRegelnDetail(item.sName)
                    item.RegelErg = LoadRegelnErg(item.sName)
                End If
                reader.Add(item)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try

        Return reader
    End Function

    ''' <summary>
    ''' Deletes one detail row by primary key. Matching no row is not an error, and failures are
    ''' only logged.
    ''' </summary>
    Public Overrides Sub LoescheRegelDetail(ID As Long)
        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "DELETE FROM TREGELDETAIL WHERE ID=@ID"
            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@ID", ID)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' dbReader is never assigned in the delete methods; it is passed as Nothing only to
            ' fit the shared release signature.
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one result row by primary key, with the same silent handling as the detail delete.
    ''' </summary>
    Public Overrides Sub LoescheRegelErg(ID As Long)
        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "DELETE FROM TREGELERG WHERE ID=@ID"
            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@ID", ID)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all detail rows of one rule, matched through refsName rather than by ID.
    ''' </summary>
    Public Overrides Sub LoescheRegelDetail(sName As String)
        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "DELETE FROM TREGELDETAIL WHERE refsName=@sName"
            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@sName", sName)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all result rows of one rule, matched through refsName.
    ''' </summary>
    Public Overrides Sub LoescheRegelErg(sName As String)
        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "DELETE FROM TREGELERG WHERE refsName=@sName"
            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@sName", sName)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try
    End Sub

    ''' <summary>
    ''' An ID of zero or less means a new row. It is inserted, and the ID generated by the database
    ''' is returned through OUTPUT Inserted.ID. Any other ID updates that row and returns the same
    ''' ID, even when no row matched. For example, ID 0 returns the new key, such as 17, and a later
    ''' call with ID 17 returns 17. Any error returns -1.
    ''' </summary>
    Public Overrides Function schreibeRegelDetail(Regel As clsRegelDetail) As Long
        Dim result As Long = 0

        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try

            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            If Regel.ID <= 0 Then
                cmd.CommandText = "INSERT INTO TRegelDetail (refsName,Operator,refdatakonfig,ctyp,cvalue) OUTPUT Inserted.ID VALUES " +
                                  "(@refsName,@Operator,@refdatakonfig,@ctyp,@cvalue) "
            Else
                cmd.CommandText = "UPDATE TRegelDetail Set " +
                              "refsName=@refsName," +
                              "Operator=@Operator," +
                              "refdatakonfig=@refdatakonfig," +
                              "ctyp=@ctyp," +
                              "cvalue=@cvalue " +
                              "where ID=@ID"
            End If

            ' Parameters are added for both statement forms after the text is chosen, so INSERT
            ' and UPDATE share one parameter set.
            cmd.Parameters.Clear()

            ' SqlClient fails with a "parameter not supplied" error when a value is Nothing rather
            ' than DBNull.Value, so Nothing string properties end in the catch block with -1.
            cmd.Parameters.AddWithValue("@refsName", Regel.refsName)
            cmd.Parameters.AddWithValue("@Operator", Regel.COperator)
            cmd.Parameters.AddWithValue("@refdatakonfig", Regel.refDataKonfig)
            cmd.Parameters.AddWithValue("@ctyp", Regel.CTyp)
            cmd.Parameters.AddWithValue("@cvalue", Regel.CValue)
            ' @ID is also added for the INSERT, which does not use it; SQL Server accepts unused
            ' parameters.
            cmd.Parameters.AddWithValue("@ID", Regel.ID)

            If Regel.ID <= 0 Then
                ' ExecuteScalar reads the single OUTPUT Inserted.ID value; the caller should store
                ' it in Regel.ID so that the next save updates the row.
                result = Convert.ToInt64(cmd.ExecuteScalar)
            Else
                cmd.ExecuteNonQuery()
                result = Regel.ID
            End If

        Catch ex As Exception
            result = -1
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Same insert-or-update rule as schreibeRegelDetail, applied to TRegelErg with ErgTyp and Pos:
    ''' an ID of zero or less inserts and returns the new key, any other ID updates and returns that
    ''' ID, and an error returns -1.
    ''' </summary>
    Public Overrides Function schreibeRegelErg(Regel As clsRegelErg) As Long
        Dim result As Long = 0

        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try

            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            If Regel.ID <= 0 Then
                cmd.CommandText = "INSERT INTO TRegelErg (refsName,ErgTyp,ErgValue,RegTyp,TargetDataKonfig,Pos) OUTPUT Inserted.ID VALUES " +
                                  "(@refsName,@ErgTyp,@ErgValue,@RegTyp,@TargetDataKonfig,@Pos)"
            Else
                cmd.CommandText = "UPDATE TRegelErg Set " +
                              "refsName=@refsName," +
                              "ErgTyp=@ErgTyp," +
                              "ErgValue=@ErgValue," +
                              "RegTyp=@RegTyp," +
                              "TargetDataKonfig=@TargetDataKonfig," +
                              "Pos=@Pos " +
                              "where ID=@ID"
            End If

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@refsName", Regel.refsName)
            cmd.Parameters.AddWithValue("@ErgTyp", Regel.ErgTyp)
            cmd.Parameters.AddWithValue("@ErgValue", Regel.ErgValue)
            cmd.Parameters.AddWithValue("@RegTyp", Regel.RegTyp)
            cmd.Parameters.AddWithValue("@TargetDataKonfig", Regel.TargetDataKonfig)
            cmd.Parameters.AddWithValue("@Pos", Regel.Pos)
            cmd.Parameters.AddWithValue("@ID", Regel.ID)

            If Regel.ID <= 0 Then
                result = Convert.ToInt64(cmd.ExecuteScalar)
            Else
                cmd.ExecuteNonQuery()
                result = Regel.ID
            End If


        Catch ex As Exception
            result = -1
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Tries the UPDATE by ID first and inserts only when no row was affected. It returns 0 when an
    ''' existing row was updated, 1 when a row was inserted, and -1 on error. The generated ID is
    ''' not returned, because ExecuteNonQuery discards the OUTPUT row. For example, an item with ID
    ''' 0 matches nothing, is inserted and yields 1.
    ''' </summary>
    Public Overrides Function schreibeRegelErgTry(Regel As clsRegelErg) As Long
        Dim result As Long = 0

        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try

            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.CommandText = "UPDATE TRegelErg Set " +
                              "refsName=@refsName," +
                              "ErgTyp=@ErgTyp," +
                              "ErgValue=@ErgValue," +
                              "RegTyp=@RegTyp," +
                              "TargetDataKonfig=@TargetDataKonfig," +
                              "Pos=@Pos " +
                              "where ID=@ID"

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@refsName", Regel.refsName)
            cmd.Parameters.AddWithValue("@ErgTyp", Regel.ErgTyp)
            cmd.Parameters.AddWithValue("@ErgValue", Regel.ErgValue)
            cmd.Parameters.AddWithValue("@RegTyp", Regel.RegTyp)
            cmd.Parameters.AddWithValue("@TargetDataKonfig", Regel.TargetDataKonfig)
            cmd.Parameters.AddWithValue("@Pos", Regel.Pos)
            cmd.Parameters.AddWithValue("@ID", Regel.ID)

            ' The same command and parameters are reused for the INSERT, so only the text changes;
            ' @ID stays bound but unused.
            If cmd.ExecuteNonQuery() = 0 Then
                cmd.CommandText = "INSERT INTO TRegelErg (refsName,ErgTyp,ErgValue,RegTyp,TargetDataKonfig,Pos) OUTPUT Inserted.ID VALUES " +
                               "(@refsName,@ErgTyp,@ErgValue,@RegTyp,@TargetDataKonfig,@Pos)"
                cmd.ExecuteNonQuery()
                result = 1
            End If

        Catch ex As Exception
            result = -1
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Despite the method name, the row is matched by ID, not by refsName. It updates the row when
    ''' it exists and otherwise inserts a new row without reading its key back. It returns 0 in both
    ''' of those cases and -1 on error, so the new ID is never available to the caller.
    ''' </summary>
    Public Overrides Function schreibeRegelDetailBySName(Regel As clsRegelDetail) As Long
        Dim result As Long = 0

        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try

            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.CommandText = "UPDATE TRegelDetail Set " +
                              "refsName=@refsName," +
                              "Operator=@Operator," +
                              "refdatakonfig=@refdatakonfig," +
                              "ctyp=@ctyp," +
                              "cvalue=@cvalue " +
                              "where ID=@ID"

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@refsName", Regel.refsName)
            cmd.Parameters.AddWithValue("@Operator", Regel.COperator)
            cmd.Parameters.AddWithValue("@refdatakonfig", Regel.refDataKonfig)
            cmd.Parameters.AddWithValue("@ctyp", Regel.CTyp)
            cmd.Parameters.AddWithValue("@cvalue", Regel.CValue)
            cmd.Parameters.AddWithValue("@ID", Regel.ID)

            ' A row count of zero, for example for an item with ID 0, switches the same command to
            ' the INSERT form.
            If cmd.ExecuteNonQuery() = 0 Then
                cmd.CommandText = "INSERT INTO TRegelDetail (refsName,Operator,refdatakonfig,ctyp,cvalue) VALUES " +
                                "(@refsName,@Operator,@refdatakonfig,@ctyp,@cvalue)"
                cmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            result = -1
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes a rule with all of its detail and result rows, identified by name.
    ''' </summary>
    Public Overrides Sub LoescheRegel(sName As String)

        Dim cmd As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try
            ' Both child deletes log their own errors and do not throw, so the TREGEL row is
            ' removed only when no child rows remain; nothing ties the three statements into one
            ' transaction.
            LoescheRegelDetail(sName)
            LoescheRegelErg(sName)

            ' The parent's connection is opened only after both child deletes have opened and
            ' released their own connections.
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)

            ' The NOT EXISTS guards keep the rule row while any child row still refers to it. For
            ' example, if deleting detail rows failed and 3 remain, no TREGEL row is deleted and
            ' ExecuteNonQuery simply reports 0.
            cmd.CommandText = "DELETE FROM TREGEL WHERE sName=@sName" +
                              " AND NOT EXISTS (SELECT 1 FROM TREGELDETAIL WHERE refsName=@sName)" +
                              " AND NOT EXISTS (SELECT 1 FROM TREGELERG WHERE refsName=@sName)"
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dbReader)
        End Try
    End Sub


End Class
