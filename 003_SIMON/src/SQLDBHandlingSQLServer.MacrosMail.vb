' Writes macro and mail-server records to the TMacros and TMailing tables and reads the mail
' records back, all over the configuration connection. Every method opens its own connection
' through GetNewSqlConnection, runs parameterized SQL and hands connection, command and any reader
' to ReleaseSQLObjects in its Finally block, so no state is shared between calls. SchreibeMacro
' and schreibeMail pick INSERT or UPDATE from the sign of the record's ID. The ForImport variants
' instead try an UPDATE matched on sName and fall back to an INSERT when no row changed. Failures
' are passed to LogError and reported as a 0 return, or as an empty or partial collection.
#If Not DISABLE_SIMON_WEBSOCKET_SESSIONHANDLER Then
Imports Simon_mobileAppWebsocketVBHandler
#End If

Imports PelnoVia
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Newtonsoft
Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase


    ''' <summary>
    ''' Saves one macro and returns 1 on success or 0 after logging an exception. An ID of zero or
    ''' below means the macro is new and gets an INSERT. On success that ID is replaced by the
    ''' database identity, so saving the same object again takes the UPDATE branch. The macro
    ''' carries 10 parameter names, 25 string, 10 numeric and 10 integer parameter slots, each
    ''' mapped one-to-one onto a TMacros column of the same name.
    ''' </summary>
    Public Overrides Function SchreibeMacro(Macro As clsMacro) As Integer
        Dim cmd As New SqlCommand
        Try
            ' The configuration connection is used for all macro and mail tables in this class,
            ' and the Finally block below releases it together with the command.
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            ' The same ID test is repeated before execution, so the statement chosen here and the
            ' execute call chosen there always belong together.
            If Macro.ID <= 0 Then
                ' OUTPUT Inserted.ID returns the new identity as a one-row, one-column result,
                ' which ExecuteScalar below reads without a second query.
                cmd.CommandText = "INSERT INTO TMacros (sName,refMacroVorlage,istAktiv,MacroText,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10,StringParam01,StringParam02,StringParam03,StringParam04,StringParam05,StringParam06,StringParam07,StringParam08,StringParam09,StringParam10,StringParam11,StringParam12,StringParam13,StringParam14,StringParam15,StringParam16,StringParam17,StringParam18,StringParam19,StringParam20,StringParam21,StringParam22,StringParam23,StringParam24,StringParam25,NumericParam01,NumericParam02,NumericParam03,NumericParam04,NumericParam05,NumericParam06,NumericParam07,NumericParam08,NumericParam09,NumericParam10,IntParam01,IntParam02,IntParam03,IntParam04,IntParam05,IntParam06,IntParam07,IntParam08,IntParam09,IntParam10) OUTPUT Inserted.ID VALUES (@sName,@refMacroVorlage,@istAktiv,@MacroText,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10,@StringParam01,@StringParam02,@StringParam03,@StringParam04,@StringParam05,@StringParam06,@StringParam07,@StringParam08,@StringParam09,@StringParam10,@StringParam11,@StringParam12,@StringParam13,@StringParam14,@StringParam15,@StringParam16,@StringParam17,@StringParam18,@StringParam19,@StringParam20,@StringParam21,@StringParam22,@StringParam23,@StringParam24,@StringParam25,@NumericParam01,@NumericParam02,@NumericParam03,@NumericParam04,@NumericParam05,@NumericParam06,@NumericParam07,@NumericParam08,@NumericParam09,@NumericParam10,@IntParam01,@IntParam02,@IntParam03,@IntParam04,@IntParam05,@IntParam06,@IntParam07,@IntParam08,@IntParam09,@IntParam10)"
            Else
                ' The update is keyed on ID, so a renamed macro keeps its row and takes the new
                ' sName.
                cmd.CommandText = "UPDATE TMacros Set sName=@sName,refMacroVorlage=@refMacroVorlage,istAktiv=@istAktiv,MacroText=@MacroText,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10,StringParam01=@StringParam01,StringParam02=@StringParam02,StringParam03=@StringParam03,StringParam04=@StringParam04,StringParam05=@StringParam05,StringParam06=@StringParam06,StringParam07=@StringParam07,StringParam08=@StringParam08,StringParam09=@StringParam09,StringParam10=@StringParam10,StringParam11=@StringParam11,StringParam12=@StringParam12,StringParam13=@StringParam13,StringParam14=@StringParam14,StringParam15=@StringParam15,StringParam16=@StringParam16,StringParam17=@StringParam17,StringParam18=@StringParam18,StringParam19=@StringParam19,StringParam20=@StringParam20,StringParam21=@StringParam21,StringParam22=@StringParam22,StringParam23=@StringParam23,StringParam24=@StringParam24,StringParam25=@StringParam25,NumericParam01=@NumericParam01,NumericParam02=@NumericParam02,NumericParam03=@NumericParam03,NumericParam04=@NumericParam04,NumericParam05=@NumericParam05,NumericParam06=@NumericParam06,NumericParam07=@NumericParam07,NumericParam08=@NumericParam08,NumericParam09=@NumericParam09,NumericParam10=@NumericParam10,IntParam01=@IntParam01,IntParam02=@IntParam02,IntParam03=@IntParam03,IntParam04=@IntParam04,IntParam05=@IntParam05,IntParam06=@IntParam06,IntParam07=@IntParam07,IntParam08=@IntParam08,IntParam09=@IntParam09,IntParam10=@IntParam10 where ID=@ID"
            End If

            cmd.Parameters.Clear()
            ' AddWithValue takes the SQL type from the runtime value. A property left as Nothing
            ' becomes a parameter with a null .NET value, and SqlClient treats that as not
            ' supplied, so SQL Server rejects the statement and the method returns 0; properties
            ' therefore need a real value or DBNull.
            cmd.Parameters.AddWithValue("@sName", Macro.sName)
            ' Only the UPDATE refers to @ID, so the parameter is added only on that path. The
            ' condition mirrors the earlier branch exactly (ID > 0 versus ID <= 0).
            If Macro.ID > 0 Then cmd.Parameters.AddWithValue("@ID", Macro.ID)
            cmd.Parameters.AddWithValue("@refMacroVorlage", Macro.refMacroVorlage)
            cmd.Parameters.AddWithValue("@istAktiv", Macro.istAktiv)
            cmd.Parameters.AddWithValue("@MacroText", Macro.MacroText)
            ' SqlClient binds these by name, so their order need not follow the column list. Every
            ' placeholder used in either statement still needs exactly one Add here, or the
            ' command fails.
            cmd.Parameters.AddWithValue("@paramName01", Macro.paramName01)
            cmd.Parameters.AddWithValue("@paramName02", Macro.paramName02)
            cmd.Parameters.AddWithValue("@paramName03", Macro.paramName03)
            cmd.Parameters.AddWithValue("@paramName04", Macro.paramName04)
            cmd.Parameters.AddWithValue("@paramName05", Macro.paramName05)
            cmd.Parameters.AddWithValue("@paramName06", Macro.paramName06)
            cmd.Parameters.AddWithValue("@paramName07", Macro.paramName07)
            cmd.Parameters.AddWithValue("@paramName08", Macro.paramName08)
            cmd.Parameters.AddWithValue("@paramName09", Macro.paramName09)
            cmd.Parameters.AddWithValue("@paramName10", Macro.paramName10)
            cmd.Parameters.AddWithValue("@StringParam01", Macro.StringParam01)
            cmd.Parameters.AddWithValue("@StringParam02", Macro.StringParam02)
            cmd.Parameters.AddWithValue("@StringParam03", Macro.StringParam03)
            cmd.Parameters.AddWithValue("@StringParam04", Macro.StringParam04)
            cmd.Parameters.AddWithValue("@StringParam05", Macro.StringParam05)
            cmd.Parameters.AddWithValue("@StringParam06", Macro.StringParam06)
            cmd.Parameters.AddWithValue("@StringParam07", Macro.StringParam07)
            cmd.Parameters.AddWithValue("@StringParam08", Macro.StringParam08)
            cmd.Parameters.AddWithValue("@StringParam09", Macro.StringParam09)
            cmd.Parameters.AddWithValue("@StringParam10", Macro.StringParam10)
            cmd.Parameters.AddWithValue("@StringParam11", Macro.StringParam11)
            cmd.Parameters.AddWithValue("@StringParam12", Macro.StringParam12)
            cmd.Parameters.AddWithValue("@StringParam13", Macro.StringParam13)
            cmd.Parameters.AddWithValue("@StringParam14", Macro.StringParam14)
            cmd.Parameters.AddWithValue("@StringParam15", Macro.StringParam15)
            cmd.Parameters.AddWithValue("@StringParam16", Macro.StringParam16)
            cmd.Parameters.AddWithValue("@StringParam17", Macro.StringParam17)
            cmd.Parameters.AddWithValue("@StringParam18", Macro.StringParam18)
            cmd.Parameters.AddWithValue("@StringParam19", Macro.StringParam19)
            cmd.Parameters.AddWithValue("@StringParam20", Macro.StringParam20)
            cmd.Parameters.AddWithValue("@StringParam21", Macro.StringParam21)
            cmd.Parameters.AddWithValue("@StringParam22", Macro.StringParam22)
            cmd.Parameters.AddWithValue("@StringParam23", Macro.StringParam23)
            cmd.Parameters.AddWithValue("@StringParam24", Macro.StringParam24)
            cmd.Parameters.AddWithValue("@StringParam25", Macro.StringParam25)
            cmd.Parameters.AddWithValue("@NumericParam01", Macro.NumericParam01)
            cmd.Parameters.AddWithValue("@NumericParam02", Macro.NumericParam02)
            cmd.Parameters.AddWithValue("@NumericParam03", Macro.NumericParam03)
            cmd.Parameters.AddWithValue("@NumericParam04", Macro.NumericParam04)
            cmd.Parameters.AddWithValue("@NumericParam05", Macro.NumericParam05)
            cmd.Parameters.AddWithValue("@NumericParam06", Macro.NumericParam06)
            cmd.Parameters.AddWithValue("@NumericParam07", Macro.NumericParam07)
            cmd.Parameters.AddWithValue("@NumericParam08", Macro.NumericParam08)
            cmd.Parameters.AddWithValue("@NumericParam09", Macro.NumericParam09)
            cmd.Parameters.AddWithValue("@NumericParam10", Macro.NumericParam10)
            cmd.Parameters.AddWithValue("@IntParam01", Macro.IntParam01)
            cmd.Parameters.AddWithValue("@IntParam02", Macro.IntParam02)
            cmd.Parameters.AddWithValue("@IntParam03", Macro.IntParam03)
            cmd.Parameters.AddWithValue("@IntParam04", Macro.IntParam04)
            cmd.Parameters.AddWithValue("@IntParam05", Macro.IntParam05)
            cmd.Parameters.AddWithValue("@IntParam06", Macro.IntParam06)
            cmd.Parameters.AddWithValue("@IntParam07", Macro.IntParam07)
            cmd.Parameters.AddWithValue("@IntParam08", Macro.IntParam08)
            cmd.Parameters.AddWithValue("@IntParam09", Macro.IntParam09)
            cmd.Parameters.AddWithValue("@IntParam10", Macro.IntParam10)

            If Macro.ID <= 0 Then
                ' Convert.ToInt64 turns the scalar returned by OUTPUT Inserted.ID into the macro's
                ' ID. For example, a new macro with ID 0 whose row is given identity 57 leaves
                ' this call with Macro.ID = 57.
                Macro.ID = Convert.ToInt64(cmd.ExecuteScalar)
            Else
                ' The affected-row count is not checked, so an UPDATE whose ID matches no row
                ' still reaches Return 1.
                cmd.ExecuteNonQuery()
            End If

            ' The Finally block still runs after this Return, so the connection is released on
            ' success as well as on failure.
            Return 1

        Catch ex As Exception
            ' The exception is logged and not rethrown, so callers learn of the failure only from
            ' the 0 returned below.
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Import path for macros, keyed on sName instead of ID. It overwrites every column except
    ''' sName on rows with that name, and inserts a new row only when none matched. The ID of the
    ''' incoming object does not affect which statement runs. Returns 1 on success and 0 after a
    ''' logged exception.
    ''' </summary>
    Public Overrides Function schreibeMacroForImport(Macro As clsMacro) As Integer
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            ' sName is the WHERE key and is deliberately absent from the SET list. If several rows
            ' share the name, all of them are overwritten with the same values.
            cmd.CommandText = "UPDATE TMacros Set refMacroVorlage=@refMacroVorlage,istAktiv=@istAktiv,MacroText=@MacroText,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10,StringParam01=@StringParam01,StringParam02=@StringParam02,StringParam03=@StringParam03,StringParam04=@StringParam04,StringParam05=@StringParam05,StringParam06=@StringParam06,StringParam07=@StringParam07,StringParam08=@StringParam08,StringParam09=@StringParam09,StringParam10=@StringParam10,StringParam11=@StringParam11,StringParam12=@StringParam12,StringParam13=@StringParam13,StringParam14=@StringParam14,StringParam15=@StringParam15,StringParam16=@StringParam16,StringParam17=@StringParam17,StringParam18=@StringParam18,StringParam19=@StringParam19,StringParam20=@StringParam20,StringParam21=@StringParam21,StringParam22=@StringParam22,StringParam23=@StringParam23,StringParam24=@StringParam24,StringParam25=@StringParam25,NumericParam01=@NumericParam01,NumericParam02=@NumericParam02,NumericParam03=@NumericParam03,NumericParam04=@NumericParam04,NumericParam05=@NumericParam05,NumericParam06=@NumericParam06,NumericParam07=@NumericParam07,NumericParam08=@NumericParam08,NumericParam09=@NumericParam09,NumericParam10=@NumericParam10,IntParam01=@IntParam01,IntParam02=@IntParam02,IntParam03=@IntParam03,IntParam04=@IntParam04,IntParam05=@IntParam05,IntParam06=@IntParam06,IntParam07=@IntParam07,IntParam08=@IntParam08,IntParam09=@IntParam09,IntParam10=@IntParam10 where sName=@sName"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", Macro.sName)
            cmd.Parameters.AddWithValue("@refMacroVorlage", Macro.refMacroVorlage)
            cmd.Parameters.AddWithValue("@istAktiv", Macro.istAktiv)
            cmd.Parameters.AddWithValue("@MacroText", Macro.MacroText)
            cmd.Parameters.AddWithValue("@paramName01", Macro.paramName01)
            cmd.Parameters.AddWithValue("@paramName02", Macro.paramName02)
            cmd.Parameters.AddWithValue("@paramName03", Macro.paramName03)
            cmd.Parameters.AddWithValue("@paramName04", Macro.paramName04)
            cmd.Parameters.AddWithValue("@paramName05", Macro.paramName05)
            cmd.Parameters.AddWithValue("@paramName06", Macro.paramName06)
            cmd.Parameters.AddWithValue("@paramName07", Macro.paramName07)
            cmd.Parameters.AddWithValue("@paramName08", Macro.paramName08)
            cmd.Parameters.AddWithValue("@paramName09", Macro.paramName09)
            cmd.Parameters.AddWithValue("@paramName10", Macro.paramName10)
            cmd.Parameters.AddWithValue("@StringParam01", Macro.StringParam01)
            cmd.Parameters.AddWithValue("@StringParam02", Macro.StringParam02)
            cmd.Parameters.AddWithValue("@StringParam03", Macro.StringParam03)
            cmd.Parameters.AddWithValue("@StringParam04", Macro.StringParam04)
            cmd.Parameters.AddWithValue("@StringParam05", Macro.StringParam05)
            cmd.Parameters.AddWithValue("@StringParam06", Macro.StringParam06)
            cmd.Parameters.AddWithValue("@StringParam07", Macro.StringParam07)
            cmd.Parameters.AddWithValue("@StringParam08", Macro.StringParam08)
            cmd.Parameters.AddWithValue("@StringParam09", Macro.StringParam09)
            cmd.Parameters.AddWithValue("@StringParam10", Macro.StringParam10)
            cmd.Parameters.AddWithValue("@StringParam11", Macro.StringParam11)
            cmd.Parameters.AddWithValue("@StringParam12", Macro.StringParam12)
            cmd.Parameters.AddWithValue("@StringParam13", Macro.StringParam13)
            cmd.Parameters.AddWithValue("@StringParam14", Macro.StringParam14)
            cmd.Parameters.AddWithValue("@StringParam15", Macro.StringParam15)
            cmd.Parameters.AddWithValue("@StringParam16", Macro.StringParam16)
            cmd.Parameters.AddWithValue("@StringParam17", Macro.StringParam17)
            cmd.Parameters.AddWithValue("@StringParam18", Macro.StringParam18)
            cmd.Parameters.AddWithValue("@StringParam19", Macro.StringParam19)
            cmd.Parameters.AddWithValue("@StringParam20", Macro.StringParam20)
            cmd.Parameters.AddWithValue("@StringParam21", Macro.StringParam21)
            cmd.Parameters.AddWithValue("@StringParam22", Macro.StringParam22)
            cmd.Parameters.AddWithValue("@StringParam23", Macro.StringParam23)
            cmd.Parameters.AddWithValue("@StringParam24", Macro.StringParam24)
            cmd.Parameters.AddWithValue("@StringParam25", Macro.StringParam25)
            cmd.Parameters.AddWithValue("@NumericParam01", Macro.NumericParam01)
            cmd.Parameters.AddWithValue("@NumericParam02", Macro.NumericParam02)
            cmd.Parameters.AddWithValue("@NumericParam03", Macro.NumericParam03)
            cmd.Parameters.AddWithValue("@NumericParam04", Macro.NumericParam04)
            cmd.Parameters.AddWithValue("@NumericParam05", Macro.NumericParam05)
            cmd.Parameters.AddWithValue("@NumericParam06", Macro.NumericParam06)
            cmd.Parameters.AddWithValue("@NumericParam07", Macro.NumericParam07)
            cmd.Parameters.AddWithValue("@NumericParam08", Macro.NumericParam08)
            cmd.Parameters.AddWithValue("@NumericParam09", Macro.NumericParam09)
            cmd.Parameters.AddWithValue("@NumericParam10", Macro.NumericParam10)
            cmd.Parameters.AddWithValue("@IntParam01", Macro.IntParam01)
            cmd.Parameters.AddWithValue("@IntParam02", Macro.IntParam02)
            cmd.Parameters.AddWithValue("@IntParam03", Macro.IntParam03)
            cmd.Parameters.AddWithValue("@IntParam04", Macro.IntParam04)
            cmd.Parameters.AddWithValue("@IntParam05", Macro.IntParam05)
            cmd.Parameters.AddWithValue("@IntParam06", Macro.IntParam06)
            cmd.Parameters.AddWithValue("@IntParam07", Macro.IntParam07)
            cmd.Parameters.AddWithValue("@IntParam08", Macro.IntParam08)
            cmd.Parameters.AddWithValue("@IntParam09", Macro.IntParam09)
            cmd.Parameters.AddWithValue("@IntParam10", Macro.IntParam10)
            ' ExecuteNonQuery returns the number of rows the UPDATE changed. Zero means no macro
            ' with this sName exists yet.
            Dim ret As Integer = cmd.ExecuteNonQuery()

            ' The INSERT reuses the parameters already bound for the UPDATE, because both
            ' statements use the same placeholder names, sName included.
            If ret = 0 Then
                cmd.CommandText = "INSERT INTO TMacros (sName,refMacroVorlage,istAktiv,MacroText,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10,StringParam01,StringParam02,StringParam03,StringParam04,StringParam05,StringParam06,StringParam07,StringParam08,StringParam09,StringParam10,StringParam11,StringParam12,StringParam13,StringParam14,StringParam15,StringParam16,StringParam17,StringParam18,StringParam19,StringParam20,StringParam21,StringParam22,StringParam23,StringParam24,StringParam25,NumericParam01,NumericParam02,NumericParam03,NumericParam04,NumericParam05,NumericParam06,NumericParam07,NumericParam08,NumericParam09,NumericParam10,IntParam01,IntParam02,IntParam03,IntParam04,IntParam05,IntParam06,IntParam07,IntParam08,IntParam09,IntParam10) OUTPUT Inserted.ID VALUES (@sName,@refMacroVorlage,@istAktiv,@MacroText,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10,@StringParam01,@StringParam02,@StringParam03,@StringParam04,@StringParam05,@StringParam06,@StringParam07,@StringParam08,@StringParam09,@StringParam10,@StringParam11,@StringParam12,@StringParam13,@StringParam14,@StringParam15,@StringParam16,@StringParam17,@StringParam18,@StringParam19,@StringParam20,@StringParam21,@StringParam22,@StringParam23,@StringParam24,@StringParam25,@NumericParam01,@NumericParam02,@NumericParam03,@NumericParam04,@NumericParam05,@NumericParam06,@NumericParam07,@NumericParam08,@NumericParam09,@NumericParam10,@IntParam01,@IntParam02,@IntParam03,@IntParam04,@IntParam05,@IntParam06,@IntParam07,@IntParam08,@IntParam09,@IntParam10)"
                ' Macro.ID is set only on this insert path. When the UPDATE matched, the object
                ' keeps whatever ID it arrived with, which may differ from the row's ID.
                Macro.ID = Convert.ToInt64(cmd.ExecuteScalar)
            End If

            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Removes every TMailing row with the given sName. A name with no matching row changes
    ''' nothing. Errors are logged, and because this is a Sub the caller gets no signal either way.
    ''' The config entries that schreibeMail may create for a name are not touched here.
    ''' </summary>
    Public Overrides Sub LoescheMail(sName As String)
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.CommandText = "DELETE FROM TMailing WHERE sName=@sName"
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one mail-server record and returns 1 on success or 0 after a logged exception. New
    ''' records (ID zero or below) are inserted, and a leading "!" on their name also creates three
    ''' string config entries. Existing records are updated by name, so ID only selects the branch.
    ''' </summary>
    Public Overrides Function schreibeMail(Mail As clsMail) As Integer
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            ' The same ID test appears again before execution, so the statement and the execute
            ' call chosen there always match.
            If Mail.ID <= 0 Then
                ' Worked example: "!Rechnung" is stored as "Rechnung" and creates RechnungSender,
                ' RechnungBetreff and RechnungText. For "!!A" only the first "!" is removed, so
                ' the row is stored as "!A", while Replace strips every "!" from the config names,
                ' giving ASender and so on.
                If Mail.sName.StartsWith("!") Then
                    ' This assignment also changes the caller's object, so the stripped name stays
                    ' on Mail even if the INSERT below then fails.
                    Mail.sName = Mail.sName.Remove(0, 1)
                    ' Each entry is written with history = 1 and the same text as both sName and
                    ' bez. All three are written before the TMailing INSERT runs, so they exist
                    ' even if that INSERT then throws.
                    schreibeDataKonfigBySNameWithoutReload(New clsDataKonfig() With {.sName = Mail.sName.Replace("!", "") & "Sender", .bez = Mail.sName.Replace("!", "") & "Sender", .valuetyp = clsDataKonfig.DataKonfigTyp._String, .history = 1})
                    schreibeDataKonfigBySNameWithoutReload(New clsDataKonfig() With {.sName = Mail.sName.Replace("!", "") & "Betreff", .bez = Mail.sName.Replace("!", "") & "Betreff", .valuetyp = clsDataKonfig.DataKonfigTyp._String, .history = 1})
                    schreibeDataKonfigBySNameWithoutReload(New clsDataKonfig() With {.sName = Mail.sName.Replace("!", "") & "Text", .bez = Mail.sName.Replace("!", "") & "Text", .valuetyp = clsDataKonfig.DataKonfigTyp._String, .history = 1})
                End If
                cmd.CommandText = "INSERT INTO TMailing (sName,Server,Username,Passwort,SSL,Port) OUTPUT Inserted.ID VALUES (@sName,@Server,@Username,@Passwort,@SSL,@Port)"
            Else
                ' Unlike SchreibeMacro, this UPDATE matches on sName and not on ID. Any ID above
                ' zero updates whichever row carries the name, and the row count is not checked.
                cmd.CommandText = "UPDATE TMailing Set Server=@Server,Username=@Username,Passwort=@Passwort,SSL=@SSL,Port=@Port where sName=@sName"
            End If

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", Mail.sName)
            cmd.Parameters.AddWithValue("@Server", Mail.Server)
            cmd.Parameters.AddWithValue("@Username", Mail.Username)
            cmd.Parameters.AddWithValue("@Passwort", Mail.Passwort)
            cmd.Parameters.AddWithValue("@SSL", Mail.SSL)
            cmd.Parameters.AddWithValue("@Port", Mail.Port)

            If Mail.ID <= 0 Then
                ' The identity returned by OUTPUT Inserted.ID becomes Mail.ID, so a later save of
                ' this object takes the UPDATE branch.
                Mail.ID = Convert.ToInt64(cmd.ExecuteScalar)
            Else
                cmd.ExecuteNonQuery()
            End If

            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Import path for mail records, keyed on sName. It updates the existing row, or inserts one
    ''' when no row has that name. Unlike schreibeMail, it never strips a leading "!" or creates
    ''' config entries. Returns 1 on success and 0 after a logged exception.
    ''' </summary>
    Public Overrides Function schreibeMailForImport(Mail As clsMail) As Integer
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "UPDATE TMailing Set Server=@Server,Username=@Username,Passwort=@Passwort,SSL=@SSL,Port=@Port where sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", Mail.sName)
            cmd.Parameters.AddWithValue("@Server", Mail.Server)
            cmd.Parameters.AddWithValue("@Username", Mail.Username)
            cmd.Parameters.AddWithValue("@Passwort", Mail.Passwort)
            cmd.Parameters.AddWithValue("@SSL", Mail.SSL)
            cmd.Parameters.AddWithValue("@Port", Mail.Port)
            Dim ret As Integer = cmd.ExecuteNonQuery()

            ' A zero row count from the UPDATE means the name is new. The INSERT then reuses the
            ' same bound parameters, and Mail.ID is set only on this path.
            If ret = 0 Then
                cmd.CommandText = "INSERT INTO TMailing (sName,Server,Username,Passwort,SSL,Port) OUTPUT Inserted.ID VALUES (@sName,@Server,@Username,@Passwort,@SSL,@Port)"
                Mail.ID = Convert.ToInt64(cmd.ExecuteScalar)
            End If

            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Reads every TMailing row into a new collection in the order the server returns them. An
    ''' empty table gives an empty collection, never Nothing. If a read fails partway, the rows
    ''' already added are still returned after the error is logged.
    ''' </summary>
    Public Overrides Function LoadAllMailing() As System.Collections.ObjectModel.ObservableCollection(Of PelnoVia.clsMail)
        Dim ret As New ObservableCollection(Of clsMail)
        Dim cmd As New SqlCommand
        Dim rd As SqlDataReader = Nothing
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "SELECT * FROM TMailing"
            rd = cmd.ExecuteReader

            While rd.Read()
                Dim newMail As New clsMail
                ' ID is read without a DBNull check, so the column must always hold a value.
                newMail.ID = Convert.ToInt32(rd("ID"))

                ' A NULL column skips its assignment and leaves that property at whatever value a
                ' new clsMail holds.
                If Not IsDBNull(rd("sName")) Then newMail.sName = rd("sName").ToString
                If Not IsDBNull(rd("Server")) Then newMail.Server = rd("Server").ToString
                If Not IsDBNull(rd("Username")) Then newMail.Username = rd("Username").ToString
                If Not IsDBNull(rd("Passwort")) Then newMail.Passwort = rd("Passwort").ToString
                If Not IsDBNull(rd("SSL")) Then newMail.SSL = Convert.ToBoolean(rd("SSL"))
                ' DirectCast only unboxes an Integer, so Port must come back as a 32-bit int. Any
                ' other stored type throws, which ends the loop with the rows read so far.
                If Not IsDBNull(rd("Port")) Then newMail.Port = DirectCast(rd("Port"), Integer)
                ' Every loaded record is flagged PwIsCrypted = True, so Passwort holds the value
                ' exactly as it came from the database.
                newMail.PwIsCrypted = True
                ret.Add(newMail)
            End While

        Catch ex As Exception
            ' The error is logged and not rethrown, so the partly filled collection below is
            ' returned as if the read had finished.
            LogError(ex, True, False)
        Finally
            ' The reader is passed along with the connection and command so all three are
            ' released. rd is still Nothing if the failure came before ExecuteReader.
            ReleaseSQLObjects(cmd.Connection, cmd, rd)
        End Try
        Return ret

    End Function


End Class
