' Saves and deletes rule rows (TREGEL), detail rows (TREGELDETAIL) and result rows (TREGELERG) in
' a Firebird configuration database, and loads S7 base configurations together with their read and
' write configs. Every method opens its own connection with GetNewFBConnection(ConfigConnection),
' binds values as named parameters, and releases the command, connection and any reader in Finally
' through ReleaseFBObjects. Exceptions are caught and passed to LogError instead of being thrown,
' so callers learn of failure only from return values such as -1 or 0. Child rows link to their
' rule through refsName matching the rule's sName, not through its ID, so schreibeRegel writes the
' rule first and then stamps that name on each child before saving it, and LoescheRegel removes
' the children before the parent.
Imports System.Collections.ObjectModel
Imports System.Net.Mail
Imports System.Text
Imports FirebirdSql.Data.FirebirdClient
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

#Region "RegelErg/RegelDetail"

    ''' <summary>
    ''' Deletes one result row by its primary key; an ID that matches no row deletes nothing and is
    ''' not reported.
    ''' </summary>
    Public Overrides Sub LoescheRegelErg(ByVal ID As Long)
        Dim comm As New FbCommand
        Try
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            comm.CommandText = "DELETE FROM TREGELERG WHERE ID=@ID"
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@ID", ID)
            comm.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally

            ReleaseFBObjects(comm.Connection, comm, Nothing)

        End Try
    End Sub

    ''' <summary>
    ''' Deletes every detail row whose refsName equals sName, so all details of one rule go in one
    ''' statement; an unmatched name deletes nothing.
    ''' </summary>
    Public Overrides Sub LoescheRegelDetail(ByVal sName As String)
        Dim comm As New FbCommand
        Try
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            comm.CommandText = "DELETE FROM TREGELDETAIL WHERE refsName=@sName"
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@sName", sName)
            comm.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally

            ReleaseFBObjects(comm.Connection, comm, Nothing)

        End Try
    End Sub

    ''' <summary>
    ''' This LoescheRegelErg overload is keyed by rule name rather than row ID and removes every
    ''' result row linked to that rule.
    ''' </summary>
    Public Overrides Sub LoescheRegelErg(ByVal sName As String)
        Dim comm As New FbCommand
        Try
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            comm.CommandText = "DELETE FROM TREGELERG WHERE refsName=@sName"
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@sName", sName)
            comm.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally

            ReleaseFBObjects(comm.Connection, comm, Nothing)

        End Try
    End Sub

    ''' <summary>
    ''' Inserts when Regel.ID is zero or negative and otherwise updates the row with that ID. It
    ''' returns the new ID from the RETURNING clause, the unchanged ID after an update, or -1 when
    ''' anything throws, and callers store this value back into the detail's ID. An update whose ID
    ''' no longer exists changes nothing but still returns that ID.
    ''' </summary>
    Public Overrides Function schreibeRegelDetail(ByVal Regel As clsRegelDetail) As Long
        Dim LastInsertId As Long = 0
        Dim comm As New FbCommand
        Try
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            If Regel.ID <= 0 Then
                comm.CommandText = "INSERT INTO TRegelDetail (refsName,Operator,refdatakonfig,ctyp,cvalue) VALUES (@refsName,@Operator,@refdatakonfig,@ctyp,@cvalue) returning ID"
            Else
                comm.CommandText = "UPDATE TRegelDetail Set refsName=@refsName,Operator=@Operator,refdatakonfig=@refdatakonfig,ctyp=@ctyp,cvalue=@cvalue where ID=@ID"

            End If

            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@refsName", Regel.refsName)
            comm.Parameters.AddWithValue("@Operator", Regel.COperator)
            comm.Parameters.AddWithValue("@refdatakonfig", Regel.refDataKonfig)
            comm.Parameters.AddWithValue("@ctyp", Regel.CTyp)
            comm.Parameters.AddWithValue("@cvalue", Regel.CValue)
            ' @ID is bound on both paths, although the INSERT text never refers to it.
            comm.Parameters.AddWithValue("@ID", Regel.ID)
            If Regel.ID <= 0 Then

                ' ExecuteScalar yields the value produced by 'returning ID', and Convert.ToInt64
                ' turns it into the Long result.
                LastInsertId = System.Convert.ToInt64(comm.ExecuteScalar())
            Else
                comm.ExecuteNonQuery()
                LastInsertId = Regel.ID
            End If
        Catch ex As Exception
            LastInsertId = -1
            LogError(ex, True, False)
        Finally

            ReleaseFBObjects(comm.Connection, comm, Nothing)

        End Try
        Return LastInsertId
    End Function

    ''' <summary>
    ''' Follows the same insert-or-update scheme as schreibeRegelDetail for result rows, including
    ''' Pos, and returns the new ID, the existing ID, or -1 on error.
    ''' </summary>
    Public Overrides Function schreibeRegelErg(ByVal Regel As clsRegelErg) As Long
        Dim LastInsertId As Long = 0
        Dim comm As New FbCommand
        Try
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            If Regel.ID <= 0 Then
                comm.CommandText = "INSERT INTO TRegelErg (refsName,ErgTyp,ErgValue,RegTyp,TargetDataKonfig,Pos) VALUES (@refsName,@ErgTyp,@ErgValue,@RegTyp,@TargetDataKonfig,@Pos) returning ID"
            Else
                comm.CommandText = "UPDATE TRegelErg Set refsName=@refsName,ErgTyp=@ErgTyp,ErgValue=@ErgValue,RegTyp=@RegTyp,TargetDataKonfig=@TargetDataKonfig,Pos=@Pos where ID=@ID"

            End If

            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@refsName", Regel.refsName)
            comm.Parameters.AddWithValue("@ErgTyp", Regel.ErgTyp)
            comm.Parameters.AddWithValue("@ErgValue", Regel.ErgValue)
            comm.Parameters.AddWithValue("@RegTyp", Regel.RegTyp)
            comm.Parameters.AddWithValue("@TargetDataKonfig", Regel.TargetDataKonfig)
            comm.Parameters.AddWithValue("@Pos", Regel.Pos)
            comm.Parameters.AddWithValue("@ID", Regel.ID)
            If Regel.ID <= 0 Then
                LastInsertId = System.Convert.ToInt64(comm.ExecuteScalar())
            Else
                comm.ExecuteNonQuery()
                LastInsertId = Regel.ID
            End If
        Catch ex As Exception
            LastInsertId = -1
            LogError(ex, True, False)
        Finally

            ReleaseFBObjects(comm.Connection, comm, Nothing)

        End Try
        Return LastInsertId
    End Function

    ''' <summary>
    ''' Upsert by row ID: it tries the UPDATE first and inserts only when no row matched, so a stale
    ''' or zero ID produces a new row. It returns 1 after an insert, 0 when the update hit an
    ''' existing row, and -1 on error. The generated ID is not read back, and Regel.ID stays
    ''' unchanged.
    ''' </summary>
    Public Overrides Function schreibeRegelErgTry(ByVal Regel As clsRegelErg) As Long
        Dim LastInsertId As Long = 0
        Dim comm As New FbCommand
        Try
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)


            comm.CommandText = "UPDATE TRegelErg Set refsName=@refsName,ErgTyp=@ErgTyp,ErgValue=@ErgValue,RegTyp=@RegTyp,TargetDataKonfig=@TargetDataKonfig,Pos=@Pos where ID=@ID"

            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@refsName", Regel.refsName)
            comm.Parameters.AddWithValue("@ErgTyp", Regel.ErgTyp)
            comm.Parameters.AddWithValue("@ErgValue", Regel.ErgValue)
            comm.Parameters.AddWithValue("@RegTyp", Regel.RegTyp)
            comm.Parameters.AddWithValue("@TargetDataKonfig", Regel.TargetDataKonfig)
            comm.Parameters.AddWithValue("@Pos", Regel.Pos)
            comm.Parameters.AddWithValue("@ID", Regel.ID)
            ' ExecuteNonQuery returns the number of affected rows, and 0 means no row has this ID.
            ' The same parameter collection is reused for the INSERT.
            If comm.ExecuteNonQuery = 0 Then
                comm.CommandText = "INSERT INTO TRegelErg (refsName,ErgTyp,ErgValue,RegTyp,TargetDataKonfig,Pos) VALUES (@refsName,@ErgTyp,@ErgValue,@RegTyp,@TargetDataKonfig,@Pos) returning ID"
                comm.ExecuteNonQuery()
                LastInsertId = 1
            End If
        Catch ex As Exception
            LastInsertId = -1
            LogError(ex, True, False)
        Finally

            ReleaseFBObjects(comm.Connection, comm, Nothing)

        End Try
        Return LastInsertId
    End Function

    ''' <summary>
    ''' Runs update-then-insert for one detail row, matched on ID rather than on sName. It returns 0
    ''' both after an update and after an insert, and -1 only on error, so the result never carries
    ''' the row ID.
    ''' </summary>
    Public Overrides Function schreibeRegelDetailBySName(ByVal Regel As clsRegelDetail) As Long
        Dim LastInsertId As Long = 0
        Dim comm As New FbCommand
        Try
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            comm.CommandText = "UPDATE TRegelDetail Set refsName=@refsName,Operator=@Operator,refdatakonfig=@refdatakonfig,ctyp=@ctyp,cvalue=@cvalue where ID=@ID"

            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@refsName", Regel.refsName)
            comm.Parameters.AddWithValue("@Operator", Regel.COperator)
            comm.Parameters.AddWithValue("@refdatakonfig", Regel.refDataKonfig)
            comm.Parameters.AddWithValue("@ctyp", Regel.CTyp)
            comm.Parameters.AddWithValue("@cvalue", Regel.CValue)
            comm.Parameters.AddWithValue("@ID", Regel.ID)
            If comm.ExecuteNonQuery = 0 Then
                comm.CommandText = "INSERT INTO TRegelDetail (refsName,Operator,refdatakonfig,ctyp,cvalue) VALUES (@refsName,@Operator,@refdatakonfig,@ctyp,@cvalue)"
                comm.ExecuteNonQuery()
            End If
        Catch ex As Exception
            LastInsertId = -1
            LogError(ex, True, False)
        Finally

            ReleaseFBObjects(comm.Connection, comm, Nothing)

        End Try
        Return LastInsertId
    End Function

#End Region

#Region "Regel"

    ''' <summary>
    ''' Removes a rule and all rows linked to it by name. With an unknown name, all three statements
    ''' delete nothing and no error is raised.
    ''' </summary>
    Public Overrides Sub LoescheRegel(ByVal sName As String)
        Dim comm As New FbCommand
        Try
            ' Details and results are deleted first, each through its own connection. Those calls
            ' log their own errors; the TREGEL row is deleted only when no child rows remain.
            LoescheRegelDetail(sName)
            LoescheRegelErg(sName)

            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@sName", sName)
            comm.CommandText = "DELETE FROM TREGEL WHERE sName=@sName" &
                               " AND NOT EXISTS (SELECT 1 FROM TREGELDETAIL WHERE refsName=@sName)" &
                               " AND NOT EXISTS (SELECT 1 FROM TREGELERG WHERE refsName=@sName)"
            comm.ExecuteNonQuery()


        Catch ex As Exception
            LogError(ex, True, False)
        Finally

            ReleaseFBObjects(comm.Connection, comm, Nothing)

        End Try
    End Sub

    ''' <summary>
    ''' Saves a rule keyed by name: it updates the TREGEL row whose sName matches, inserts the row
    ''' when none matches, and then upserts every detail and result through the ID-based helpers.
    ''' Children keep the refsName they already carry, and stale child rows are not removed. It
    ''' returns 1 on success and 0 when the rule statement throws; child failures are logged inside
    ''' the helpers and do not change the result.
    ''' </summary>
    Public Overrides Function schreibeRegelBySName(ByVal Regel As clsRegel) As Integer
        Dim comm As New FbCommand
        Try
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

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
            If comm.ExecuteNonQuery = 0 Then
                comm.CommandText = "INSERT INTO TRegel (sName,BOperator,TTargetDataKonfig,TTyp,TValue,FTargetDataKonfig,FTyp,FValue,IstAktiv,TriggerAlways) VALUES (@sName,@BOperator,@TTargetDataKonfig,@TTyp,@TValue,@FTargetDataKonfig,@FTyp,@FValue,@IstAktiv,@TriggerAlways)"
                comm.ExecuteNonQuery()
            End If
            ' Each child call opens its own connection, so a failing child does not undo the rule
            ' row or the children already written.
            For Each DX In Regel.RegelDetails
                schreibeRegelDetailBySName(DX)
            Next
            For Each DX In Regel.RegelErg
                schreibeRegelErgTry(DX)
            Next

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally

            ReleaseFBObjects(comm.Connection, comm, Nothing)

        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Saves a full rule. With ID &lt;= 0 it inserts the rule, stores the generated ID, and inserts
    ''' every detail and result under the rule's name. Otherwise it updates by sName, saves every
    ''' child, and deletes child rows of that name that are missing from the current lists. It
    ''' returns 1 on success and 0 after a logged exception, and it changes Regel and its children
    ''' in place.
    ''' </summary>
    Public Overrides Function schreibeRegel(ByVal Regel As clsRegel) As Integer
        Dim comm As New FbCommand
        Try
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            If Regel.ID <= 0 Then
                If Regel.sName.StartsWith("!") Then
                    ' Output Variable soll angelegt werden
                    Regel.sName = Regel.sName.Remove(0, 1)
                    Dim a_dataKon As New clsDataKonfig
                    a_dataKon.sName = Regel.sName
                    ' Remove(0, 1) drops only the first '!', so Replace strips any further ones
                    ' for the display text; '!!X' gives sName '!X' and bez 'X'.
                    a_dataKon.bez = Regel.sName.Replace("!", "")
                    a_dataKon.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
                    a_dataKon.history = 1
                    schreibeDataKonfigBySNameWithoutReload(a_dataKon)
                End If
                comm.CommandText = "INSERT INTO TRegel (sName,BOperator,TTargetDataKonfig,TTyp,TValue,FTargetDataKonfig,FTyp,FValue,IstAktiv,TriggerAlways) VALUES (@sName,@BOperator,@TTargetDataKonfig,@TTyp,@TValue,@FTargetDataKonfig,@FTyp,@FValue,@IstAktiv,@TriggerAlways) returning ID"
            Else
                ' The update matches on sName, not on ID, so a rule cannot be renamed through this
                ' path; the ID only chooses between insert and update.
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
                ' Children are written only after the rule row exists. Each child takes refsName
                ' from the rule name, which may have had its '!' stripped, and gets back its new
                ' ID, or -1 if its write failed.
                Regel.ID = System.Convert.ToInt64(comm.ExecuteScalar())
                For Each DX In Regel.RegelDetails
                    DX.refsName = Regel.sName
                    DX.ID = schreibeRegelDetail(DX)

                Next
                For Each DX In Regel.RegelErg
                    DX.refsName = Regel.sName
                    DX.ID = schreibeRegelErg(DX)
                Next
            Else
                comm.ExecuteNonQuery()

                ' Orphan cleanup runs only when the list is non-empty, so an empty RegelDetails
                ' leaves all existing detail rows of the rule in the database.
                If Regel.RegelDetails.Count > 0 Then
                    Dim txtdel As String = ""
                    If (IsNothing(comm)) Then
                        comm = New FbCommand
                    End If
                    ' The rule's command object is reused for the delete, and clearing it drops
                    ' the rule parameters bound above.
                    comm.Parameters.Clear()
                    comm.Parameters.AddWithValue("@refsName", Regel.sName)
                    For Each DX In Regel.RegelDetails
                        DX.refsName = Regel.sName
                        DX.ID = schreibeRegelDetail(DX)
                        If DX.ID > 0 Then
                            Dim RDI As Integer = Regel.RegelDetails.IndexOf(DX)
                            ' Each saved child adds an exclusion keyed by its list index. Example:
                            ' details at index 0 and 2 saved as IDs 7 and 9 give 'DELETE FROM
                            ' TRegelDetail WHERE refsName=@refsName AND ID!=@ID0 AND ID!=@ID2',
                            ' which removes every other detail of that rule. A child whose write
                            ' returned -1 adds no exclusion.
                            txtdel = txtdel + " AND ID!=@ID" & RDI
                            comm.Parameters.AddWithValue("@ID" & RDI, DX.ID)
                        End If
                    Next
                    comm.CommandText = "DELETE FROM TRegelDetail WHERE refsName=@refsName" & txtdel
                    comm.ExecuteNonQuery()
                End If
                ' Runs the same save-then-prune sequence for result rows, and skips it entirely
                ' when RegelErg is empty.
                If Regel.RegelErg.Count > 0 Then
                    Dim txtdel As String = ""
                    If (IsNothing(comm)) Then
                        comm = New FbCommand
                    End If
                    comm.Parameters.Clear()
                    comm.Parameters.AddWithValue("@refsName", Regel.sName)
                    For Each DX In Regel.RegelErg
                        DX.refsName = Regel.sName
                        DX.ID = schreibeRegelErg(DX)
                        If DX.ID > 0 Then
                            Dim RDI As Integer = Regel.RegelErg.IndexOf(DX)
                            txtdel = txtdel + " AND ID!=@ID" & RDI
                            comm.Parameters.AddWithValue("@ID" & RDI, DX.ID)
                        End If
                    Next
                    comm.CommandText = "DELETE FROM TRegelErg WHERE refsName=@refsName" & txtdel
                    comm.ExecuteNonQuery()
                End If
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally

            ReleaseFBObjects(comm.Connection, comm, Nothing)

        End Try
        Return 0
    End Function

#End Region

#Region "S7"

    ''' <summary>
    ''' Reads every TS7Base row into a clsConfigS7Base, leaving a property at its default when its
    ''' column is NULL, and attaches the write and read configurations loaded by the base's name. If
    ''' any step throws, the error is logged and the rows read so far are returned, so the list
    ''' itself is never Nothing.
    ''' </summary>
    Public Overrides Function LoadS7() As ObservableCollection(Of clsConfigS7Base)
        Dim Liste As New ObservableCollection(Of clsConfigS7Base)

        Dim comm As New FbCommand
        Dim reader As FbDataReader = Nothing
        Try
            comm.CommandText = "SELECT * FROM TS7Base"

            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            reader = comm.ExecuteReader
            While reader.Read
                Dim a_con As New clsConfigS7Base
                a_con.ID = System.Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("SNAME")) Then
                    a_con.sName = reader("SNAME").ToString
                End If
                If Not IsDBNull(reader("IP")) Then
                    a_con.IP = reader("IP").ToString
                End If
                If Not IsDBNull(reader("RACK")) Then
                    ' Numeric columns pass through ToString before Convert.ToInt32, so a value
                    ' whose text form is not an integer, such as '1.5', raises FormatException and
                    ' ends the load at this row.
                    a_con.Rack = System.Convert.ToInt32(reader("RACK").ToString)
                End If
                If Not IsDBNull(reader("SLOT")) Then
                    a_con.Slot = System.Convert.ToInt32(reader("SLOT").ToString)
                End If
                If Not IsDBNull(reader("READINTERVAL")) Then
                    a_con.ReadInterval = System.Convert.ToInt32(reader("READINTERVAL").ToString)
                End If
                If Not IsDBNull(reader("ISTAKTIV")) Then
                    a_con.istAktiv = System.Convert.ToInt32(reader("ISTAKTIV").ToString)
                End If


                ' Child configurations are loaded for each row while this reader is still open,
                ' and each loader receives both the name and the parent object itself.
                a_con.WriteConfigs = LoadS7WriteConfig(a_con.sName, a_con)
                a_con.ReadConfigs = LoadS7ReadBase(a_con.sName, a_con)
                Liste.Add(a_con)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' The reader is passed along so it is closed together with the command and connection,
            ' also when the loop stopped early.
            ReleaseFBObjects(comm.Connection, comm, reader)
        End Try

        Return Liste
    End Function

#End Region
End Class
