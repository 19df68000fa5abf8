' Reads and writes macro rows in TMacros and mail server rows in TMailing for the Firebird side of
' SQLDBHandlingBase. Each method opens its own connection through GetNewFBConnection with
' ConfigConnection and runs one or two parameterized statements on a single FbCommand. A Finally
' block always hands the connection, the command and any reader back to ReleaseFBObjects. The
' write methods return 1 when their statements finish and 0 after LogError records an exception,
' which is not rethrown. SchreibeMacro and schreibeMail choose between insert and update from the
' object's ID. schreibeMacroForImport and schreibeMailForImport try an update by sName first and
' insert only when no row matched.
Imports System.Data.SqlClient
Imports FirebirdSql.Data.FirebirdClient
Imports System.Collections.ObjectModel
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports PelnoVia.PortingFromFramework
Imports PelnoVia


Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Saves one macro and returns 1 on success or 0 on failure. The macro's ID picks the
    ''' statement: zero or below means a new row, anything above means an update of that row. On
    ''' insert, the database-generated key is written back into Macro.ID, so callers can keep using
    ''' the same object for later updates.
    ''' </summary>
    Public Overrides Function SchreibeMacro(Macro As clsMacro) As Integer
        Dim _FBCommand As New FbCommand

        Try
            ' Every call gets a connection of its own rather than sharing one with other methods,
            ' and ReleaseFBObjects in the Finally block gives it back whatever path the method
            ' takes.
            _FBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            ' Worked example: a macro built in memory with ID 0 or -1 takes the INSERT path, while
            ' one loaded with ID 17 takes the UPDATE path. The same test is repeated at the
            ' execute step, so both places must stay in agreement.
            If Macro.ID <= 0 Then
                ' The column list has 59 value columns: sName, refMacroVorlage, istAktiv and
                ' MacroText, then 10 paramName, 25 StringParam, 10 NumericParam and 10 IntParam.
                ' ID is left out, so the database supplies it and "returning ID" sends it back as
                ' a single value.
                _FBCommand.CommandText = "INSERT INTO TMacros (sName,refMacroVorlage,istAktiv,MacroText,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10," &
                    "StringParam01,StringParam02,StringParam03,StringParam04,StringParam05,StringParam06,StringParam07,StringParam08,StringParam09,StringParam10,StringParam11,StringParam12,StringParam13,StringParam14,StringParam15,StringParam16,StringParam17,StringParam18,StringParam19,StringParam20,StringParam21,StringParam22,StringParam23,StringParam24,StringParam25," &
                    "NumericParam01,NumericParam02,NumericParam03,NumericParam04,NumericParam05,NumericParam06,NumericParam07,NumericParam08,NumericParam09,NumericParam10," &
                    "IntParam01,IntParam02,IntParam03,IntParam04,IntParam05,IntParam06,IntParam07,IntParam08,IntParam09,IntParam10)" &
                    " VALUES (@sName,@refMacroVorlage,@istAktiv,@MacroText,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10," &
                    "@StringParam01,@StringParam02,@StringParam03,@StringParam04,@StringParam05,@StringParam06,@StringParam07,@StringParam08,@StringParam09,@StringParam10,@StringParam11,@StringParam12,@StringParam13,@StringParam14,@StringParam15,@StringParam16,@StringParam17,@StringParam18,@StringParam19,@StringParam20,@StringParam21,@StringParam22,@StringParam23,@StringParam24,@StringParam25," &
                    "@NumericParam01,@NumericParam02,@NumericParam03,@NumericParam04,@NumericParam05,@NumericParam06,@NumericParam07,@NumericParam08,@NumericParam09,@NumericParam10," &
                    "@IntParam01,@IntParam02,@IntParam03,@IntParam04,@IntParam05,@IntParam06,@IntParam07,@IntParam08,@IntParam09,@IntParam10) returning ID"
            Else
                ' The update is keyed on ID, so a renamed macro keeps its row and takes the new
                ' sName.
                _FBCommand.CommandText = "UPDATE TMacros Set sName=@sName,refMacroVorlage=@refMacroVorlage,istAktiv=@istAktiv,MacroText=@MacroText,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10," &
                    "StringParam01=@StringParam01,StringParam02=@StringParam02,StringParam03=@StringParam03,StringParam04=@StringParam04,StringParam05=@StringParam05,StringParam06=@StringParam06,StringParam07=@StringParam07,StringParam08=@StringParam08,StringParam09=@StringParam09,StringParam10=@StringParam10,StringParam11=@StringParam11,StringParam12=@StringParam12,StringParam13=@StringParam13,StringParam14=@StringParam14,StringParam15=@StringParam15,StringParam16=@StringParam16,StringParam17=@StringParam17,StringParam18=@StringParam18,StringParam19=@StringParam19,StringParam20=@StringParam20,StringParam21=@StringParam21,StringParam22=@StringParam22,StringParam23=@StringParam23,StringParam24=@StringParam24,StringParam25=@StringParam25," &
                    "NumericParam01=@NumericParam01,NumericParam02=@NumericParam02,NumericParam03=@NumericParam03,NumericParam04=@NumericParam04,NumericParam05=@NumericParam05,NumericParam06=@NumericParam06,NumericParam07=@NumericParam07,NumericParam08=@NumericParam08,NumericParam09=@NumericParam09,NumericParam10=@NumericParam10," &
                    "IntParam01=@IntParam01,IntParam02=@IntParam02,IntParam03=@IntParam03,IntParam04=@IntParam04,IntParam05=@IntParam05,IntParam06=@IntParam06,IntParam07=@IntParam07,IntParam08=@IntParam08,IntParam09=@IntParam09,IntParam10=@IntParam10" &
                    " where ID=@ID"
            End If

            _FBCommand.Parameters.Clear()
            ' One set of named values serves both statements. Adding or removing a macro column
            ' means editing the INSERT text, the UPDATE text, this list, and the matching lists in
            ' schreibeMacroForImport.
            _FBCommand.Parameters.AddWithValue("@sName", Macro.sName)
            ' @ID is added only when the UPDATE is in use, because that is the only statement here
            ' that refers to it.
            If Macro.ID > 0 Then _FBCommand.Parameters.AddWithValue("@ID", Macro.ID)
            _FBCommand.Parameters.AddWithValue("@refMacroVorlage", Macro.refMacroVorlage)
            _FBCommand.Parameters.AddWithValue("@istAktiv", Macro.istAktiv)
            _FBCommand.Parameters.AddWithValue("@MacroText", Macro.MacroText)
            _FBCommand.Parameters.AddWithValue("@paramName01", Macro.paramName01)
            _FBCommand.Parameters.AddWithValue("@paramName02", Macro.paramName02)
            _FBCommand.Parameters.AddWithValue("@paramName03", Macro.paramName03)
            _FBCommand.Parameters.AddWithValue("@paramName04", Macro.paramName04)
            _FBCommand.Parameters.AddWithValue("@paramName05", Macro.paramName05)
            _FBCommand.Parameters.AddWithValue("@paramName06", Macro.paramName06)
            _FBCommand.Parameters.AddWithValue("@paramName07", Macro.paramName07)
            _FBCommand.Parameters.AddWithValue("@paramName08", Macro.paramName08)
            _FBCommand.Parameters.AddWithValue("@paramName09", Macro.paramName09)
            _FBCommand.Parameters.AddWithValue("@paramName10", Macro.paramName10)
            _FBCommand.Parameters.AddWithValue("@StringParam01", Macro.StringParam01)
            _FBCommand.Parameters.AddWithValue("@StringParam02", Macro.StringParam02)
            _FBCommand.Parameters.AddWithValue("@StringParam03", Macro.StringParam03)
            _FBCommand.Parameters.AddWithValue("@StringParam04", Macro.StringParam04)
            _FBCommand.Parameters.AddWithValue("@StringParam05", Macro.StringParam05)
            _FBCommand.Parameters.AddWithValue("@StringParam06", Macro.StringParam06)
            _FBCommand.Parameters.AddWithValue("@StringParam07", Macro.StringParam07)
            _FBCommand.Parameters.AddWithValue("@StringParam08", Macro.StringParam08)
            _FBCommand.Parameters.AddWithValue("@StringParam09", Macro.StringParam09)
            _FBCommand.Parameters.AddWithValue("@StringParam10", Macro.StringParam10)
            _FBCommand.Parameters.AddWithValue("@StringParam11", Macro.StringParam11)
            _FBCommand.Parameters.AddWithValue("@StringParam12", Macro.StringParam12)
            _FBCommand.Parameters.AddWithValue("@StringParam13", Macro.StringParam13)
            _FBCommand.Parameters.AddWithValue("@StringParam14", Macro.StringParam14)
            _FBCommand.Parameters.AddWithValue("@StringParam15", Macro.StringParam15)
            _FBCommand.Parameters.AddWithValue("@StringParam16", Macro.StringParam16)
            _FBCommand.Parameters.AddWithValue("@StringParam17", Macro.StringParam17)
            _FBCommand.Parameters.AddWithValue("@StringParam18", Macro.StringParam18)
            _FBCommand.Parameters.AddWithValue("@StringParam19", Macro.StringParam19)
            _FBCommand.Parameters.AddWithValue("@StringParam20", Macro.StringParam20)
            _FBCommand.Parameters.AddWithValue("@StringParam21", Macro.StringParam21)
            _FBCommand.Parameters.AddWithValue("@StringParam22", Macro.StringParam22)
            _FBCommand.Parameters.AddWithValue("@StringParam23", Macro.StringParam23)
            _FBCommand.Parameters.AddWithValue("@StringParam24", Macro.StringParam24)
            _FBCommand.Parameters.AddWithValue("@StringParam25", Macro.StringParam25)
            _FBCommand.Parameters.AddWithValue("@NumericParam01", Macro.NumericParam01)
            _FBCommand.Parameters.AddWithValue("@NumericParam02", Macro.NumericParam02)
            _FBCommand.Parameters.AddWithValue("@NumericParam03", Macro.NumericParam03)
            _FBCommand.Parameters.AddWithValue("@NumericParam04", Macro.NumericParam04)
            _FBCommand.Parameters.AddWithValue("@NumericParam05", Macro.NumericParam05)
            _FBCommand.Parameters.AddWithValue("@NumericParam06", Macro.NumericParam06)
            _FBCommand.Parameters.AddWithValue("@NumericParam07", Macro.NumericParam07)
            _FBCommand.Parameters.AddWithValue("@NumericParam08", Macro.NumericParam08)
            _FBCommand.Parameters.AddWithValue("@NumericParam09", Macro.NumericParam09)
            _FBCommand.Parameters.AddWithValue("@NumericParam10", Macro.NumericParam10)
            _FBCommand.Parameters.AddWithValue("@IntParam01", Macro.IntParam01)
            _FBCommand.Parameters.AddWithValue("@IntParam02", Macro.IntParam02)
            _FBCommand.Parameters.AddWithValue("@IntParam03", Macro.IntParam03)
            _FBCommand.Parameters.AddWithValue("@IntParam04", Macro.IntParam04)
            _FBCommand.Parameters.AddWithValue("@IntParam05", Macro.IntParam05)
            _FBCommand.Parameters.AddWithValue("@IntParam06", Macro.IntParam06)
            _FBCommand.Parameters.AddWithValue("@IntParam07", Macro.IntParam07)
            _FBCommand.Parameters.AddWithValue("@IntParam08", Macro.IntParam08)
            _FBCommand.Parameters.AddWithValue("@IntParam09", Macro.IntParam09)
            _FBCommand.Parameters.AddWithValue("@IntParam10", Macro.IntParam10)
            If Macro.ID <= 0 Then
                ' ExecuteScalar reads the key produced by "returning ID". If the insert throws,
                ' Macro.ID keeps its old value of zero or below, so a retry will insert again.
                Macro.ID = Convert.ToInt64(_FBCommand.ExecuteScalar())
            Else
                ' The number of affected rows is not checked here. An ID that matches no row
                ' updates nothing, and the method still returns 1.
                _FBCommand.ExecuteNonQuery()
            End If

            ' 1 is returned only when every statement has run. Reaching the final Return 0 means
            ' the Catch block has already logged the error.
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(_FBCommand.Connection, _FBCommand, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Writes an imported macro, matching on sName instead of ID. It tries an UPDATE of the row
    ''' with that name and falls back to an INSERT when no row has it. An existing macro keeps its
    ''' database ID, and Macro.ID is only assigned when a new row is created.
    ''' </summary>
    Public Overrides Function schreibeMacroForImport(Macro As clsMacro) As Integer
        Dim _FBCommand As New FbCommand
        Try
            _FBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' sName does not appear in the SET list because it is the match key. The imported
            ' object's ID is never sent, so IDs from another database cannot collide with local
            ' ones.
            _FBCommand.CommandText = "UPDATE TMacros Set refMacroVorlage=@refMacroVorlage,istAktiv=@istAktiv,MacroText=@MacroText,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10," &
                    "StringParam01=@StringParam01,StringParam02=@StringParam02,StringParam03=@StringParam03,StringParam04=@StringParam04,StringParam05=@StringParam05,StringParam06=@StringParam06,StringParam07=@StringParam07,StringParam08=@StringParam08,StringParam09=@StringParam09,StringParam10=@StringParam10,StringParam11=@StringParam11,StringParam12=@StringParam12,StringParam13=@StringParam13,StringParam14=@StringParam14,StringParam15=@StringParam15,StringParam16=@StringParam16,StringParam17=@StringParam17,StringParam18=@StringParam18,StringParam19=@StringParam19,StringParam20=@StringParam20,StringParam21=@StringParam21,StringParam22=@StringParam22,StringParam23=@StringParam23,StringParam24=@StringParam24,StringParam25=@StringParam25," &
                    "NumericParam01=@NumericParam01,NumericParam02=@NumericParam02,NumericParam03=@NumericParam03,NumericParam04=@NumericParam04,NumericParam05=@NumericParam05,NumericParam06=@NumericParam06,NumericParam07=@NumericParam07,NumericParam08=@NumericParam08,NumericParam09=@NumericParam09,NumericParam10=@NumericParam10," &
                    "IntParam01=@IntParam01,IntParam02=@IntParam02,IntParam03=@IntParam03,IntParam04=@IntParam04,IntParam05=@IntParam05,IntParam06=@IntParam06,IntParam07=@IntParam07,IntParam08=@IntParam08,IntParam09=@IntParam09,IntParam10=@IntParam10" &
                    " where sName=@sName"
            _FBCommand.Parameters.Clear()
            _FBCommand.Parameters.AddWithValue("@sName", Macro.sName)
            _FBCommand.Parameters.AddWithValue("@refMacroVorlage", Macro.refMacroVorlage)
            _FBCommand.Parameters.AddWithValue("@istAktiv", Macro.istAktiv)
            _FBCommand.Parameters.AddWithValue("@MacroText", Macro.MacroText)
            _FBCommand.Parameters.AddWithValue("@paramName01", Macro.paramName01)
            _FBCommand.Parameters.AddWithValue("@paramName02", Macro.paramName02)
            _FBCommand.Parameters.AddWithValue("@paramName03", Macro.paramName03)
            _FBCommand.Parameters.AddWithValue("@paramName04", Macro.paramName04)
            _FBCommand.Parameters.AddWithValue("@paramName05", Macro.paramName05)
            _FBCommand.Parameters.AddWithValue("@paramName06", Macro.paramName06)
            _FBCommand.Parameters.AddWithValue("@paramName07", Macro.paramName07)
            _FBCommand.Parameters.AddWithValue("@paramName08", Macro.paramName08)
            _FBCommand.Parameters.AddWithValue("@paramName09", Macro.paramName09)
            _FBCommand.Parameters.AddWithValue("@paramName10", Macro.paramName10)
            _FBCommand.Parameters.AddWithValue("@StringParam01", Macro.StringParam01)
            _FBCommand.Parameters.AddWithValue("@StringParam02", Macro.StringParam02)
            _FBCommand.Parameters.AddWithValue("@StringParam03", Macro.StringParam03)
            _FBCommand.Parameters.AddWithValue("@StringParam04", Macro.StringParam04)
            _FBCommand.Parameters.AddWithValue("@StringParam05", Macro.StringParam05)
            _FBCommand.Parameters.AddWithValue("@StringParam06", Macro.StringParam06)
            _FBCommand.Parameters.AddWithValue("@StringParam07", Macro.StringParam07)
            _FBCommand.Parameters.AddWithValue("@StringParam08", Macro.StringParam08)
            _FBCommand.Parameters.AddWithValue("@StringParam09", Macro.StringParam09)
            _FBCommand.Parameters.AddWithValue("@StringParam10", Macro.StringParam10)
            _FBCommand.Parameters.AddWithValue("@StringParam11", Macro.StringParam11)
            _FBCommand.Parameters.AddWithValue("@StringParam12", Macro.StringParam12)
            _FBCommand.Parameters.AddWithValue("@StringParam13", Macro.StringParam13)
            _FBCommand.Parameters.AddWithValue("@StringParam14", Macro.StringParam14)
            _FBCommand.Parameters.AddWithValue("@StringParam15", Macro.StringParam15)
            _FBCommand.Parameters.AddWithValue("@StringParam16", Macro.StringParam16)
            _FBCommand.Parameters.AddWithValue("@StringParam17", Macro.StringParam17)
            _FBCommand.Parameters.AddWithValue("@StringParam18", Macro.StringParam18)
            _FBCommand.Parameters.AddWithValue("@StringParam19", Macro.StringParam19)
            _FBCommand.Parameters.AddWithValue("@StringParam20", Macro.StringParam20)
            _FBCommand.Parameters.AddWithValue("@StringParam21", Macro.StringParam21)
            _FBCommand.Parameters.AddWithValue("@StringParam22", Macro.StringParam22)
            _FBCommand.Parameters.AddWithValue("@StringParam23", Macro.StringParam23)
            _FBCommand.Parameters.AddWithValue("@StringParam24", Macro.StringParam24)
            _FBCommand.Parameters.AddWithValue("@StringParam25", Macro.StringParam25)
            _FBCommand.Parameters.AddWithValue("@NumericParam01", Macro.NumericParam01)
            _FBCommand.Parameters.AddWithValue("@NumericParam02", Macro.NumericParam02)
            _FBCommand.Parameters.AddWithValue("@NumericParam03", Macro.NumericParam03)
            _FBCommand.Parameters.AddWithValue("@NumericParam04", Macro.NumericParam04)
            _FBCommand.Parameters.AddWithValue("@NumericParam05", Macro.NumericParam05)
            _FBCommand.Parameters.AddWithValue("@NumericParam06", Macro.NumericParam06)
            _FBCommand.Parameters.AddWithValue("@NumericParam07", Macro.NumericParam07)
            _FBCommand.Parameters.AddWithValue("@NumericParam08", Macro.NumericParam08)
            _FBCommand.Parameters.AddWithValue("@NumericParam09", Macro.NumericParam09)
            _FBCommand.Parameters.AddWithValue("@NumericParam10", Macro.NumericParam10)
            _FBCommand.Parameters.AddWithValue("@IntParam01", Macro.IntParam01)
            _FBCommand.Parameters.AddWithValue("@IntParam02", Macro.IntParam02)
            _FBCommand.Parameters.AddWithValue("@IntParam03", Macro.IntParam03)
            _FBCommand.Parameters.AddWithValue("@IntParam04", Macro.IntParam04)
            _FBCommand.Parameters.AddWithValue("@IntParam05", Macro.IntParam05)
            _FBCommand.Parameters.AddWithValue("@IntParam06", Macro.IntParam06)
            _FBCommand.Parameters.AddWithValue("@IntParam07", Macro.IntParam07)
            _FBCommand.Parameters.AddWithValue("@IntParam08", Macro.IntParam08)
            _FBCommand.Parameters.AddWithValue("@IntParam09", Macro.IntParam09)
            _FBCommand.Parameters.AddWithValue("@IntParam10", Macro.IntParam10)
            ' ExecuteNonQuery returns the number of matched rows. For example, importing a name
            ' that already exists gives 1 and no insert follows; a name new to this database gives
            ' 0 and the INSERT below runs. If several rows share the name, all of them are
            ' overwritten and no insert happens.
            If _FBCommand.ExecuteNonQuery = 0 Then
                ' Only the command text changes. The parameter collection built above still holds
                ' every name the INSERT uses, including @sName, so nothing is re-added.
                _FBCommand.CommandText = "INSERT INTO TMacros (sName,refMacroVorlage,istAktiv,MacroText,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10," &
                    "StringParam01,StringParam02,StringParam03,StringParam04,StringParam05,StringParam06,StringParam07,StringParam08,StringParam09,StringParam10,StringParam11,StringParam12,StringParam13,StringParam14,StringParam15,StringParam16,StringParam17,StringParam18,StringParam19,StringParam20,StringParam21,StringParam22,StringParam23,StringParam24,StringParam25," &
                    "NumericParam01,NumericParam02,NumericParam03,NumericParam04,NumericParam05,NumericParam06,NumericParam07,NumericParam08,NumericParam09,NumericParam10," &
                    "IntParam01,IntParam02,IntParam03,IntParam04,IntParam05,IntParam06,IntParam07,IntParam08,IntParam09,IntParam10)" &
                    " VALUES (@sName,@refMacroVorlage,@istAktiv,@MacroText,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10," &
                    "@StringParam01,@StringParam02,@StringParam03,@StringParam04,@StringParam05,@StringParam06,@StringParam07,@StringParam08,@StringParam09,@StringParam10,@StringParam11,@StringParam12,@StringParam13,@StringParam14,@StringParam15,@StringParam16,@StringParam17,@StringParam18,@StringParam19,@StringParam20,@StringParam21,@StringParam22,@StringParam23,@StringParam24,@StringParam25," &
                    "@NumericParam01,@NumericParam02,@NumericParam03,@NumericParam04,@NumericParam05,@NumericParam06,@NumericParam07,@NumericParam08,@NumericParam09,@NumericParam10," &
                    "@IntParam01,@IntParam02,@IntParam03,@IntParam04,@IntParam05,@IntParam06,@IntParam07,@IntParam08,@IntParam09,@IntParam10) returning ID"
                ' The new key is stored only on this branch. On the update branch, Macro.ID keeps
                ' whatever value the caller passed in.
                Macro.ID = Convert.ToInt64(_FBCommand.ExecuteScalar())
            End If

            Return 1
        Catch ex As Exception
            ' Any failure, whether in the update or in the insert that follows it, ends here and
            ' makes the method return 0. An update that has already succeeded is not undone by
            ' this code.
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(_FBCommand.Connection, _FBCommand, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Deletes every TMailing row whose sName equals the argument. A name with no row deletes
    ''' nothing and raises no error. Because this is a Sub and errors are only logged, the caller
    ''' cannot tell whether anything was removed.
    ''' </summary>
    Public Overrides Sub LoescheMail(sName As String)
        Dim _FBCommand = New FbCommand

        Try
            _FBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' Parameters are set before the command text, which is fine: the values are bound only
            ' when ExecuteNonQuery runs.
            _FBCommand.Parameters.Clear()
            _FBCommand.Parameters.AddWithValue("@sName", sName)
            _FBCommand.CommandText = "DELETE FROM TMailing WHERE sName=@sName"
            _FBCommand.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(_FBCommand.Connection, _FBCommand, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Saves one mail server entry and returns 1 on success or 0 on failure. A new entry (ID of
    ''' zero or below) is inserted and gets its generated ID written back into Mail.ID. An existing
    ''' one is updated by name. New names with a leading "!" also get three companion configuration
    ''' entries created first.
    ''' </summary>
    Public Overrides Function schreibeMail(Mail As clsMail) As Integer
        Dim _FBCommand As New FbCommand

        Try
            _FBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            If Mail.ID <= 0 Then
                ' The leading "!" is checked only for new entries and is removed from Mail.sName
                ' itself, so both the caller's object and the stored row end up without it. A null
                ' sName throws here, which is logged, and the method returns 0.
                If Mail.sName.StartsWith("!") Then
                    Mail.sName = Mail.sName.Remove(0, 1)
                    ' Worked example: "!Welcome" becomes Mail.sName "Welcome", and entries named
                    ' WelcomeSender, WelcomeBetreff and WelcomeText are created, each a _String
                    ' value with history 1. The Replace call drops any further "!" only from these
                    ' configuration names. So "!a!b" is stored as "a!b", while its entries are
                    ' named abSender, abBetreff and abText.
                    schreibeDataKonfigBySNameWithoutReload(New clsDataKonfig With {.sName = Mail.sName.Replace("!", "") & "Sender", .bez = Mail.sName.Replace("!", "") & "Sender", .valuetyp = clsDataKonfig.DataKonfigTyp._String, .history = 1})
                    schreibeDataKonfigBySNameWithoutReload(New clsDataKonfig With {.sName = Mail.sName.Replace("!", "") & "Betreff", .bez = Mail.sName.Replace("!", "") & "Betreff", .valuetyp = clsDataKonfig.DataKonfigTyp._String, .history = 1})
                    schreibeDataKonfigBySNameWithoutReload(New clsDataKonfig With {.sName = Mail.sName.Replace("!", "") & "Text", .bez = Mail.sName.Replace("!", "") & "Text", .valuetyp = clsDataKonfig.DataKonfigTyp._String, .history = 1})
                End If
                ' These three configuration writes finish before this insert runs.
                _FBCommand.CommandText = "INSERT INTO TMailing (sName,Server,Username,Passwort,SSL,Port) VALUES (@sName,@Server,@Username,@Passwort,@SSL,@Port) returning ID"
            Else
                ' This is keyed on sName, as in schreibeMacroForImport. A positive ID whose
                ' sName has no row updates nothing and still returns 1.
                _FBCommand.CommandText = "UPDATE TMailing Set Server=@Server,Username=@Username,Passwort=@Passwort,SSL=@SSL,Port=@Port where sName=@sName"
            End If

            _FBCommand.Parameters.Clear()
            ' The value is read only now, after any "!" has been stripped, so the stripped name is
            ' the one that is inserted.
            _FBCommand.Parameters.AddWithValue("@sName", Mail.sName)
            _FBCommand.Parameters.AddWithValue("@Server", Mail.Server)
            _FBCommand.Parameters.AddWithValue("@Username", Mail.Username)
            _FBCommand.Parameters.AddWithValue("@Passwort", Mail.Passwort)
            _FBCommand.Parameters.AddWithValue("@SSL", Mail.SSL)
            _FBCommand.Parameters.AddWithValue("@Port", Mail.Port)
            If Mail.ID <= 0 Then
                ' ExecuteScalar reads the key from "returning ID". Convert.ToInt64 accepts
                ' whatever integer type the provider hands back.
                Mail.ID = Convert.ToInt64(_FBCommand.ExecuteScalar())
            Else
                ' As in the macro update, the affected-row count is ignored, and 1 is returned
                ' even when nothing changed.
                _FBCommand.ExecuteNonQuery()
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(_FBCommand.Connection, _FBCommand, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Import counterpart of schreibeMail. It updates the TMailing row with the same sName and
    ''' inserts a new row only if none matched. Unlike schreibeMail, it does no "!" handling and
    ''' creates no configuration entries, so imported names are stored exactly as given.
    ''' </summary>
    Public Overrides Function schreibeMailForImport(Mail As clsMail) As Integer
        Dim _FBCommand As New FbCommand

        Try
            _FBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            _FBCommand.CommandText = "UPDATE TMailing Set Server=@Server,Username=@Username,Passwort=@Passwort,SSL=@SSL,Port=@Port where sName=@sName"
            _FBCommand.Parameters.Clear()
            _FBCommand.Parameters.AddWithValue("@sName", Mail.sName)
            _FBCommand.Parameters.AddWithValue("@Server", Mail.Server)
            _FBCommand.Parameters.AddWithValue("@Username", Mail.Username)
            _FBCommand.Parameters.AddWithValue("@Passwort", Mail.Passwort)
            _FBCommand.Parameters.AddWithValue("@SSL", Mail.SSL)
            _FBCommand.Parameters.AddWithValue("@Port", Mail.Port)
            ' A count of 0 means the name is unknown here. The parameters bound for the UPDATE are
            ' reused unchanged by the INSERT, since both statements use the same six names.
            If _FBCommand.ExecuteNonQuery = 0 Then
                _FBCommand.CommandText = "INSERT INTO TMailing (sName,Server,Username,Passwort,SSL,Port) VALUES (@sName,@Server,@Username,@Passwort,@SSL,@Port) returning ID"
                ' Mail.ID changes only when a row is created. A matched import keeps the ID the
                ' caller supplied, which may not be the local row's ID.
                Mail.ID = Convert.ToInt64(_FBCommand.ExecuteScalar())
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(_FBCommand.Connection, _FBCommand, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Returns every TMailing row as a clsMail, in whatever order Firebird delivers them, since the
    ''' query has no ORDER BY. If an exception occurs partway through, it is logged and the rows
    ''' read so far are still returned. An empty or unreadable table therefore gives an empty
    ''' collection, never Nothing.
    ''' </summary>
    Public Overrides Function LoadAllMailing() As ObservableCollection(Of clsMail)
        Dim RV As New ObservableCollection(Of clsMail)
        Dim _FBCommand As New FbCommand
        Dim _FBReader As FbDataReader = Nothing

        Try

            _FBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            _FBCommand.CommandText = "SELECT * FROM TMailing"

            ' The reader is declared outside the Try, so the Finally block can pass it to
            ' ReleaseFBObjects. It is still Nothing there if ExecuteReader failed.
            _FBReader = _FBCommand.ExecuteReader()

            While _FBReader.Read

                Dim tmp As New clsMail

                ' ID is converted without a DBNull check, so a row with a NULL ID would throw and
                ' end the loop at that row.
                tmp.ID = Convert.ToInt32(_FBReader("ID"))
                ' Columns holding NULL are skipped, so the property keeps the default that clsMail
                ' gives it.
                If Not IsDBNull(_FBReader("sName")) Then tmp.sName = _FBReader("sName").ToString
                If Not IsDBNull(_FBReader("Server")) Then tmp.Server = _FBReader("Server").ToString
                If Not IsDBNull(_FBReader("Username")) Then tmp.Username = _FBReader("Username").ToString
                If Not IsDBNull(_FBReader("Passwort")) Then tmp.Passwort = _FBReader("Passwort").ToString
                ' Convert.ToBoolean accepts the column whether the provider returns it as a
                ' boolean or as a number, where 0 means False and any other value means True.
                If Not IsDBNull(_FBReader("SSL")) Then tmp.SSL = Convert.ToBoolean(_FBReader("SSL"))
                ' DirectCast performs no conversion, so this works only when the provider returns
                ' Port boxed as an Integer. Any other numeric type raises InvalidCastException,
                ' which is logged and stops the read at this row.
                If Not IsDBNull(_FBReader("Port")) Then tmp.Port = DirectCast(_FBReader("Port"), Integer)
                ' Set on every loaded entry, so later code can tell that Passwort holds the value
                ' read from TMailing rather than one typed in by a user.
                tmp.PwIsCrypted = True

                RV.Add(tmp)
            End While

        Catch ex As Exception
            ' Rows added before the failure stay in RV. Callers get a partial list with no error
            ' signal beyond the log.
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(_FBCommand.Connection, _FBCommand, _FBReader)
        End Try

        Return RV
    End Function

End Class
