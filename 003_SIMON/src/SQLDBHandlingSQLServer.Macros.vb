' Stores and reads macros and macro templates in SQL Server. LoadMacros maps rows of TMacros onto
' clsMacro objects, the two delete methods remove rows by sName, and the two template writers
' insert into or update TMacroVorlagen from a clsMacroVorlage. Each method gets its own connection
' from GetNewSqlConnection with the config connection type and hands connection, command and
' reader to ReleaseSQLObjects in a Finally block, so that step runs on success and on failure.
' Exceptions are not rethrown: they go to modLogWrapperDLL.LogError, and the method returns what
' it has, which is a partial or empty list or 0 from the writers. Updates and deletes match rows
' by sName, while inserts fill the object's ID from the OUTPUT Inserted.ID clause.
Option Explicit On
Option Infer On

Imports PelnoVia
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports FirebirdSql.Data.FirebirdClient


Partial Public Class SQLDBHandlingSQLServer
  Inherits SQLDBHandlingBase


#Region "Macros"
  ''' <summary>
  ''' Builds one clsMacro per row of TMacros. With nurAktiv True only rows with istaktiv=1 are read,
  ''' sorted by sName; with False every row is read. If any step throws, the error is logged and the
  ''' list built so far is returned, so a caller can receive a partial or empty list instead of an
  ''' exception.
  ''' </summary>
  Public Overrides Function LoadMacros(ByVal nurAktiv As Boolean) As ObservableCollection(Of clsMacro)
    Dim myLog As New ObservableCollection(Of clsMacro)
    Dim myCMD As New SqlCommand
    Dim myReader As SqlDataReader = Nothing

    Try
      If nurAktiv = True Then
        myCMD.CommandText = "Select * FROM TMacros where istaktiv=1 ORDER BY sName"
      Else
        ' This branch has no ORDER BY, so the order of rows is whatever SQL Server returns; only
        ' the active-only query guarantees sorting by name.
        myCMD.CommandText = "Select * FROM TMacros"
      End If

      myCMD.Parameters.Clear()
      ' The reader below is read on this connection, so the connection has to stay usable until
      ' the loop ends; it is handed back only in the Finally block.
      myCMD.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myReader = myCMD.ExecuteReader

      While myReader.Read
        ' A new object for each row, so any property whose column is NULL keeps whatever default
        ' clsMacro gives it.
        Dim neueDBLogmeldung As New clsMacro

        ' ID is the only column read without a DBNull check: Convert.ToInt64 of DBNull throws,
        ' which ends the loop through the Catch block and returns the macros read up to that row.
        neueDBLogmeldung.ID = Convert.ToInt64(myReader.Item("ID"))
        ' Every nullable column follows the same pattern: on DBNull the property is left
        ' untouched, otherwise text columns are copied through ToString.
        If PortingFromFramework.IsDBNull(myReader.Item("refMacroVorlage")) = False Then neueDBLogmeldung.refMacroVorlage = myReader.Item("refMacroVorlage").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("sName")) = False Then neueDBLogmeldung.sName = myReader.Item("sName").ToString
        ' Convert.ToInt32 turns a boolean column value into 1 or 0, so True from a bit column
        ' becomes istAktiv = 1.
        If PortingFromFramework.IsDBNull(myReader.Item("istAktiv")) = False Then neueDBLogmeldung.istAktiv = Convert.ToInt32(myReader.Item("istAktiv"))

        If PortingFromFramework.IsDBNull(myReader.Item("MacroText")) = False Then neueDBLogmeldung.MacroText = myReader.Item("MacroText").ToString

        ' The ten parameter names, paramName01 to paramName10, are read in the same way as the
        ' other text columns.
        If PortingFromFramework.IsDBNull(myReader.Item("paramName01")) = False Then neueDBLogmeldung.paramName01 = myReader.Item("paramName01").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("paramName02")) = False Then neueDBLogmeldung.paramName02 = myReader.Item("paramName02").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("paramName03")) = False Then neueDBLogmeldung.paramName03 = myReader.Item("paramName03").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("paramName04")) = False Then neueDBLogmeldung.paramName04 = myReader.Item("paramName04").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("paramName05")) = False Then neueDBLogmeldung.paramName05 = myReader.Item("paramName05").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("paramName06")) = False Then neueDBLogmeldung.paramName06 = myReader.Item("paramName06").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("paramName07")) = False Then neueDBLogmeldung.paramName07 = myReader.Item("paramName07").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("paramName08")) = False Then neueDBLogmeldung.paramName08 = myReader.Item("paramName08").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("paramName09")) = False Then neueDBLogmeldung.paramName09 = myReader.Item("paramName09").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("paramName10")) = False Then neueDBLogmeldung.paramName10 = myReader.Item("paramName10").ToString

        ' Twenty-five string parameter slots, StringParam01 to StringParam25; each one needs a
        ' matching column in TMacros, or Item throws for that name.
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam01")) = False Then neueDBLogmeldung.StringParam01 = myReader.Item("StringParam01").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam02")) = False Then neueDBLogmeldung.StringParam02 = myReader.Item("StringParam02").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam03")) = False Then neueDBLogmeldung.StringParam03 = myReader.Item("StringParam03").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam04")) = False Then neueDBLogmeldung.StringParam04 = myReader.Item("StringParam04").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam05")) = False Then neueDBLogmeldung.StringParam05 = myReader.Item("StringParam05").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam06")) = False Then neueDBLogmeldung.StringParam06 = myReader.Item("StringParam06").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam07")) = False Then neueDBLogmeldung.StringParam07 = myReader.Item("StringParam07").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam08")) = False Then neueDBLogmeldung.StringParam08 = myReader.Item("StringParam08").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam09")) = False Then neueDBLogmeldung.StringParam09 = myReader.Item("StringParam09").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam10")) = False Then neueDBLogmeldung.StringParam10 = myReader.Item("StringParam10").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam11")) = False Then neueDBLogmeldung.StringParam11 = myReader.Item("StringParam11").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam12")) = False Then neueDBLogmeldung.StringParam12 = myReader.Item("StringParam12").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam13")) = False Then neueDBLogmeldung.StringParam13 = myReader.Item("StringParam13").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam14")) = False Then neueDBLogmeldung.StringParam14 = myReader.Item("StringParam14").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam15")) = False Then neueDBLogmeldung.StringParam15 = myReader.Item("StringParam15").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam16")) = False Then neueDBLogmeldung.StringParam16 = myReader.Item("StringParam16").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam17")) = False Then neueDBLogmeldung.StringParam17 = myReader.Item("StringParam17").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam18")) = False Then neueDBLogmeldung.StringParam18 = myReader.Item("StringParam18").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam19")) = False Then neueDBLogmeldung.StringParam19 = myReader.Item("StringParam19").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam20")) = False Then neueDBLogmeldung.StringParam20 = myReader.Item("StringParam20").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam21")) = False Then neueDBLogmeldung.StringParam21 = myReader.Item("StringParam21").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam22")) = False Then neueDBLogmeldung.StringParam22 = myReader.Item("StringParam22").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam23")) = False Then neueDBLogmeldung.StringParam23 = myReader.Item("StringParam23").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam24")) = False Then neueDBLogmeldung.StringParam24 = myReader.Item("StringParam24").ToString
        If PortingFromFramework.IsDBNull(myReader.Item("StringParam25")) = False Then neueDBLogmeldung.StringParam25 = myReader.Item("StringParam25").ToString

        If PortingFromFramework.IsDBNull(myReader.Item("NumericParam01")) = False Then neueDBLogmeldung.NumericParam01 = Convert.ToDouble(myReader.Item("NumericParam01"))
        If PortingFromFramework.IsDBNull(myReader.Item("NumericParam02")) = False Then neueDBLogmeldung.NumericParam02 = Convert.ToDouble(myReader.Item("NumericParam02"))
        If PortingFromFramework.IsDBNull(myReader.Item("NumericParam03")) = False Then neueDBLogmeldung.NumericParam03 = Convert.ToDouble(myReader.Item("NumericParam03"))
        If PortingFromFramework.IsDBNull(myReader.Item("NumericParam04")) = False Then neueDBLogmeldung.NumericParam04 = Convert.ToDouble(myReader.Item("NumericParam04"))
        If PortingFromFramework.IsDBNull(myReader.Item("NumericParam05")) = False Then neueDBLogmeldung.NumericParam05 = Convert.ToDouble(myReader.Item("NumericParam05"))
        If PortingFromFramework.IsDBNull(myReader.Item("NumericParam06")) = False Then neueDBLogmeldung.NumericParam06 = Convert.ToDouble(myReader.Item("NumericParam06"))
        If PortingFromFramework.IsDBNull(myReader.Item("NumericParam07")) = False Then neueDBLogmeldung.NumericParam07 = Convert.ToDouble(myReader.Item("NumericParam07"))
        If PortingFromFramework.IsDBNull(myReader.Item("NumericParam08")) = False Then neueDBLogmeldung.NumericParam08 = Convert.ToDouble(myReader.Item("NumericParam08"))
        If PortingFromFramework.IsDBNull(myReader.Item("NumericParam09")) = False Then neueDBLogmeldung.NumericParam09 = Convert.ToDouble(myReader.Item("NumericParam09"))
        If PortingFromFramework.IsDBNull(myReader.Item("NumericParam10")) = False Then neueDBLogmeldung.NumericParam10 = Convert.ToDouble(myReader.Item("NumericParam10"))

        ' Ten integer slots widened to Int64 with Convert.ToInt64.
        If PortingFromFramework.IsDBNull(myReader.Item("IntParam01")) = False Then neueDBLogmeldung.IntParam01 = Convert.ToInt64(myReader.Item("IntParam01"))
        If PortingFromFramework.IsDBNull(myReader.Item("IntParam02")) = False Then neueDBLogmeldung.IntParam02 = Convert.ToInt64(myReader.Item("IntParam02"))
        If PortingFromFramework.IsDBNull(myReader.Item("IntParam03")) = False Then neueDBLogmeldung.IntParam03 = Convert.ToInt64(myReader.Item("IntParam03"))
        If PortingFromFramework.IsDBNull(myReader.Item("IntParam04")) = False Then neueDBLogmeldung.IntParam04 = Convert.ToInt64(myReader.Item("IntParam04"))
        If PortingFromFramework.IsDBNull(myReader.Item("IntParam05")) = False Then neueDBLogmeldung.IntParam05 = Convert.ToInt64(myReader.Item("IntParam05"))
        If PortingFromFramework.IsDBNull(myReader.Item("IntParam06")) = False Then neueDBLogmeldung.IntParam06 = Convert.ToInt64(myReader.Item("IntParam06"))
        If PortingFromFramework.IsDBNull(myReader.Item("IntParam07")) = False Then neueDBLogmeldung.IntParam07 = Convert.ToInt64(myReader.Item("IntParam07"))
        If PortingFromFramework.IsDBNull(myReader.Item("IntParam08")) = False Then neueDBLogmeldung.IntParam08 = Convert.ToInt64(myReader.Item("IntParam08"))
        If PortingFromFramework.IsDBNull(myReader.Item("IntParam09")) = False Then neueDBLogmeldung.IntParam09 = Convert.ToInt64(myReader.Item("IntParam09"))
        If PortingFromFramework.IsDBNull(myReader.Item("IntParam10")) = False Then neueDBLogmeldung.IntParam10 = Convert.ToInt64(myReader.Item("IntParam10"))

        ' The object is added only after every column has been mapped, so a conversion failure
        ' partway through a row leaves that row out of the result entirely.
        myLog.Add(neueDBLogmeldung)

      End While

    Catch ex As Exception
      ' The exception is swallowed here, so the caller cannot tell a failed read from a table with
      ' no matching rows.
      modLogWrapperDLL.LogError(ex, True, False)
    Finally
      ' Runs after a normal return as well as after an error; myReader is still Nothing if the
      ' failure came before ExecuteReader.
      ReleaseSQLObjects(myCMD.Connection, myCMD, myReader)
    End Try

    Return myLog
  End Function


  ''' <summary>
  ''' Deletes every template row whose sName equals the argument. Matching no row is not an error,
  ''' and a failure is only logged. The reader is never used and reaches ReleaseSQLObjects as
  ''' Nothing.
  ''' </summary>
  Public Overrides Sub LoescheMacroVorlage(sName As String)
    Dim myCMD As New SqlCommand
    Dim myReader As SqlDataReader = Nothing

    Try
      myCMD.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myCMD.Parameters.Clear()
      ' The name is bound as a parameter, so quotes or other SQL characters in it stay part of the
      ' value and are not read as SQL text.
      myCMD.Parameters.AddWithValue("@sName", sName)
      myCMD.CommandText = "DELETE FROM TMacroVorlagen WHERE sName=@sName"

      myCMD.ExecuteNonQuery()


    Catch ex As Exception
      modLogWrapperDLL.LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD.Connection, myCMD, myReader)
    End Try
  End Sub
  ''' <summary>
  ''' Deletes macros from TMacros by name in the same way; if several rows share the name, all of
  ''' them are removed.
  ''' </summary>
  Public Overrides Sub LoescheMacro(sName As String)
    Dim myCMD As New SqlCommand
    Dim myReader As SqlDataReader = Nothing

    Try
      myCMD.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myCMD.Parameters.Clear()
      myCMD.Parameters.AddWithValue("@sName", sName)
      myCMD.CommandText = "DELETE FROM TMacros WHERE sName=@sName"

      myCMD.ExecuteNonQuery()


    Catch ex As Exception
      modLogWrapperDLL.LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD.Connection, myCMD, myReader)
    End Try
  End Sub
  ''' <summary>
  ''' Writes a template for an import, keyed on sName: it tries an UPDATE first and inserts only
  ''' when no row was changed. Unlike schreibeMacroVorlage, the ID passed in does not choose the
  ''' path. Returns 1 on success and 0 after a logged exception.
  ''' </summary>
  Public Overrides Function schreibeMacroVorlageForImport(MacroVorlage As clsMacroVorlage) As Integer
    Dim myCMD As New SqlCommand
    Dim myReader As SqlDataReader = Nothing

    Try
      myCMD.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myCMD.CommandText = "UPDATE TMacroVorlagen SET MacroText=@MacroText,MacroXAML=@MacroXAML,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10 where sName=@sName"

      ' The parameters are bound once and reused by the INSERT below, because both statements use
      ' the same parameter names; in the UPDATE, sName only selects the row and is not changed.
      myCMD.Parameters.Clear()
      myCMD.Parameters.AddWithValue("@sName", MacroVorlage.sName)
      myCMD.Parameters.AddWithValue("@MacroText", MacroVorlage.MacroText)
      myCMD.Parameters.AddWithValue("@MacroXAML", MacroVorlage.MacroXAML)

      ' A property that is Nothing gives a parameter with no value, which SQL Server reports as a
      ' missing parameter; that exception is logged and the function returns 0.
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

      ' ExecuteNonQuery returns the number of rows changed. For example, importing template "A"
      ' when no row has that name returns 0 and leads to the insert; if two rows are named "A",
      ' both are updated, 2 is returned, and nothing is inserted.
      If myCMD.ExecuteNonQuery() = 0 Then
        ' Only CommandText changes here; the parameter collection filled for the UPDATE stays
        ' attached to the command and supplies the INSERT values.
        myCMD.CommandText = "INSERT INTO TMacroVorlagen (sName,MacroText,MacroXAML,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10) OUTPUT Inserted.ID VALUES (@sName,@MacroText,@MacroXAML,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10)"

        ' OUTPUT Inserted.ID returns the new row's ID as a one-cell result, which ExecuteScalar
        ' reads. When the UPDATE matched a row, the object's ID is left as it was passed in.
        MacroVorlage.ID = Convert.ToInt64(myCMD.ExecuteScalar)
      End If

      ' Leaving from inside the Try still runs the Finally block, so the connection is released
      ' before the caller gets 1.
      Return 1 ' alles ok

    Catch ex As Exception
      modLogWrapperDLL.LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD.Connection, myCMD, myReader)
    End Try

    ' Reached only when the Catch block ran, so 0 always means an exception was logged.
    Return 0
  End Function

  ''' <summary>
  ''' Saves a template and chooses the statement by ID: an ID of 0 or less means a new row to
  ''' insert, and any other ID means an UPDATE. The UPDATE matches by sName, not by ID, so an object
  ''' with ID 12 whose sName matches no row changes nothing and still returns 1.
  ''' </summary>
  Public Overrides Function schreibeMacroVorlage(MacroVorlage As clsMacroVorlage) As Integer
    Dim myCMD As New SqlCommand
    Dim myReader As SqlDataReader = Nothing

    Try
      myCMD.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

      ' For example, ID 0 or -1 takes the INSERT path, and ID 12 takes the UPDATE path.
      If MacroVorlage.ID <= 0 Then
        myCMD.CommandText = "INSERT INTO TMacroVorlagen (sName,MacroText,MacroXAML,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10) OUTPUT Inserted.ID VALUES (@sName,@MacroText,@MacroXAML,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10)"
      Else
        myCMD.CommandText = "UPDATE TMacroVorlagen Set MacroText=@MacroText,MacroXAML=@MacroXAML,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10 where sName=@sName"
      End If

      ' The same parameters serve both statements: the INSERT writes all of them, while the UPDATE
      ' uses @sName only in its WHERE clause.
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

      ' ID has not changed since the first check, so this repeats the branch chosen above and runs
      ' the statement that matches it.
      If MacroVorlage.ID <= 0 Then
        ' Once the insert has run, ID is positive, so saving the same object again takes the
        ' UPDATE path.
        MacroVorlage.ID = Convert.ToInt64(myCMD.ExecuteScalar)
      Else
        ' The number of rows changed is ignored here, so an UPDATE that matches no row still leads
        ' to a return of 1.
        myCMD.ExecuteNonQuery()
      End If

      Return 1 ' alles ok

    Catch ex As Exception
      modLogWrapperDLL.LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD.Connection, myCMD, myReader)
    End Try

    ' Reached only after an exception has been logged in the Catch block.
    Return 0
  End Function

#End Region

End Class
