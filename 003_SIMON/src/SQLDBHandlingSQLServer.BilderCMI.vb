' Reads and writes picture records and the settings tables for CMI CGI polling and UDP CMI read
' and write entries on SQL Server. Every method opens its own config-type connection through
' GetNewSqlConnection and hands the connection, the command and any reader to ReleaseSQLObjects in
' its Finally block. Exceptions go to LogError and are never rethrown; instead the caller gets a
' fallback result (0, False, a partly filled list or Nothing). The two CGI setting writers act as
' upserts: an UPDATE on a key column, then an INSERT when no row matched. The UDP and CGI-data
' readers attach entries from _newDataConfigCache by refSName, so that cache must be filled before
' they run.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports PelnoVia

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Computes the next picture ID as the scalar from the query plus one, so a current value of 41
    ''' yields 42. An empty result gives Nothing, which Convert.ToInt64 turns into 0, so the method
    ''' returns 1. Any exception is logged and the method falls through to return 0, which therefore
    ''' marks failure.
    ''' </summary>
    Public Overrides Function newBildID() As Long

        Dim cmdDatabase As New SqlCommand
        Try
            cmdDatabase.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmdDatabase.CommandText = "select gen_id(GEN_TBILDER_ID, 0) from rdb$database;"
            Return Convert.ToInt64(cmdDatabase.ExecuteScalar) + 1

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Finally also runs after the Return inside Try, so the connection and command are
            ' released on the success path as well.
            ReleaseSQLObjects(cmdDatabase.Connection, cmdDatabase, Nothing)
        End Try

        Return 0L

    End Function

    ''' <summary>
    ''' Returns True as soon as the DELETE executes, whatever the row count, so an ID with no
    ''' matching row still reports True. Only an exception gives False.
    ''' </summary>
    Public Overrides Function DeleteBildByID(ID As Long) As Boolean

        Dim cmdDatabase As New SqlCommand
        Try
            cmdDatabase.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmdDatabase.CommandText = "DELETE FROM TBILDER WHERE ID=@ID"
            cmdDatabase.Parameters.Clear()
            cmdDatabase.Parameters.AddWithValue("@ID", ID)
            cmdDatabase.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmdDatabase.Connection, cmdDatabase, Nothing)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns every picture row sorted by pfad, as a new list on each call. When withBinary is
    ''' set, the binary column is also selected and copied. On an error the rows read before the
    ''' failure are still returned, so an empty list can mean either no rows or an early failure.
    ''' </summary>
    Public Overrides Function LoadBilder(Optional Upload As Boolean = False, Optional withBinary As Boolean = False) As ObservableCollection(Of clsBilder)

        Dim Bilderliste As New ObservableCollection(Of clsBilder)
        Dim cmdDatabase As New SqlCommand
        Dim recRead As SqlDataReader = Nothing
        Try
            If withBinary = True Then
                cmdDatabase.CommandText = "SELECT ID,pfad,Orgname,binary FROM TBilder"
            Else
                cmdDatabase.CommandText = "SELECT ID,pfad,Orgname FROM TBilder"
            End If
            ' The sort clause is appended after either SELECT branch, so both column sets come
            ' back in the same order.
            cmdDatabase.CommandText &= " ORDER BY pfad"

            cmdDatabase.Parameters.Clear()
            cmdDatabase.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            recRead = cmdDatabase.ExecuteReader()


            Dim eineResultCol As New clsBilder

            While recRead.Read
                eineResultCol = New clsBilder
                ' ID is narrowed to Int32 here. A stored value above Int32.MaxValue makes Convert
                ' throw, and the Catch below then ends the loop with only the earlier rows in the
                ' list.
                eineResultCol.ID = Convert.ToInt32(recRead("ID"))
                If PortingFromFramework.IsDBNull(recRead("pfad")) = False Then eineResultCol.pfad = recRead("pfad").ToString
                If PortingFromFramework.IsDBNull(recRead("Orgname")) = False Then eineResultCol.Orgname = recRead("Orgname").ToString
                ' The Binary column is only read when it was selected. Asking the reader for a
                ' column that is not in the result throws, so this check must stay in line with
                ' the SELECT choice above.
                If withBinary = True Then
                    If PortingFromFramework.IsDBNull(recRead("Binary")) = False Then eineResultCol.Binary = CType(recRead("Binary"), Byte())
                End If
                Bilderliste.Add(eineResultCol)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmdDatabase.Connection, cmdDatabase, recRead)
        End Try

        Return Bilderliste

    End Function

    ''' <summary>
    ''' Loads one picture including its binary data. The result is Nothing when no row matches the
    ''' ID or when an error occurs. If several rows were to match, each overwrites ResultCol and the
    ''' last one wins.
    ''' </summary>
    Public Overrides Function LoadBildWithBinaryByID(_id As Long) As clsBilder

        Dim ResultCol As clsBilder = Nothing
        Dim cmdDatabase As New SqlCommand
        Dim recRead As SqlDataReader = Nothing

        Try
            cmdDatabase.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            ' The numeric ID is written into the SQL text as its decimal digits instead of being
            ' passed as a parameter.
            cmdDatabase.CommandText = "SELECT * FROM TBilder WHERE id=" & _id.ToString
            recRead = cmdDatabase.ExecuteReader

            While recRead.Read
                ResultCol = New clsBilder
                ResultCol.ID = Convert.ToInt32(recRead("ID"))
                If PortingFromFramework.IsDBNull(recRead("pfad")) = False Then ResultCol.pfad = recRead("pfad").ToString
                If PortingFromFramework.IsDBNull(recRead("Orgname")) = False Then ResultCol.Orgname = recRead("Orgname").ToString
                If PortingFromFramework.IsDBNull(recRead("Binary")) = False Then ResultCol.Binary = CType(recRead("Binary"), Byte())
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmdDatabase.Connection, cmdDatabase, recRead)
        End Try

        Return ResultCol

    End Function

    ''' <summary>
    ''' Upsert keyed on divtag: refSName is updated for an existing tag, or a new row is inserted.
    ''' Returns 1 when either statement ran and 0 after a logged error.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGIDATA(Config As clsConfigCMICGIDATA) As Integer

        Dim cmdDatabase As New SqlCommand

        Try
            cmdDatabase.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmdDatabase.CommandText = "UPDATE TCONFIGCMICGIDATA SET refSName=@refSName where divtag=@divtag"
            cmdDatabase.Parameters.Clear()
            cmdDatabase.Parameters.AddWithValue("@refSName", Config.refSName)
            cmdDatabase.Parameters.AddWithValue("@divtag", Config.divTag)
            ' ExecuteNonQuery returns the affected row count. When it is 0 (for example, the tag
            ' is not stored yet), the same command is reused with its parameters still attached,
            ' so the INSERT can use @refSName and @divtag without adding them again.
            If cmdDatabase.ExecuteNonQuery = 0 Then
                cmdDatabase.CommandText = "INSERT INTO TCONFIGCMICGIDATA (refSName,  divtag) VALUES (@refSName, @divtag)"
                cmdDatabase.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmdDatabase.Connection, cmdDatabase, Nothing)
        End Try
        Return 0

    End Function

    ''' <summary>
    ''' Upsert keyed on bez: the connection fields for that name are updated, or a new row is
    ''' inserted. Returns 1 on success and 0 after a logged error.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGINET(Config As clsConfigCMICGINET) As Integer

        Dim cmdDatabase As New SqlCommand

        Try
            cmdDatabase.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmdDatabase.CommandText = "UPDATE TCONFIGCMICGINET SET ip=@ip, cgi=@cgi, username=@username, pass=@pass, interval=@interval where bez=@bez"
            cmdDatabase.Parameters.Clear()
            cmdDatabase.Parameters.AddWithValue("@ip", Config.ip)
            cmdDatabase.Parameters.AddWithValue("@cgi", Config.cgi)
            cmdDatabase.Parameters.AddWithValue("@username", Config.username)
            cmdDatabase.Parameters.AddWithValue("@pass", Config.pass)
            cmdDatabase.Parameters.AddWithValue("@interval", Config.interval)
            cmdDatabase.Parameters.AddWithValue("@bez", Config.bez)

            ' Zero affected rows means no row carries this bez. The INSERT below then reuses all
            ' six parameters already bound to the command.
            If cmdDatabase.ExecuteNonQuery = 0 Then
                cmdDatabase.CommandText = "INSERT INTO TCONFIGCMICGINET (ip,cgi,username,pass,interval,bez) VALUES (@ip,@cgi,@username,@pass,@interval,@bez)"
                cmdDatabase.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmdDatabase.Connection, cmdDatabase, Nothing)
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Always inserts a new row and never updates, so calling it twice with the same values stores
    ''' two rows. The table argument chooses between the read and write tables. Only the write table
    ''' receives raw, raw_value and aktiv.
    ''' </summary>
    Public Overrides Sub schreibeUDPCMI(UDPCMI As clsConfigUDPCMI, table As clsConfigUDPCMI.CMIReadWrite)

        Dim cmdDatabase As New SqlCommand
        Try
            cmdDatabase.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            Select Case table
                Case clsConfigUDPCMI.CMIReadWrite.read

                    cmdDatabase.CommandText = "INSERT INTO TCONFIGUDPCMIREAD (ip,knoten,pdo,analog_digital,refSName) VALUES (@ip,@knoten,@pdo,@analog_digital,@refSName)"

                Case clsConfigUDPCMI.CMIReadWrite.write

                    cmdDatabase.CommandText = "INSERT INTO TCONFIGUDPCMIWRITE (ip,knoten,pdo,analog_digital,refSName,raw,raw_value,aktiv) VALUES (@ip,@knoten,@pdo,@analog_digital,@refSName,@raw,@raw_value,@aktiv)"

            End Select

            cmdDatabase.Parameters.Clear()
            cmdDatabase.Parameters.AddWithValue("@ip", UDPCMI.ipadresse)
            cmdDatabase.Parameters.AddWithValue("@knoten", UDPCMI.knoten)
            cmdDatabase.Parameters.AddWithValue("@pdo", UDPCMI.pdo)
            ' The value type is stored as a one-letter code, "a" for analog and "d" for digital.
            ' The readers below map "a" back to analog and any other non-null value to digital.
            Select Case UDPCMI.analogdigital
                Case clsConfigUDPCMI.CMIvalueType.analog
                    cmdDatabase.Parameters.AddWithValue("@analog_digital", "a")
                Case clsConfigUDPCMI.CMIvalueType.digital
                    cmdDatabase.Parameters.AddWithValue("@analog_digital", "d")
            End Select
            cmdDatabase.Parameters.AddWithValue("@refSName", UDPCMI.refSName)
            cmdDatabase.Parameters.AddWithValue("@raw", UDPCMI.raw)
            cmdDatabase.Parameters.AddWithValue("@raw_value", UDPCMI.raw_value)
            ' aktiv exists only in the write table's column list, so it is bound only for that
            ' table.
            If table = clsConfigUDPCMI.CMIReadWrite.write Then cmdDatabase.Parameters.AddWithValue("@aktiv", UDPCMI.aktiv)

            cmdDatabase.ExecuteNonQuery()
            Return
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmdDatabase.Connection, cmdDatabase, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one settings object per row of the CGI net table. Null columns leave the object's
    ''' defaults in place. After an error, the objects built so far are returned rather than
    ''' Nothing.
    ''' </summary>
    Public Overrides Function readConfigCMICGINETfromDB() As ObservableCollection(Of clsConfigCMICGINET)

        Dim listeObj As New ObservableCollection(Of clsConfigCMICGINET)
        Dim cmdDatabase As New SqlCommand
        Dim recRead As SqlDataReader = Nothing

        Try

            cmdDatabase.CommandText = "SELECT ID, bez, ip, cgi, username, pass, interval FROM TCONFIGCMICGINET"

            cmdDatabase.Parameters.Clear()
            cmdDatabase.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            recRead = cmdDatabase.ExecuteReader()

            While recRead.Read
                Dim tmpobj As New clsConfigCMICGINET

                If PortingFromFramework.IsDBNull(recRead("ID")) = False Then tmpobj.ID = Convert.ToInt32(recRead("ID"))
                If PortingFromFramework.IsDBNull(recRead("bez")) = False Then tmpobj.bez = recRead("bez").ToString
                If PortingFromFramework.IsDBNull(recRead("ip")) = False Then tmpobj.ip = recRead("ip").ToString
                If PortingFromFramework.IsDBNull(recRead("cgi")) = False Then tmpobj.cgi = recRead("cgi").ToString
                If PortingFromFramework.IsDBNull(recRead("username")) = False Then tmpobj.username = recRead("username").ToString
                If PortingFromFramework.IsDBNull(recRead("pass")) = False Then tmpobj.pass = recRead("pass").ToString
                ' interval is converted with Convert.ToInt32, so a stored value outside the Int32
                ' range throws and ends the read early.
                If PortingFromFramework.IsDBNull(recRead("interval")) = False Then tmpobj.interval = Convert.ToInt32(recRead("interval"))
                listeObj.Add(tmpobj)
            End While

        Catch ex As Exception
            LogError(ex, True, False)

        Finally
            ReleaseSQLObjects(cmdDatabase.Connection, cmdDatabase, recRead)
        End Try

        Return listeObj

    End Function



    ''' <summary>
    ''' Loads all UDP write entries and links each to its data configuration. Unlike the CGI net
    ''' reader, any error returns Nothing instead of a partial list, so callers must check for
    ''' Nothing.
    ''' </summary>
    Public Overrides Function readConfigUDPCMIWRITEfromDB() As ObservableCollection(Of clsConfigUDPCMI)

        Dim recRead As SqlDataReader = Nothing
        Dim tmpUDPCMI As clsConfigUDPCMI
        Dim listeUDPCMI As New ObservableCollection(Of clsConfigUDPCMI)
        Dim cmdDatabase As New SqlCommand
        Try

            cmdDatabase.CommandText = "SELECT * FROM TConfigUDPCMIWrite"

            cmdDatabase.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            recRead = cmdDatabase.ExecuteReader()

            While recRead.Read
                tmpUDPCMI = New clsConfigUDPCMI
                If PortingFromFramework.IsDBNull(recRead("ip")) = False Then tmpUDPCMI.ipadresse = recRead("ip").ToString
                ' CType to Byte throws for values outside 0–255. The exception is caught below,
                ' and the whole result becomes Nothing.
                If PortingFromFramework.IsDBNull(recRead("pdo")) = False Then tmpUDPCMI.pdo = CType(recRead("pdo"), Byte)
                If PortingFromFramework.IsDBNull(recRead("knoten")) = False Then tmpUDPCMI.knoten = CType(recRead("knoten"), Byte)
                If PortingFromFramework.IsDBNull(recRead("analog_digital")) = False Then
                    ' The comparison is exact and case-sensitive, so "A" or any other text is read
                    ' as digital.
                    If recRead("analog_digital").ToString = "a" Then
                        tmpUDPCMI.analogdigital = clsConfigUDPCMI.CMIvalueType.analog
                    Else
                        tmpUDPCMI.analogdigital = clsConfigUDPCMI.CMIvalueType.digital
                    End If
                End If
                If PortingFromFramework.IsDBNull(recRead("raw")) = False Then tmpUDPCMI.raw = CType(recRead("raw"), Integer)
                If PortingFromFramework.IsDBNull(recRead("raw_value")) = False Then tmpUDPCMI.raw_value = CType(recRead("raw_value"), Double)
                If PortingFromFramework.IsDBNull(recRead("aktiv")) = False Then tmpUDPCMI.aktiv = CType(recRead("aktiv"), Integer)
                If PortingFromFramework.IsDBNull(recRead("refsName")) = False Then tmpUDPCMI.refSName = recRead("refsName").ToString

                ' Fills DataKonfig from the shared cache by refSName. This depends on the cache
                ' already holding the configuration loaded under that name.
                _newDataConfigCache.TryGetValue(tmpUDPCMI.refSName, tmpUDPCMI.DataKonfig)

                listeUDPCMI.Add(tmpUDPCMI)
            End While

            Return listeUDPCMI

        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSQLObjects(cmdDatabase.Connection, cmdDatabase, recRead)
        End Try
    End Function


    ''' <summary>
    ''' Loads the CGI data entries and copies the matching data configuration's ID, value type and
    ''' bez onto each entry. Entries whose refSName is not found in the cache keep those fields at
    ''' their defaults. An error returns Nothing.
    ''' </summary>
    Public Overrides Function readConfigCMICGIDATAfromDB() As ObservableCollection(Of clsConfigCMICGIDATA)

        Dim recRead As SqlDataReader = Nothing
        Dim eineResultCol As clsConfigCMICGIDATA
        Dim listeCMICGIDATA As New ObservableCollection(Of clsConfigCMICGIDATA)
        Dim cmdDatabase As New SqlCommand
        Try
            cmdDatabase.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmdDatabase.CommandText = "SELECT * FROM TConfigCMICGIDATA"
            recRead = cmdDatabase.ExecuteReader()

            While recRead.Read
                eineResultCol = New clsConfigCMICGIDATA
                If PortingFromFramework.IsDBNull(recRead("ID")) = False Then eineResultCol.ID = CType(recRead("ID"), Integer)
                If PortingFromFramework.IsDBNull(recRead("divTag")) = False Then eineResultCol.divTag = recRead("divTag").ToString
                If PortingFromFramework.IsDBNull(recRead("refSName")) = False Then eineResultCol.refSName = recRead("refSName").ToString
                'TDataKonfigBez, refDataKonfig, valuetyp

                Dim tmpDataKonf As clsDataKonfig = Nothing
                ' The cached configuration's ID and valuetyp are narrowed to Integer with CType.
                ' Values beyond the Integer range throw, and the method then returns Nothing.
                If _newDataConfigCache.TryGetValue(eineResultCol.refSName, tmpDataKonf) Then

                    eineResultCol.refDataKonfig = CType(tmpDataKonf.ID, Integer)
                    eineResultCol.valuetyp = CType(tmpDataKonf.valuetyp, Integer)
                    eineResultCol.TDataKonfigBez = tmpDataKonf.bez
                End If
                ' tmpDataKonf is declared inside the loop body. Resetting it here makes every row
                ' start its lookup with no leftover configuration from the row before.
                tmpDataKonf = Nothing
                listeCMICGIDATA.Add(eineResultCol)
            End While

            Return listeCMICGIDATA

        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSQLObjects(cmdDatabase.Connection, cmdDatabase, recRead)
        End Try
    End Function


    ''' <summary>
    ''' Loads the UDP read entries. Only ip, pdo, knoten, analog_digital and refsName are read, the
    ''' same columns schreibeUDPCMI inserts into the read table. The raw fields and aktiv therefore
    ''' keep their defaults. An error returns Nothing.
    ''' </summary>
    Public Overrides Function readConfigUDPCMIREADfromDB() As ObservableCollection(Of clsConfigUDPCMI)

        Dim recRead As SqlDataReader = Nothing
        Dim tmpUDPCMI As clsConfigUDPCMI
        Dim listeUDPCMIREAD As New ObservableCollection(Of clsConfigUDPCMI)
        Dim cmdDatabase As New SqlCommand
        Try
            cmdDatabase.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmdDatabase.CommandText = "SELECT * FROM TConfigUDPCMIREAD"

            recRead = cmdDatabase.ExecuteReader()

            While recRead.Read
                tmpUDPCMI = New clsConfigUDPCMI
                If PortingFromFramework.IsDBNull(recRead("ip")) = False Then tmpUDPCMI.ipadresse = recRead("ip").ToString
                If PortingFromFramework.IsDBNull(recRead("pdo")) = False Then tmpUDPCMI.pdo = CType(recRead("pdo"), Byte)
                If PortingFromFramework.IsDBNull(recRead("knoten")) = False Then tmpUDPCMI.knoten = CType(recRead("knoten"), Byte)
                If PortingFromFramework.IsDBNull(recRead("analog_digital")) = False Then
                    If recRead("analog_digital").ToString = "a" Then
                        tmpUDPCMI.analogdigital = clsConfigUDPCMI.CMIvalueType.analog
                    Else
                        tmpUDPCMI.analogdigital = clsConfigUDPCMI.CMIvalueType.digital
                    End If
                End If
                If PortingFromFramework.IsDBNull(recRead("refsName")) = False Then tmpUDPCMI.refSName = recRead("refsName").ToString

                ' Links the entry to its cached data configuration by refSName, the same way as
                ' the write-table reader.
                _newDataConfigCache.TryGetValue(tmpUDPCMI.refSName, tmpUDPCMI.DataKonfig)
                listeUDPCMIREAD.Add(tmpUDPCMI)
            End While

            Return listeUDPCMIREAD

        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSQLObjects(cmdDatabase.Connection, cmdDatabase, recRead)
        End Try
    End Function

End Class
