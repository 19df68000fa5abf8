' Saves rule records and S7 controller configuration to SQL Server through the config connection,
' and loads the S7 configuration back. The write methods mostly upsert: an UPDATE keyed by sName
' (or by refsName and refDK) runs first, and an INSERT with the same parameters follows only when
' no row was affected. Loading walks three levels: LoadS7 reads each TS7Base row and passes its
' sName to LoadS7WriteConfig and LoadS7ReadBase, and LoadS7ReadBase calls LoadS7ReadConfig once
' per DB number, setting Parent on every child. Every method gets its own connection from
' GetNewSqlConnection, logs exceptions through LogError instead of rethrowing, and calls
' ReleaseSQLObjects in Finally; the write methods return 1 on success and 0 after a logged
' failure.
Imports PelnoVia

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

#Region "Regeln"

    ''' <summary>
    ''' Upserts one rule by sName, then writes each detail through schreibeRegelDetailBySName and
    ''' each result through schreibeRegelErgTry, ignoring what they return. Unlike schreibeRegel, it
    ''' sets no refsName on the children and deletes no child rows, so rows missing from the
    ''' in-memory lists stay in the database.
    ''' </summary>
    Public Overrides Function schreibeRegelBySName(Regel As clsRegel) As Integer

        Dim comm As New SqlClient.SqlCommand
        Try
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            ' sName is only used in the WHERE clause, so this method never renames a rule; every
            ' row carrying that sName is updated.
            comm.CommandText = "UPDATE TRegel SET BOperator=@BOperator,TTargetDataKonfig=@TTargetDataKonfig,TTyp=@TTyp,TValue=@TValue,FTargetDataKonfig=@FTargetDataKonfig,FTyp=@FTyp,FValue=@FValue,IstAktiv=@IstAktiv,TriggerAlways=@TriggerAlways where sName=@sName"

            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@sName", Regel.sName)
            comm.Parameters.AddWithValue("@BOperator", Regel.BOperator)
            comm.Parameters.AddWithValue("@TTargetDataKonfig", Regel.TTargetDataKonfig)
            comm.Parameters.AddWithValue("@TTyp", Regel.TTyp)
            comm.Parameters.AddWithValue("@TValue", Regel.TValue)
            comm.Parameters.AddWithValue("@FTargetDataKonfig", Regel.FTargetDataKonfig)
            comm.Parameters.AddWithValue("@FTyp", Regel.FTyp)
            comm.Parameters.AddWithValue("@FValue", Regel.FValue)
            comm.Parameters.AddWithValue("@IstAktiv", Regel.IstAktiv)
            comm.Parameters.AddWithValue("@TriggerAlways", Regel.TriggerAlways)

            ' ExecuteNonQuery returns the affected row count, and 0 means no row has this sName
            ' yet. The parameters already added are reused unchanged for the INSERT.
            If comm.ExecuteNonQuery = 0 Then
                comm.CommandText = "INSERT INTO TRegel (sName,BOperator,TTargetDataKonfig,TTyp,TValue,FTargetDataKonfig,FTyp,FValue,IstAktiv,TriggerAlways) VALUES (@sName,@BOperator,@TTargetDataKonfig,@TTyp,@TValue,@FTargetDataKonfig,@FTyp,@FValue,@IstAktiv,@TriggerAlways)"
                comm.ExecuteNonQuery()
            End If

            ' Children are written only after the rule row exists, whether it was updated or
            ' inserted.
            For Each dt As clsRegelDetail In Regel.RegelDetails
                schreibeRegelDetailBySName(dt)
            Next

            For Each dt As clsRegelErg In Regel.RegelErg
                schreibeRegelErgTry(dt)
            Next

            Return 1

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Regel.ID decides the path. A value of 0 or less means a new rule: it is inserted, the new ID
    ''' is stored back on Regel, and every child is written. Otherwise the rule is updated by sName,
    ''' and each child table is synchronised so it holds only the rows written from the current
    ''' lists.
    ''' </summary>
    Public Overrides Function schreibeRegel(Regel As clsRegel) As Integer
        Dim comm As New SqlClient.SqlCommand
        Try
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            If Regel.ID <= 0 Then
                ' Applies only to new rules. The first "!" is stripped, and the rule is saved
                ' under the shorter name. A boolean DataKonfig with history 1 is also created
                ' under that name, with every remaining "!" removed from its bez. For example,
                ' "!!Alarm" yields sName "!Alarm" and bez "Alarm".
                If Regel.sName.StartsWith("!") Then
                    Regel.sName = Regel.sName.Remove(0, 1)
                    schreibeDataKonfigBySNameWithoutReload(New clsDataKonfig With {.sName = Regel.sName,
                                                                                   .bez = Regel.sName.Replace("!", ""),
                                                                                   .valuetyp = clsDataKonfig.DataKonfigTyp._Bool,
                                                                                   .history = 1})
                End If
                ' OUTPUT Inserted.ID returns the new identity value as a one-row result, which
                ' ExecuteScalar reads below.
                comm.CommandText = "INSERT INTO TRegel (sName,BOperator,TTargetDataKonfig,TTyp,TValue,FTargetDataKonfig,FTyp,FValue,IstAktiv,TriggerAlways) output Inserted.ID VALUES (@sName,@BOperator,@TTargetDataKonfig,@TTyp,@TValue,@FTargetDataKonfig,@FTyp,@FValue,@IstAktiv,@TriggerAlways)"
            Else
                ' Existing rules are matched by sName, not by Regel.ID, so changing the name of a
                ' loaded rule hits no row here.
                comm.CommandText = "UPDATE TRegel SET BOperator=@BOperator,TTargetDataKonfig=@TTargetDataKonfig,TTyp=@TTyp,TValue=@TValue,FTargetDataKonfig=@FTargetDataKonfig,FTyp=@FTyp,FValue=@FValue,IstAktiv=@IstAktiv,TriggerAlways=@TriggerAlways where sName=@sName"
            End If

            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@sName", Regel.sName)
            comm.Parameters.AddWithValue("@BOperator", Regel.BOperator)
            comm.Parameters.AddWithValue("@TTargetDataKonfig", Regel.TTargetDataKonfig)
            comm.Parameters.AddWithValue("@TTyp", Regel.TTyp)
            comm.Parameters.AddWithValue("@TValue", Regel.TValue)
            comm.Parameters.AddWithValue("@FTargetDataKonfig", Regel.FTargetDataKonfig)
            comm.Parameters.AddWithValue("@FTyp", Regel.FTyp)
            comm.Parameters.AddWithValue("@FValue", Regel.FValue)
            comm.Parameters.AddWithValue("@IstAktiv", Regel.IstAktiv)
            comm.Parameters.AddWithValue("@TriggerAlways", Regel.TriggerAlways)

            If Regel.ID <= 0 Then
                ' This is the same ID test as above, so the INSERT…OUTPUT text is paired with
                ' ExecuteScalar. Convert.ToInt64 accepts the returned identity in whatever numeric
                ' type the column uses.
                Regel.ID = Convert.ToInt64(comm.ExecuteScalar)

                ' New children are linked to the rule through refsName, taken after any "!" was
                ' stripped. Each child's ID is overwritten with whatever schreibeRegelDetail or
                ' schreibeRegelErg returns.
                For Each de As clsRegelDetail In Regel.RegelDetails
                    de.refsName = Regel.sName
                    de.ID = schreibeRegelDetail(de)
                Next
                For Each de As clsRegelErg In Regel.RegelErg
                    de.refsName = Regel.sName
                    de.ID = schreibeRegelErg(de)
                Next
            Else
                comm.ExecuteNonQuery()

                ' The delete only runs when the list is non-empty. Saving a rule with no details
                ' therefore leaves its old TRegelDetail rows in place rather than removing them.
                If Regel.RegelDetails.Count > 0 Then
                    Dim idwhere As String = ""

                    If IsNothing(comm) Then comm = New SqlClient.SqlCommand
                    ' Clearing drops the rule parameters, so the same command can carry the DELETE
                    ' with @refsName and one @ID parameter per kept child.
                    comm.Parameters.Clear()
                    comm.Parameters.AddWithValue("@refsName", Regel.sName)

                    ' Each detail is written first, and every one that gets a positive ID is
                    ' excluded from the delete. Parameter names use the list index, so they stay
                    ' unique. For example, details at index 0 and 2 with IDs 15 and 17 give
                    ' "DELETE FROM TRegelDetail WHERE refsName=@refsName AND ID!=@ID0 AND
                    ' ID!=@ID2". A detail whose write returns 0 or less adds no exclusion.
                    For Each de As clsRegelDetail In Regel.RegelDetails
                        de.refsName = Regel.sName
                        de.ID = schreibeRegelDetail(de)

                        If de.ID > 0 Then
                            Dim id As Integer = Regel.RegelDetails.IndexOf(de)
                            idwhere &= " AND ID!=@ID" & id

                            comm.Parameters.AddWithValue("@ID" & id, de.ID) 'Damit die ParameterZählung passt
                        End If
                    Next

                    ' Removes every detail row of this rule except those just written, so the
                    ' table ends up matching the list.
                    comm.CommandText = "DELETE FROM TRegelDetail WHERE refsName=@refsName" & idwhere
                    comm.ExecuteNonQuery()
                End If

                ' Same write-then-delete synchronisation as above, applied to TRegelErg with the
                ' result list.
                If Regel.RegelErg.Count > 0 Then
                    Dim idwhere As String = ""

                    If IsNothing(comm) Then comm = New SqlClient.SqlCommand
                    comm.Parameters.Clear()
                    comm.Parameters.AddWithValue("@refsName", Regel.sName)

                    For Each de As clsRegelErg In Regel.RegelErg
                        de.refsName = Regel.sName
                        de.ID = schreibeRegelErg(de)

                        If de.ID > 0 Then
                            Dim id As Integer = Regel.RegelErg.IndexOf(de)
                            idwhere &= " AND ID!=@ID" & id

                            comm.Parameters.AddWithValue("@ID" & id, de.ID) 'Damit die ParameterZählung passt
                        End If
                    Next

                    ' Deletes result rows of this rule whose IDs were not returned for the current
                    ' list.
                    comm.CommandText = "DELETE FROM TRegelErg WHERE refsName=@refsName" & idwhere
                    comm.ExecuteNonQuery()
                End If
            End If

            Return 1

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, Nothing)
        End Try

        Return 0
    End Function
#End Region

#Region "S7"

    ''' <summary>
    ''' Builds one clsConfigS7Base per TS7Base row. Each nullable column is copied only when it is
    ''' not DBNull, so the object's default stays otherwise. The child loads run while this reader
    ''' is still open, each through its own GetNewSqlConnection call. If an exception occurs, the
    ''' list returned holds the controllers read before it.
    ''' </summary>
    Public Overrides Function LoadS7() As ObjectModel.ObservableCollection(Of clsConfigS7Base)

        Dim tmpRegelliste As New ObjectModel.ObservableCollection(Of clsConfigS7Base)

        Dim comm As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader = Nothing
        Try
            comm.CommandText = "SELECT * FROM TS7Base"
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            reader = comm.ExecuteReader

            Do While reader.Read

                Dim tmp As New clsConfigS7Base
                ' ID is converted without a DBNull check; a null ID throws, and loading stops with
                ' the rows read so far.
                tmp.ID = Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("SNAME")) Then
                    tmp.sName = reader("SNAME").ToString
                End If
                If Not IsDBNull(reader("IP")) Then
                    tmp.IP = reader("IP").ToString
                End If
                If Not IsDBNull(reader("RACK")) Then
                    ' Numeric columns go through ToString and Convert.ToInt32, so the stored value
                    ' must format as an integer; text such as "1.5" raises a FormatException that
                    ' ends the loop.
                    tmp.Rack = Convert.ToInt32(reader("RACK").ToString)
                End If
                If Not IsDBNull(reader("SLOT")) Then
                    tmp.Slot = Convert.ToInt32(reader("SLOT").ToString)
                End If
                If Not IsDBNull(reader("READINTERVAL")) Then
                    tmp.ReadInterval = Convert.ToInt32(reader("READINTERVAL").ToString)
                End If
                If Not IsDBNull(reader("ISTAKTIV")) Then
                    tmp.istAktiv = Convert.ToInt32(reader("ISTAKTIV").ToString)
                End If

                ' Children are looked up by this controller's sName, and each gets tmp as its
                ' Parent. If SNAME was DBNull, the default sName is used for the lookup.
                tmp.WriteConfigs = LoadS7WriteConfig(tmp.sName, tmp)
                tmp.ReadConfigs = LoadS7ReadBase(tmp.sName, tmp)

                tmpRegelliste.Add(tmp)
            Loop

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, reader)
        End Try

        Return tmpRegelliste
    End Function

    ''' <summary>
    ''' Returns the write entries whose refsname matches, with Parent set to the given controller.
    ''' Parent is passed ByRef but never reassigned here.
    ''' </summary>
    Public Overrides Function LoadS7WriteConfig(refsname As String, ByRef Parent As clsConfigS7Base) As ObjectModel.ObservableCollection(Of clsConfigS7WriteConfig)

        Dim tmpRegelliste As New ObjectModel.ObservableCollection(Of clsConfigS7WriteConfig)

        Dim comm As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader = Nothing
        Try
            comm.CommandText = "SELECT * FROM TS7WriteConfigs where refsname=@refsname"
            comm.Parameters.AddWithValue("@refsname", refsname)
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            reader = comm.ExecuteReader

            Do While reader.Read

                Dim tmp As New clsConfigS7WriteConfig
                tmp.ID = Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("REFSNAME")) Then
                    tmp.refsName = reader("REFSNAME").ToString
                End If
                If Not IsDBNull(reader("REFDK")) Then
                    ' REFDK fills refDKsName. Together with refsName, it forms the key that
                    ' schreibeS7WriteConfig uses to match existing rows.
                    tmp.refDKsName = reader("REFDK").ToString
                End If
                If Not IsDBNull(reader("DBNUMBER")) Then
                    tmp.DBNumber = Convert.ToInt32(reader("DBNUMBER").ToString)
                End If
                If Not IsDBNull(reader("MPOSITION")) Then
                    tmp.Position = Convert.ToInt32(reader("MPOSITION").ToString)
                End If
                If Not IsDBNull(reader("BITPOSITION")) Then
                    tmp.BitPosition = Convert.ToInt32(reader("BITPOSITION").ToString)
                End If
                If Not IsDBNull(reader("TYP")) Then
                    tmp.Typ = Convert.ToInt32(reader("TYP").ToString)
                End If
                If Not IsDBNull(reader("ISTAKTIV")) Then
                    tmp.istAktiv = Convert.ToInt32(reader("ISTAKTIV").ToString)
                End If
                tmp.Parent = Parent

                tmpRegelliste.Add(tmp)
            Loop

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, reader)
        End Try

        Return tmpRegelliste
    End Function

    ''' <summary>
    ''' Each TS7Base controller can have several read blocks here, one row per DBNUMBER, and each
    ''' block loads its own sub-configurations.
    ''' </summary>
    Public Overrides Function LoadS7ReadBase(refsname As String, ByRef Parent As clsConfigS7Base) As ObjectModel.ObservableCollection(Of clsConfigS7ReadMainConfig)

        Dim tmpRegelliste As New ObjectModel.ObservableCollection(Of clsConfigS7ReadMainConfig)

        Dim comm As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader = Nothing
        Try
            comm.CommandText = "SELECT * FROM TS7ReadBase where refsname=@refsname"
            comm.Parameters.AddWithValue("@refsname", refsname)
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            reader = comm.ExecuteReader

            Do While reader.Read

                Dim tmp As New clsConfigS7ReadMainConfig
                tmp.ID = Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("REFSNAME")) Then
                    tmp.refsName = reader("REFSNAME").ToString
                End If
                If Not IsDBNull(reader("DBNUMBER")) Then
                    tmp.DBNumber = Convert.ToInt32(reader("DBNUMBER").ToString)
                End If
                If Not IsDBNull(reader("BUFFERSIZE")) Then
                    tmp.BufferSize = Convert.ToInt32(reader("BUFFERSIZE").ToString)
                End If
                If Not IsDBNull(reader("ISTAKTIV")) Then
                    tmp.istAktiv = Convert.ToInt32(reader("ISTAKTIV").ToString)
                End If
                ' The filter uses the refsName and DBNumber just read from this row. A null
                ' DBNUMBER leaves the default DBNumber, which then selects the sub-rows.
                tmp.ReadSubConfigs = LoadS7ReadConfig(tmp.refsName,
                                                      tmp.DBNumber, tmp)

                tmp.Parent = Parent

                tmpRegelliste.Add(tmp)
            Loop

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, reader)
        End Try

        Return tmpRegelliste
    End Function

    ''' <summary>
    ''' Filters on both refsname and refdbnumber, so the result holds only the entries of one DB
    ''' block of one controller.
    ''' </summary>
    Public Overrides Function LoadS7ReadConfig(refsname As String, refdbnumber As Integer, ByRef Parent As clsConfigS7ReadMainConfig) As ObjectModel.ObservableCollection(Of clsConfigS7ReadSubConfig)

        Dim tmpRegelliste As New ObjectModel.ObservableCollection(Of clsConfigS7ReadSubConfig)

        Dim comm As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader = Nothing
        Try
            comm.CommandText = "SELECT * FROM TS7ReadConfigs where refsname=@refsname AND refdbnumber=@refdbnumber"
            comm.Parameters.AddWithValue("@refsname", refsname)
            comm.Parameters.AddWithValue("@refdbnumber", refdbnumber)
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            reader = comm.ExecuteReader

            Do While reader.Read

                Dim tmp As New clsConfigS7ReadSubConfig
                tmp.ID = Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("REFSNAME")) Then
                    tmp.refsName = reader("REFSNAME").ToString
                End If
                If Not IsDBNull(reader("REFDBNUMBER")) Then
                    tmp.refDBNumber = Convert.ToInt32(reader("REFDBNUMBER").ToString)
                End If
                If Not IsDBNull(reader("MPOSITION")) Then
                    tmp.Position = Convert.ToInt32(reader("MPOSITION").ToString)
                End If
                If Not IsDBNull(reader("BITPOSITION")) Then
                    tmp.BitPosition = Convert.ToInt32(reader("BITPOSITION").ToString)
                End If
                If Not IsDBNull(reader("TYP")) Then
                    tmp.Typ = Convert.ToInt32(reader("TYP").ToString)
                End If
                If Not IsDBNull(reader("REFDK")) Then
                    tmp.refDKsName = reader("REFDK").ToString
                End If
                If Not IsDBNull(reader("ISTAKTIV")) Then
                    tmp.istAktiv = Convert.ToInt32(reader("ISTAKTIV").ToString)
                End If
                tmp.Parent = Parent

                tmpRegelliste.Add(tmp)
            Loop

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, reader)
        End Try

        Return tmpRegelliste
    End Function

    ''' <summary>
    ''' Upserts the controller row by sName, then replaces its write, read-block and read-sub rows
    ''' with the in-memory lists. Returns 1 only if both rewrite calls succeed.
    ''' </summary>
    Public Overrides Function schreibeS7BySName(S7Main As clsConfigS7Base) As Integer

        Dim comm As New SqlClient.SqlCommand
        Try
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            comm.CommandText = "UPDATE TS7Base SET ip=@ip,rack=@rack,slot=@slot,readinterval=@readinterval,istaktiv=@istaktiv where sName=@sName"
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@ip", S7Main.IP)
            comm.Parameters.AddWithValue("@rack", S7Main.Rack)
            comm.Parameters.AddWithValue("@slot", S7Main.Slot)
            comm.Parameters.AddWithValue("@readinterval", S7Main.ReadInterval)
            comm.Parameters.AddWithValue("@istaktiv", S7Main.istAktiv)
            comm.Parameters.AddWithValue("@sName", S7Main.sName)
            ' No row was updated, so the controller is new and is inserted with the parameters
            ' already set.
            If comm.ExecuteNonQuery = 0 Then
                comm.CommandText = "INSERT INTO TS7Base (sname, ip, rack, slot, readinterval, istaktiv) VALUES (@sname, @ip, @rack, @slot, @readinterval, @istaktiv)"
                comm.ExecuteNonQuery()
            End If

            ' Child rows are deleted and then rewritten from the in-memory lists, so the tables
            ' end up holding exactly those lists. The rewrite methods catch and log their own
            ' errors and return 0, and this method then returns 0 as well; rows deleted before a
            ' failed rewrite are not restored.
            comm.CommandText = "DELETE FROM TS7WriteConfigs where refsName=@sName"
            comm.ExecuteNonQuery()
            ' An early Return 0 still runs Finally, so the connection is released on this path
            ' too.
            If schreibeS7WriteConfig(S7Main.WriteConfigs) = 0 Then Return 0

            comm.CommandText = "DELETE FROM TS7ReadBase where refsName=@sName"
            comm.ExecuteNonQuery()
            ' Sub-configuration rows are removed for the whole controller, across all refdbnumber
            ' values, not per DB block.
            comm.CommandText = "DELETE FROM TS7ReadConfigs where refsName=@sName"
            comm.ExecuteNonQuery()
            If schreibeS7ReadBase(S7Main.ReadConfigs) = 0 Then Return 0

            Return 1

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Upserts each write entry, matched by refsName and refDK, and inserts it when the UPDATE
    ''' affects no row. An empty collection returns 1 without running any statement. An exception
    ''' stops the loop: entries already written stay in place, and 0 is returned.
    ''' </summary>
    Public Overrides Function schreibeS7WriteConfig(WriteConfigs As ObjectModel.ObservableCollection(Of clsConfigS7WriteConfig)) As Integer
        Dim comm As New SqlClient.SqlCommand
        Try
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            Dim update As String = "UPDATE TS7WriteConfigs SET dbnumber=@dbnumber,mposition=@mposition,bitposition=@bitposition,typ=@typ,istaktiv=@istaktiv where refsName=@refsName and refDK=@refDK"
            Dim insert As String = "INSERT INTO TS7WriteConfigs (refsName,refDK,dbnumber,mposition,bitposition,typ,istaktiv) VALUES (@refsName,@refDK,@dbnumber,@mposition,@bitposition,@typ,@istaktiv)"

            For Each ds As clsConfigS7WriteConfig In WriteConfigs
                ' The text is reset to the UPDATE every pass because the previous entry may have
                ' left it set to the INSERT. Parameters are cleared because AddWithValue would
                ' otherwise add duplicate names.
                comm.CommandText = update
                comm.Parameters.Clear()
                comm.Parameters.AddWithValue("@dbnumber", ds.DBNumber)
                comm.Parameters.AddWithValue("@mposition", ds.Position)
                comm.Parameters.AddWithValue("@bitposition", ds.BitPosition)
                comm.Parameters.AddWithValue("@typ", ds.Typ)
                comm.Parameters.AddWithValue("@istaktiv", ds.istAktiv)
                comm.Parameters.AddWithValue("@refsName", ds.refsName)
                comm.Parameters.AddWithValue("@refDK", ds.refDKsName)

                If comm.ExecuteNonQuery = 0 Then
                    comm.CommandText = insert
                    comm.ExecuteNonQuery()
                End If
            Next

            Return 1

        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, Nothing)
        End Try

        Return 0
    End Function

#End Region

End Class
