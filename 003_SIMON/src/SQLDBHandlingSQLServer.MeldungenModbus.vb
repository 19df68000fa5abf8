' Reads and writes SQL Server rows for messages (TMeldung) and for Modbus slave and master
' configurations. Every method opens its own connection with GetNewSqlConnection(ConfigConnection)
' and hands it to ReleaseSQLObjects in Finally. The writers use the same upsert shape keyed on
' sname: they run an UPDATE first and fall back to INSERT when no row matched. The Modbus writers
' then clear and rebuild the child address rows from the object's collections. Readers use SELECT
' * and skip DBNull columns, so those properties keep their constructed values. Exceptions go to
' LogError and are swallowed: writers return 1 or 0, and readers return whatever they had gathered
' so far.
Imports PelnoVia
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Insert or update a message in the DB. An UPDATE by sName is issued first;
    ''' if no row was affected, the message is inserted and receives its new ID.
    ''' </summary>
    ''' <param name="Meldung">Saves this message.</param>
    ''' <returns>1 on success, 0 on failure</returns>
    Public Overrides Function schreibeMeldung(Meldung As clsMeldung) As Integer

        ' The command is created outside Try so that Finally can pass its connection to
        ' ReleaseSQLObjects; that connection is still Nothing if GetNewSqlConnection threw.
        Dim sqlcommand As New SqlCommand

        Try
            With sqlcommand
                .Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
               
                ' sName is only the match key and is not changed; every row sharing that sName
                ' receives the same values.
                .CommandText = $"UPDATE TMeldung SET Typ=@Typ, Ziel=@Ziel, Text1=@Text1, Text2=@Text2, Text3=@Text3, Text4=@Text4, Text5=@Text5 " &
                               $"where sName=@sName"

             
                ' The eight parameters bound here stay on the command for the INSERT below, which
                ' uses the same names, so the fallback needs no second binding.
                .Parameters.Clear()
                .Parameters.AddWithValue("@Typ", Meldung.Typ)
                .Parameters.AddWithValue("@Ziel", Meldung.Ziel)
                .Parameters.AddWithValue("@Text1", Meldung.Text1)
                .Parameters.AddWithValue("@Text2", Meldung.Text2)
                .Parameters.AddWithValue("@Text3", Meldung.Text3)
                .Parameters.AddWithValue("@Text4", Meldung.Text4)
                .Parameters.AddWithValue("@Text5", Meldung.Text5)
                .Parameters.AddWithValue("@sName", Meldung.sName)

                ' ExecuteNonQuery returns the number of rows affected. A new message "X" matches 0
                ' rows and falls through to the INSERT. When one or more rows match, Meldung.ID
                ' keeps whatever value the caller had in it.
                If .ExecuteNonQuery = 0 Then
                    ' OUTPUT Inserted.ID makes the INSERT return the generated key as a one-row
                    ' result. ExecuteScalar reads its first column, and the value is converted to
                    ' Int64 for Meldung.ID.
                    .CommandText = $"INSERT INTO TMeldung (Typ,Ziel,Text1,Text2,Text3,Text4,Text5,sName) " &
                                         $"OUTPUT Inserted.ID " &
                                         $"VALUES (@Typ,@Ziel,@Text1,@Text2,@Text3,@Text4,@Text5,@sName)"

                    ' Generate ID 
                    Meldung.ID = Convert.ToInt64(.ExecuteScalar())
                End If

            End With
            ' Returning inside Try still runs Finally first, so the connection is released before
            ' the caller sees 1.
            Return 1

        Catch ex As Exception
            ' Failures while connecting, updating or inserting are logged and swallowed, and
            ' control continues to Return 0.
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sqlcommand.Connection, sqlcommand, Nothing)
        End Try

        ' Reached only after the Catch block has run.
        Return 0

    End Function

    ''' <summary>
    ''' Reads every TMeldung row, ordered by sName, into a fresh collection, one clsMeldung per row.
    ''' </summary>
    Public Overrides Function LoadMeldungen(Optional Upload As Boolean = False) As ObservableCollection(Of clsMeldung)

        Dim cmd As New SqlCommand
      
        Dim datareader As SqlDataReader = Nothing
        Dim lst As New ObservableCollection(Of clsMeldung)

        Try
            With cmd
                .CommandText = "Select * FROM TMeldung ORDER BY sName"
                .Parameters.Clear()

                .Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

                datareader = cmd.ExecuteReader()

                While datareader.Read()

                    Dim cMeldungen As New clsMeldung

                    ' ID is converted without a DBNull check. A NULL ID throws, leaves the loop
                    ' through Catch, and the collection keeps only the rows read before it.
                    cMeldungen.ID = Convert.ToInt32(datareader("ID"))
                    ' The remaining columns are assigned only when not DBNull, so a NULL column
                    ' leaves the value clsMeldung has after construction.
                    If Not IsDBNull(datareader("sName")) Then cMeldungen.sName = datareader("sName").ToString
                    ' DirectCast does no numeric conversion, so the boxed column value must
                    ' already unbox to clsMeldung.MeldungTyp. Otherwise the cast throws and
                    ' loading stops as described for ID.
                    If Not IsDBNull(datareader("Typ")) Then cMeldungen.Typ = DirectCast(datareader("Typ"), clsMeldung.MeldungTyp)
                    If Not IsDBNull(datareader("Ziel")) Then cMeldungen.Ziel = datareader("Ziel").ToString
                    If Not IsDBNull(datareader("Text1")) Then cMeldungen.Text1 = datareader("Text1").ToString
                    If Not IsDBNull(datareader("Text2")) Then cMeldungen.Text2 = datareader("Text2").ToString
                    If Not IsDBNull(datareader("Text3")) Then cMeldungen.Text3 = datareader("Text3").ToString
                    If Not IsDBNull(datareader("Text4")) Then cMeldungen.Text4 = datareader("Text4").ToString
                    If Not IsDBNull(datareader("Text5")) Then cMeldungen.Text5 = datareader("Text5").ToString

                    lst.Add(cMeldungen)

                End While

            End With

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, datareader)
        End Try

        ' Never Nothing; the collection is empty when the table is empty or the query failed
        ' before the first row.
        Return lst

    End Function
    ''' <summary>
    ''' Deletes every TMeldung row whose sName equals the argument. No match deletes nothing without
    ''' error, and failures are only logged, so the caller cannot tell these outcomes apart.
    ''' </summary>
    Public Overrides Sub LoescheMeldung(sName As String)
        Dim cmd As New SqlCommand

        Try
            With cmd
                .Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
                .Parameters.Clear()
                .Parameters.AddWithValue("@sName", sName)
                .CommandText = "DELETE FROM TMeldung WHERE sName=@sName"
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Insert or update a modbus slave configuration in the DB. An UPDATE by sname is issued first;
    ''' if no row was affected, the configuration is inserted. The DK addresses are written anew.
    ''' </summary>
    ''' <param name="config">Saves this config.</param>
    ''' <returns>1 on success, 0 on failure</returns>
    Public Overrides Function schreibeConfigNModBusSlave(config As clsConfigNModbusSlave) As Integer
        ' Created outside Try so that Finally can release whatever connection was assigned.
        Dim sqlcommand As New SqlCommand  

        Try
            With sqlcommand
                .Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

                ' The SET list assigns sname the same value it is matched on, so the key stays
                ' unchanged and only the other six columns take new values.
                .CommandText = $"UPDATE TConfigNModBusSlave SET sname=@sname, bez=@bez, port=@port, active=@active, defregdataformat=@defregdataformat, " &
                               "defcrossregdataformat=@defcrossregdataformat, unitids=@unitids " &
                                                   "where sname=@sname"

                .Parameters.Clear()
                .Parameters.AddWithValue("@sname", config.SName)
                .Parameters.AddWithValue("@bez", config.Bez)
                .Parameters.AddWithValue("@port", config.Port)
                .Parameters.AddWithValue("@active", config.Aktiv)
                .Parameters.AddWithValue("@defregdataformat", config.RegDataFormat)
                .Parameters.AddWithValue("@defcrossregdataformat", config.CrossRegDataFormat)
                .Parameters.AddWithValue("@unitids", config.UnitIDs)

                ' Zero rows affected means a new slave, so the parent row is inserted and no child
                ' rows exist yet. Otherwise the slave's existing DK address rows are deleted, so
                ' the loop below replaces them instead of appending duplicates.
                If .ExecuteNonQuery = 0 Then
                    'TConfigNModbusSlave
                    .CommandText = $"INSERT INTO TConfigNModBusSlave (sname, bez, port, active, defregdataformat, defcrossregdataformat, unitids) " &
                                                    $"VALUES (@sname, @bez, @port, @active, @defregdataformat, @defcrossregdataformat, @unitids)"
                    ' Reuses the seven parameters bound for the UPDATE.
                    .ExecuteNonQuery()
                Else
                    ' The delete depends on @sname still being bound from above, so it must run
                    ' before the Parameters.Clear inside the loop.
                    .CommandText = $"DELETE FROM TConfigNModBusSlaveDKAddr where refsname=@sname"
                    .ExecuteNonQuery()
                End If

                'TConfigNModbusSlaveDKs
                For Each dkdef In config.DKAddrs

                    ' Each address row is keyed by its own RefSName rather than config.SName. The
                    ' items in DKAddrs must carry the slave's sname, or the delete on the next
                    ' save will not find them.
                    .CommandText = $"INSERT INTO TConfigNModBusSlaveDKAddr (refsname, dk, functype, regdataformat, crossregdataformat, unitid, datatype, startaddr, points) " &
                                  $"VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, @unitid, @datatype, @startaddr, @points)"

                    ' Clear is needed on every pass because AddWithValue appends. Without it, a
                    ' second item would add duplicate parameter names and the insert would fail.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@refsname", dkdef.RefSName)
                    .Parameters.AddWithValue("@dk", dkdef.DKName)
                    .Parameters.AddWithValue("@functype", dkdef.FuncType)
                    .Parameters.AddWithValue("@regdataformat", dkdef.RegDataFormat)
                    .Parameters.AddWithValue("@crossregdataformat", dkdef.CrossRegDataFormat)
                    .Parameters.AddWithValue("@unitid", dkdef.UnitID)
                    .Parameters.AddWithValue("@datatype", dkdef.DataType)
                    .Parameters.AddWithValue("@startaddr", dkdef.StartAddress)
                    .Parameters.AddWithValue("@points", dkdef.NumberOfPoints)

                    ' The statements run one after another with no transaction. If an insert
                    ' fails, the parent row and the child rows already written stay, the old
                    ' children are already deleted, and 0 is returned.
                    .ExecuteNonQuery()

                Next

            End With
            ' An empty DKAddrs leaves the slave with no address rows and still returns 1.
            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sqlcommand.Connection, sqlcommand, Nothing)
        End Try

        Return 0

    End Function
    ''' <summary>
    ''' Same upsert shape as the slave writer, but with two child tables, read addresses and write
    ''' addresses. Both are cleared when the master already exists and then refilled from the
    ''' object.
    ''' </summary>
    Public Overrides Function schreibeConfigNModBusMaster(Config As clsConfigNModBusMaster) As Integer

        Dim sqlcommand As New SqlCommand

        Try
            With sqlcommand
                .Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

                ' Unlike the slave UPDATE, sname appears only in the WHERE clause.
                .CommandText = $"UPDATE TConfigNModBusMaster SET bez=@bez, ip=@ip, port=@port, active=@active, defregdataformat=@defregdataformat, " &
                               "defcrossregdataformat=@defcrossregdataformat, defslaveid=@defslaveid, interval=@interval " &
                                                   "where sname=@sname"

                .Parameters.Clear()
                .Parameters.AddWithValue("@sname", Config.SName)
                .Parameters.AddWithValue("@bez", Config.Bez)
                .Parameters.AddWithValue("@ip", Config.IPadresse)
                .Parameters.AddWithValue("@port", Config.Port)
                .Parameters.AddWithValue("@active", Config.Aktiv)
                .Parameters.AddWithValue("@defregdataformat", Config.RegDataFormat)
                .Parameters.AddWithValue("@defcrossregdataformat", Config.CrossRegDataFormat)
                .Parameters.AddWithValue("@defslaveid", Config.SlaveId)
                .Parameters.AddWithValue("@interval", Config.Interval)

                If .ExecuteNonQuery = 0 Then
                    'TConfigNModbusMaster
                    .CommandText = $"INSERT INTO TConfigNModBusMaster (sname, bez, ip, port, active, defregdataformat, defcrossregdataformat, defslaveid, interval) " &
                                    $"VALUES (@sname, @bez, @ip, @port, @active, @defregdataformat, @defcrossregdataformat, @defslaveid, @interval)"
                    ' The INSERT reuses all nine parameters bound for the UPDATE.
                    .ExecuteNonQuery()
                Else
                    ' Both child tables are cleared while @sname is still bound, before any Clear
                    ' in the loops below removes it.
                    .CommandText = $"DELETE FROM TConfigNModBusMasterReadAddr where refsname=@sname"
                    .ExecuteNonQuery()
                    .CommandText = $"DELETE FROM TConfigNModBusMasterWriteAddr where refsname=@sname"
                    .ExecuteNonQuery()
                End If

                'TConfigNModbusMasterReadAdds
                For Each ReadAddr In Config.ReadAddrs

                    .CommandText = $"INSERT INTO TConfigNModBusMasterReadAddr (refsname, dk, functype, regdataformat, crossregdataformat, slaveid, datatype, startaddr, points, teiler, cyclesinterval) " &
                                   $"VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, @slaveid, @datatype, @startaddr, @points, @teiler, @cyclesinterval)"

                    ' Cleared each pass because AddWithValue appends; the eleven names match the
                    ' INSERT text above.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@refsname", ReadAddr.RefSName)
                    .Parameters.AddWithValue("@dk", ReadAddr.DKNames)
                    .Parameters.AddWithValue("@functype", ReadAddr.FuncType)
                    .Parameters.AddWithValue("@regdataformat", ReadAddr.RegDataFormat)
                    .Parameters.AddWithValue("@crossregdataformat", ReadAddr.CrossRegDataFormat)
                    .Parameters.AddWithValue("@slaveid", ReadAddr.SlaveId)
                    .Parameters.AddWithValue("@datatype", ReadAddr.DataType)
                    .Parameters.AddWithValue("@startaddr", ReadAddr.StartAddress)
                    .Parameters.AddWithValue("@points", ReadAddr.NumberOfPoints)
                    .Parameters.AddWithValue("@teiler", ReadAddr.Teiler)
                    .Parameters.AddWithValue("@cyclesinterval", ReadAddr.Cyclesinterval)

                    .ExecuteNonQuery()

                Next

                'TConfigNModBusMasterWriteAddr
                For Each WriteAddr In Config.WriteAddrs

                    ' When this loop starts, the parameters of the last read address are still on
                    ' the command; the Clear below removes them before binding.
                    .CommandText = $"INSERT INTO TConfigNModBusMasterWriteAddr (refsname, dk, functype, regdataformat, crossregdataformat, slaveid, datatype, startaddr, points, teiler, cyclesinterval) " &
                                   $"VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, @slaveid, @datatype, @startaddr, @points, @teiler, @cyclesinterval)"

                    .Parameters.Clear()
                    .Parameters.AddWithValue("@refsname", WriteAddr.RefSName)
                    .Parameters.AddWithValue("@dk", WriteAddr.DKNames)
                    .Parameters.AddWithValue("@functype", WriteAddr.FuncType)
                    .Parameters.AddWithValue("@regdataformat", WriteAddr.RegDataFormat)
                    .Parameters.AddWithValue("@crossregdataformat", WriteAddr.CrossRegDataFormat)
                    .Parameters.AddWithValue("@slaveid", WriteAddr.SlaveId)
                    .Parameters.AddWithValue("@datatype", WriteAddr.DataType)
                    .Parameters.AddWithValue("@startaddr", WriteAddr.StartAddress)
                    .Parameters.AddWithValue("@points", WriteAddr.NumberOfPoints)
                    .Parameters.AddWithValue("@teiler", WriteAddr.Teiler)
                    .Parameters.AddWithValue("@cyclesinterval", WriteAddr.Cyclesinterval)

                    .ExecuteNonQuery()

                Next

            End With
            ' Reached only when the parent statement and every address insert succeeded; Finally
            ' releases the connection first.
            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sqlcommand.Connection, sqlcommand, Nothing)
        End Try

        Return 0

    End Function
    ''' <summary>
    ''' Builds one clsConfigNModBusMaster per TConfigNModBusMaster row, limited to active=1 rows
    ''' when _onlyActive is True. Each master gets its read and write address lists, fetched by its
    ''' sname.
    ''' </summary>
    Public Overrides Function readConfigModBusMaster(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigNModBusMaster)

        Dim retVal As New ObservableCollection(Of clsConfigNModBusMaster)
        Dim commandMasterConfig As New SqlCommand
        ' A second command with its own connection is needed because the master reader keeps the
        ' first connection busy. A SqlConnection allows only one open reader unless multiple
        ' active result sets are enabled.
        Dim commandMasterAddrs As New SqlCommand
        Dim datareaderMaster As SqlDataReader = Nothing
        Dim datareaderAddr As SqlDataReader = Nothing

        Try

            'load all master configs
            If _onlyActive Then
                commandMasterConfig.CommandText = "SELECT * FROM TConfigNModBusMaster where active=1"
            Else
                commandMasterConfig.CommandText = "SELECT * FROM TConfigNModBusMaster"
            End If
            commandMasterConfig.Parameters.Clear()

            commandMasterConfig.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            datareaderMaster = commandMasterConfig.ExecuteReader()

            While datareaderMaster.Read()

                'MasterConfig
                Dim masterconfig As New clsConfigNModBusMaster
                If Not IsDBNull(datareaderMaster("sname")) Then masterconfig.SName = datareaderMaster("sname").ToString
                If Not IsDBNull(datareaderMaster("bez")) Then masterconfig.Bez = datareaderMaster("bez").ToString
                If Not IsDBNull(datareaderMaster("ip")) Then masterconfig.IPadresse = datareaderMaster("ip").ToString
                If Not IsDBNull(datareaderMaster("port")) Then masterconfig.Port = CInt(datareaderMaster("port"))
                ' Aktiv receives the active column via CInt; with _onlyActive the query compares
                ' that same column to 1.
                If Not IsDBNull(datareaderMaster("active")) Then masterconfig.Aktiv = CInt(datareaderMaster("active"))
                If Not IsDBNull(datareaderMaster("interval")) Then masterconfig.Interval = CInt(datareaderMaster("interval"))
                ' The check uses "defslaveid" and the read uses "defslaveID". SqlDataReader's name
                ' lookup falls back to a case-insensitive match, so both reach the same column.
                If Not IsDBNull(datareaderMaster("defslaveid")) Then masterconfig.SlaveId = CInt(datareaderMaster("defslaveID"))
                If Not IsDBNull(datareaderMaster("defregdataformat")) Then masterconfig.RegDataFormat = CType(datareaderMaster("defregdataformat"), ModbusDataFormat)
                If Not IsDBNull(datareaderMaster("defcrossregdataformat")) Then masterconfig.CrossRegDataFormat = CType(datareaderMaster("defcrossregdataformat"), ModbusDataFormat)

                'TConfigNModBusMasterReadAddr
                commandMasterAddrs.CommandText = "SELECT * FROM TConfigNModBusMasterReadAddr WHERE refsname = @sname ORDER BY SLAVEID"
                commandMasterAddrs.Parameters.Clear()
                commandMasterAddrs.Parameters.AddWithValue("@sname", masterconfig.SName)

                ' The connection is opened on the first master row and reused for every later row,
                ' so it stays Nothing when no master matches.
                If commandMasterAddrs.Connection Is Nothing Then commandMasterAddrs.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

                datareaderAddr = commandMasterAddrs.ExecuteReader()

                While datareaderAddr.Read()

                    Dim ReadAddrs As New clsConfigNModBusReadAddr

                    If Not IsDBNull(datareaderAddr("refsname")) Then ReadAddrs.RefSName = datareaderAddr("refsname").ToString
                    If Not IsDBNull(datareaderAddr("dk")) Then ReadAddrs.DKNames = datareaderAddr("dk").ToString
                    If Not IsDBNull(datareaderAddr("functype")) Then ReadAddrs.FuncType = CType(datareaderAddr("functype"), ModbusFunctionType)
                    If Not IsDBNull(datareaderAddr("slaveid")) Then ReadAddrs.SlaveId = CInt(datareaderAddr("slaveID"))
                    If Not IsDBNull(datareaderAddr("regdataformat")) Then ReadAddrs.RegDataFormat = CType(datareaderAddr("regdataformat"), ModbusDataFormat)
                    If Not IsDBNull(datareaderAddr("crossregdataformat")) Then ReadAddrs.CrossRegDataFormat = CType(datareaderAddr("crossregdataformat"), ModbusDataFormat)
                    If Not IsDBNull(datareaderAddr("datatype")) Then ReadAddrs.DataType = CType(datareaderAddr("datatype"), ModbusDataType)
                    If Not IsDBNull(datareaderAddr("startaddr")) Then ReadAddrs.StartAddress = Convert.ToInt32(datareaderAddr("startaddr"))
                    If Not IsDBNull(datareaderAddr("points")) Then ReadAddrs.NumberOfPoints = Convert.ToInt32(datareaderAddr("points"))
                    If Not IsDBNull(datareaderAddr("cyclesinterval")) Then ReadAddrs.Cyclesinterval = Convert.ToInt32(datareaderAddr("cyclesinterval"))
                    If Not IsDBNull(datareaderAddr("teiler")) Then ReadAddrs.Teiler = Convert.ToInt32(datareaderAddr("teiler"))
                    masterconfig.ReadAddrs.Add(ReadAddrs)

                End While
                ' The reader must be closed before the same command and connection run the
                ' write-address query. Setting it to Nothing keeps Finally from receiving a reader
                ' that is already closed.
                datareaderAddr.Close()
                datareaderAddr = Nothing

                'TConfigNModbusMasterwriteAddrs
                commandMasterAddrs.CommandText = "SELECT * FROM TConfigNModBusMasterWriteAddr WHERE refsname = @sname ORDER BY SLAVEID"
                commandMasterAddrs.Parameters.Clear()
                commandMasterAddrs.Parameters.AddWithValue("@sname", masterconfig.SName)
                ' Runs on the same command and connection, with @sname rebound after the Clear
                ' above.
                datareaderAddr = commandMasterAddrs.ExecuteReader()

                While datareaderAddr.Read()

                    Dim writeAddrs As New clsConfigNModBusWriteAddr

                    If Not IsDBNull(datareaderAddr("refsname")) Then writeAddrs.RefSName = datareaderAddr("refsname").ToString
                    If Not IsDBNull(datareaderAddr("dk")) Then writeAddrs.DKNames = datareaderAddr("dk").ToString
                    If Not IsDBNull(datareaderAddr("functype")) Then writeAddrs.FuncType = CType(datareaderAddr("functype"), ModbusFunctionType)
                    If Not IsDBNull(datareaderAddr("slaveid")) Then writeAddrs.SlaveId = CInt(datareaderAddr("slaveID"))
                    If Not IsDBNull(datareaderAddr("regdataformat")) Then writeAddrs.RegDataFormat = CType(datareaderAddr("regdataformat"), ModbusDataFormat)
                    If Not IsDBNull(datareaderAddr("crossregdataformat")) Then writeAddrs.CrossRegDataFormat = CType(datareaderAddr("crossregdataformat"), ModbusDataFormat)
                    If Not IsDBNull(datareaderAddr("datatype")) Then writeAddrs.DataType = CType(datareaderAddr("datatype"), ModbusDataType)
                    If Not IsDBNull(datareaderAddr("startaddr")) Then writeAddrs.StartAddress = Convert.ToInt32(datareaderAddr("startaddr"))
                    If Not IsDBNull(datareaderAddr("points")) Then writeAddrs.NumberOfPoints = Convert.ToInt32(datareaderAddr("points"))
                    If Not IsDBNull(datareaderAddr("cyclesinterval")) Then writeAddrs.Cyclesinterval = Convert.ToInt32(datareaderAddr("cyclesinterval"))
                    If Not IsDBNull(datareaderAddr("teiler")) Then writeAddrs.Teiler = Convert.ToInt32(datareaderAddr("teiler"))
                    masterconfig.WriteAddrs.Add(writeAddrs)

                End While
                datareaderAddr.Close()
                datareaderAddr = Nothing

                ' A master is added only after both address queries finish. An exception in either
                ' one skips this master and all later masters, and retVal keeps the ones completed
                ' before.
                retVal.Add(masterconfig)

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(commandMasterConfig.Connection, commandMasterConfig, datareaderMaster)
            ' Releases the second connection too; it is still Nothing here when no master row was
            ' read.
            ReleaseSQLObjects(commandMasterAddrs.Connection, commandMasterAddrs, datareaderAddr)
        End Try

        ' Never Nothing; the collection is empty if no rows matched or the master query failed.
        Return retVal

    End Function


End Class
