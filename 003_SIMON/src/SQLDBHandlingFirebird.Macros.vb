' Firebird persistence for macros (TMacros) and macro templates (TMacroVorlagen), always over the
' configuration connection. Each method gets a fresh connection from GetNewFBConnection, runs one
' command (or, for import, an UPDATE followed if needed by an INSERT), logs any exception through
' LogError without rethrowing, and hands connection, command and reader to ReleaseFBObjects in its
' Finally block. Loading copies each row into a clsMacro. Template writes report success as 1 and
' failure as 0, and store the database ID produced by an INSERT ... returning ID back on the
' passed object.
Imports SiMon.modLogWrapperDLL
Imports System.Collections.ObjectModel
Imports FirebirdSql.Data.FirebirdClient
Imports System.Data.SqlClient
Imports PelnoVia.PortingFromFramework
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' When nurAktiv is True only rows with istaktiv=1 are read, sorted by sName; otherwise every
    ''' row is read with no ORDER BY, so the order is whatever Firebird returns. The collection is
    ''' never Nothing: on an exception it holds the macros mapped before the failure, so callers
    ''' cannot tell a failed load from a short table.
    ''' </summary>
    Public Overrides Function LoadMacros(nurAktiv As Boolean) As ObservableCollection(Of clsMacro)
        Dim MCol As New ObservableCollection(Of clsMacro)
        Dim myCMD As New FbCommand
        ' Starts as Nothing so the Finally block can pass it to ReleaseFBObjects even when
        ' ExecuteReader was never reached.
        Dim rmyReader As FbDataReader = Nothing

        Try
            If nurAktiv Then
                myCMD.CommandText = "Select * FROM TMacros where istaktiv=1 ORDER BY sName"
            Else
                myCMD.CommandText = "Select * FROM TMacros"
            End If
            myCMD.Parameters.Clear()
            ' A new connection per call; its release is owned by the Finally block, not by the
            ' caller.
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            rmyReader = myCMD.ExecuteReader()

            While rmyReader.Read
                Dim MX As New clsMacro

                ' ID is the only column read without a DBNull check; a NULL ID makes CLng throw,
                ' which ends the whole load at that row.
                MX.ID = CLng(rmyReader("ID"))

                ' Every optional column follows this pattern: a NULL leaves the clsMacro property
                ' at its default instead of overwriting it, since DBNull.ToString would otherwise
                ' yield an empty string.
                If Not IsDBNull(rmyReader("refMacroVorlage")) Then
                    MX.refMacroVorlage = rmyReader("refMacroVorlage").ToString
                End If
                If Not IsDBNull(rmyReader("sName")) Then
                    MX.sName = rmyReader("sName").ToString
                End If
                If Not IsDBNull(rmyReader("istAktiv")) Then
                    ' CInt narrows the stored value to Integer; a value outside the Int32 range
                    ' throws and stops the load.
                    MX.istAktiv = CInt(rmyReader("istAktiv"))
                End If
                If Not IsDBNull(rmyReader("MacroText")) Then
                    MX.MacroText = rmyReader("MacroText").ToString
                End If
                If Not IsDBNull(rmyReader("paramName01")) Then
                    MX.paramName01 = rmyReader("paramName01").ToString
                End If
                If Not IsDBNull(rmyReader("paramName02")) Then
                    MX.paramName02 = rmyReader("paramName02").ToString
                End If
                If Not IsDBNull(rmyReader("paramName03")) Then
                    MX.paramName03 = rmyReader("paramName03").ToString
                End If
                If Not IsDBNull(rmyReader("paramName04")) Then
                    MX.paramName04 = rmyReader("paramName04").ToString
                End If
                If Not IsDBNull(rmyReader("paramName05")) Then
                    MX.paramName05 = rmyReader("paramName05").ToString
                End If
                If Not IsDBNull(rmyReader("paramName06")) Then
                    MX.paramName06 = rmyReader("paramName06").ToString
                End If
                If Not IsDBNull(rmyReader("paramName07")) Then
                    MX.paramName07 = rmyReader("paramName07").ToString
                End If
                If Not IsDBNull(rmyReader("paramName08")) Then
                    MX.paramName08 = rmyReader("paramName08").ToString
                End If
                If Not IsDBNull(rmyReader("paramName09")) Then
                    MX.paramName09 = rmyReader("paramName09").ToString
                End If
                If Not IsDBNull(rmyReader("paramName10")) Then
                    MX.paramName10 = rmyReader("paramName10").ToString
                End If
                ' Because the query is SELECT *, every named column read here must exist in
                ' TMacros; the reader's name indexer throws for a missing column, and that aborts
                ' loading of all later rows too.
                If Not IsDBNull(rmyReader("StringParam01")) Then
                    MX.StringParam01 = rmyReader("StringParam01").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam02")) Then
                    MX.StringParam02 = rmyReader("StringParam02").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam03")) Then
                    MX.StringParam03 = rmyReader("StringParam03").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam04")) Then
                    MX.StringParam04 = rmyReader("StringParam04").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam05")) Then
                    MX.StringParam05 = rmyReader("StringParam05").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam06")) Then
                    MX.StringParam06 = rmyReader("StringParam06").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam07")) Then
                    MX.StringParam07 = rmyReader("StringParam07").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam08")) Then
                    MX.StringParam08 = rmyReader("StringParam08").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam09")) Then
                    MX.StringParam09 = rmyReader("StringParam09").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam10")) Then
                    MX.StringParam10 = rmyReader("StringParam10").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam11")) Then
                    MX.StringParam11 = rmyReader("StringParam11").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam12")) Then
                    MX.StringParam12 = rmyReader("StringParam12").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam13")) Then
                    MX.StringParam13 = rmyReader("StringParam13").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam14")) Then
                    MX.StringParam14 = rmyReader("StringParam14").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam15")) Then
                    MX.StringParam15 = rmyReader("StringParam15").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam16")) Then
                    MX.StringParam16 = rmyReader("StringParam16").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam17")) Then
                    MX.StringParam17 = rmyReader("StringParam17").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam18")) Then
                    MX.StringParam18 = rmyReader("StringParam18").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam19")) Then
                    MX.StringParam19 = rmyReader("StringParam19").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam20")) Then
                    MX.StringParam20 = rmyReader("StringParam20").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam21")) Then
                    MX.StringParam21 = rmyReader("StringParam21").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam22")) Then
                    MX.StringParam22 = rmyReader("StringParam22").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam23")) Then
                    MX.StringParam23 = rmyReader("StringParam23").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam24")) Then
                    MX.StringParam24 = rmyReader("StringParam24").ToString
                End If
                If Not IsDBNull(rmyReader("StringParam25")) Then
                    MX.StringParam25 = rmyReader("StringParam25").ToString
                End If

                ' CDbl converts whatever numeric type Firebird returns into Double, e.g. a stored
                ' 12.50 becomes 12.5.
                If Not IsDBNull(rmyReader("NumericParam01")) Then
                    MX.NumericParam01 = CDbl(rmyReader("NumericParam01"))
                End If
                If Not IsDBNull(rmyReader("NumericParam02")) Then
                    MX.NumericParam02 = CDbl(rmyReader("NumericParam02"))
                End If
                If Not IsDBNull(rmyReader("NumericParam03")) Then
                    MX.NumericParam03 = CDbl(rmyReader("NumericParam03"))
                End If
                If Not IsDBNull(rmyReader("NumericParam04")) Then
                    MX.NumericParam04 = CDbl(rmyReader("NumericParam04"))
                End If
                If Not IsDBNull(rmyReader("NumericParam05")) Then
                    MX.NumericParam05 = CDbl(rmyReader("NumericParam05"))
                End If
                If Not IsDBNull(rmyReader("NumericParam06")) Then
                    MX.NumericParam06 = CDbl(rmyReader("NumericParam06"))
                End If
                If Not IsDBNull(rmyReader("NumericParam07")) Then
                    MX.NumericParam07 = CDbl(rmyReader("NumericParam07"))
                End If
                If Not IsDBNull(rmyReader("NumericParam08")) Then
                    MX.NumericParam08 = CDbl(rmyReader("NumericParam08"))
                End If
                If Not IsDBNull(rmyReader("NumericParam09")) Then
                    MX.NumericParam09 = CDbl(rmyReader("NumericParam09"))
                End If
                If Not IsDBNull(rmyReader("NumericParam10")) Then
                    MX.NumericParam10 = CDbl(rmyReader("NumericParam10"))
                End If

                ' CLng rounds non-integral values to the nearest even integer, so if the column
                ' held 2.5 the property would receive 2; integer columns pass through unchanged.
                If Not IsDBNull(rmyReader("IntParam01")) Then
                    MX.IntParam01 = CLng(rmyReader("IntParam01"))
                End If
                If Not IsDBNull(rmyReader("IntParam02")) Then
                    MX.IntParam02 = CLng(rmyReader("IntParam02"))
                End If
                If Not IsDBNull(rmyReader("IntParam03")) Then
                    MX.IntParam03 = CLng(rmyReader("IntParam03"))
                End If
                If Not IsDBNull(rmyReader("IntParam04")) Then
                    MX.IntParam04 = CLng(rmyReader("IntParam04"))
                End If
                If Not IsDBNull(rmyReader("IntParam05")) Then
                    MX.IntParam05 = CLng(rmyReader("IntParam05"))
                End If
                If Not IsDBNull(rmyReader("IntParam06")) Then
                    MX.IntParam06 = CLng(rmyReader("IntParam06"))
                End If
                If Not IsDBNull(rmyReader("IntParam07")) Then
                    MX.IntParam07 = CLng(rmyReader("IntParam07"))
                End If
                If Not IsDBNull(rmyReader("IntParam08")) Then
                    MX.IntParam08 = CLng(rmyReader("IntParam08"))
                End If
                If Not IsDBNull(rmyReader("IntParam09")) Then
                    MX.IntParam09 = CLng(rmyReader("IntParam09"))
                End If
                If Not IsDBNull(rmyReader("IntParam10")) Then
                    MX.IntParam10 = CLng(rmyReader("IntParam10"))
                End If

                ' Only fully mapped rows are added; a row that throws partway through is never
                ' added.
                MCol.Add(MX)
            End While

        Catch ex As Exception
            ' The exception is swallowed here, so the caller gets the partial collection built so
            ' far.
            LogError(ex, True, False)
        Finally
            ' Runs on success and failure alike; rmyReader may still be Nothing if the command
            ' failed before reading.
            ReleaseFBObjects(myCMD.Connection, myCMD, rmyReader)
        End Try

        Return MCol

    End Function

    ''' <summary>
    ''' Deletes every template row whose sName equals the argument, so duplicate names are all
    ''' removed; no match is not an error, and failures are only logged.
    ''' </summary>
    Public Overrides Sub LoescheMacroVorlage(sName As String)

        Dim myCMD As New FbCommand

        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myCMD.Parameters.Clear()
            ' The name is bound as a parameter, so quotes or other SQL characters in sName are
            ' compared literally rather than parsed as SQL.
            myCMD.Parameters.AddWithValue("@sName", sName)
            myCMD.CommandText = "DELETE FROM TMacroVorlagen WHERE sName=@sName"

            myCMD.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Same as the template delete but on TMacros; template rows are left untouched.
    ''' </summary>
    Public Overrides Sub LoescheMacro(sName As String)

        Dim myCMD As New FbCommand

        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", sName)
            myCMD.CommandText = "DELETE FROM TMacros WHERE sName=@sName"

            myCMD.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Upsert keyed on sName rather than ID: it first updates any row with that name and inserts
    ''' only when nothing was updated. After a successful UPDATE, MacroVorlage.ID is left as it was
    ''' and is not synced with the database row's ID.
    ''' </summary>
    Public Overrides Function schreibeMacroVorlageForImport(MacroVorlage As clsMacroVorlage) As Integer

        Dim myCMD As New FbCommand

        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            myCMD.CommandText = "UPDATE TMacroVorlagen SET MacroText=@MacroText,MacroXAML=@MacroXAML," &
                "paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10 " &
                "where sName=@sName"

            ' The parameter set is built once and reused by the INSERT below, which works because
            ' both statements use exactly the same parameter names.
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", MacroVorlage.sName)
            myCMD.Parameters.AddWithValue("@MacroText", MacroVorlage.MacroText)
            myCMD.Parameters.AddWithValue("@MacroXAML", MacroVorlage.MacroXAML)
            myCMD.Parameters.AddWithValue("@paramName01", MacroVorlage.paramName01)
            myCMD.Parameters.AddWithValue("@paramName02", MacroVorlage.paramName02)
            myCMD.Parameters.AddWithValue("@paramName03", MacroVorlage.paramName03)
            myCMD.Parameters.AddWithValue("@paramName04", MacroVorlage.paramName04)
            myCMD.Parameters.AddWithValue("@paramName05", MacroVorlage.paramName05)
            myCMD.Parameters.AddWithValue("@paramName06", MacroVorlage.paramName06)
            myCMD.Parameters.AddWithValue("@paramName07", MacroVorlage.paramName07)
            myCMD.Parameters.AddWithValue("@paramName08", MacroVorlage.paramName08)
            myCMD.Parameters.AddWithValue("@paramName09", MacroVorlage.paramName09)
            myCMD.Parameters.AddWithValue("@paramName10", MacroVorlage.paramName10)
            ' If several rows share the same sName, all are updated and affected is above 0, so no
            ' insert follows.
            Dim affected = myCMD.ExecuteNonQuery

            If affected = 0 Then
                ' If nothing was done here, then the macro Vorlage is a new one -> add it
                myCMD.CommandText = "INSERT INTO TMacroVorlagen (sName,MacroText,MacroXAML,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10) " &
                    "VALUES (@sName,@MacroText,@MacroXAML,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10) returning ID"

                ' ExecuteScalar reads the value from the RETURNING clause. For example, for a new
                ' name the UPDATE affects 0 rows, the INSERT returns 42, and MacroVorlage.ID
                ' becomes 42.
                MacroVorlage.ID = CLng(myCMD.ExecuteScalar)
            End If

            ' Returning from inside Try still runs the Finally block, so the connection is
            ' released before the caller sees 1.
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try

        ' Reached only after an exception was caught and logged.
        Return 0
    End Function

    ''' <summary>
    ''' Chooses INSERT or UPDATE from the ID alone: an ID of zero or below means new. The UPDATE
    ''' matches on sName rather than ID, so if no row has that sName nothing is written and 1 is
    ''' still returned.
    ''' </summary>
    Public Overrides Function schreibeMacroVorlage(MacroVorlage As clsMacroVorlage) As Integer

        Dim myCMD As New FbCommand

        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            ' For example, a fresh object with ID 0 is inserted and receives its generated ID, so
            ' a second call with the same object takes the UPDATE branch.
            If MacroVorlage.ID <= 0 Then
                myCMD.CommandText = "INSERT INTO TMacroVorlagen (sName,MacroText,MacroXAML,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10) " &
                    "VALUES (@sName,@MacroText,@MacroXAML,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10) returning ID"
            Else
                myCMD.CommandText = "UPDATE TMacroVorlagen Set MacroText=@MacroText,MacroXAML=@MacroXAML," &
                    "paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10 " &
                    "where sName=@sName"
            End If

            ' All thirteen parameters are bound in both branches, because each statement
            ' references every one of them.
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", MacroVorlage.sName)
            myCMD.Parameters.AddWithValue("@MacroText", MacroVorlage.MacroText)
            myCMD.Parameters.AddWithValue("@MacroXAML", MacroVorlage.MacroXAML)
            myCMD.Parameters.AddWithValue("@paramName01", MacroVorlage.paramName01)
            myCMD.Parameters.AddWithValue("@paramName02", MacroVorlage.paramName02)
            myCMD.Parameters.AddWithValue("@paramName03", MacroVorlage.paramName03)
            myCMD.Parameters.AddWithValue("@paramName04", MacroVorlage.paramName04)
            myCMD.Parameters.AddWithValue("@paramName05", MacroVorlage.paramName05)
            myCMD.Parameters.AddWithValue("@paramName06", MacroVorlage.paramName06)
            myCMD.Parameters.AddWithValue("@paramName07", MacroVorlage.paramName07)
            myCMD.Parameters.AddWithValue("@paramName08", MacroVorlage.paramName08)
            myCMD.Parameters.AddWithValue("@paramName09", MacroVorlage.paramName09)
            myCMD.Parameters.AddWithValue("@paramName10", MacroVorlage.paramName10)
            ' This check must match the one above: only the INSERT text has RETURNING ID, so only
            ' that path may use ExecuteScalar to read a result.
            If MacroVorlage.ID <= 0 Then
                MacroVorlage.ID = CLng(myCMD.ExecuteScalar)
            Else
                ' The affected row count is ignored, so an update that matched no row is not
                ' reported to the caller.
                myCMD.ExecuteNonQuery()
            End If

            Return 1
        Catch ex As Exception
            ' Any failure, including a duplicate name or a rejected insert, is only logged, and
            ' the method falls through to return 0.
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try

        Return 0
    End Function

End Class
