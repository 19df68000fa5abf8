' Stores messages and Modbus slave and master configurations in a Firebird database for the shared
' database-handling class. Each method gets a new config connection from GetNewFBConnection and
' runs its statements through a single FbCommand. In Finally it passes the connection, the command
' and any reader to ReleaseFBObjects. Writes work as an upsert: an UPDATE keyed on the name
' column, then an INSERT when no row was updated. For the Modbus configurations the child address
' rows are then rebuilt from the object's lists. Errors go to LogError and reach callers only as a
' 0 return, or not at all for the load and the delete.
Option Strict Off
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports PelnoVia
Imports FirebirdSql.Data.FirebirdClient

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase


    ''' <summary>
    ''' Upserts one message keyed by sName and returns 1 on success or 0 after a logged exception.
    ''' On the insert path it also writes the database-generated ID back into the passed object.
    ''' </summary>
    Public Overrides Function schreibeMeldung(Meldung As clsMeldung) As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "UPDATE TMeldung SET Typ=@Typ, Ziel=@Ziel, Text1=@Text1, Text2=@Text2, " &
                                        "Text3=@Text3, Text4=@Text4, Text5=@Text5 where sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Typ", Meldung.Typ)
            cmd.Parameters.AddWithValue("@Ziel", Meldung.Ziel)
            cmd.Parameters.AddWithValue("@Text1", Meldung.Text1)
            cmd.Parameters.AddWithValue("@Text2", Meldung.Text2)
            cmd.Parameters.AddWithValue("@Text3", Meldung.Text3)
            cmd.Parameters.AddWithValue("@Text4", Meldung.Text4)
            cmd.Parameters.AddWithValue("@Text5", Meldung.Text5)
            cmd.Parameters.AddWithValue("@sName", Meldung.sName)
            ' ExecuteNonQuery returns the number of updated rows, so 0 means no message with this
            ' sName exists yet and the insert below runs instead.
            Dim RowCount As Integer = cmd.ExecuteNonQuery
            If (RowCount = 0) Then
                ' The insert reuses the parameters already bound for the update because the names
                ' match. RETURNING ID makes Firebird return the new key as a single value, which
                ' ExecuteScalar reads into Meldung.ID. When the update matched a row, Meldung.ID
                ' is left as it was.
                cmd.CommandText = "INSERT INTO TMeldung (Typ,Ziel,Text1,Text2,Text3,Text4,Text5,sName) " &
                                     "VALUES (@Typ,@Ziel,@Text1,@Text2,@Text3,@Text4,@Text5,@sName) returning ID"
                Meldung.ID = Convert.ToInt64(cmd.ExecuteScalar)
            End If

            ' Success is reported the same way for both paths, and the Finally block still runs
            ' before the value reaches the caller.
            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
        ' Reached only after an exception has been logged in the Catch block.
        Return 0
    End Function

    ''' <summary>
    ''' Reads every message, sorted by sName, into a new collection. The result is assigned at the
    ''' start, so the caller always receives a collection, even after a failure.
    ''' </summary>
    Public Overrides Function LoadMeldungen(Optional Upload As Boolean = False) As ObservableCollection(Of clsMeldung)
        LoadMeldungen = New ObservableCollection(Of clsMeldung)
        Dim cmd As New FbCommand
        Dim MyReader As FbDataReader = Nothing

        Try
            cmd.CommandText = "Select * FROM TMeldung ORDER BY sName"
            cmd.Parameters.Clear()
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            MyReader = cmd.ExecuteReader
            Dim AMeldung As clsMeldung
            Do While MyReader.Read
                AMeldung = New clsMeldung
                ' ID is read without the DBNull check that every other column below gets.
                AMeldung.ID = Convert.ToInt32(MyReader.Item("ID"))
                ' A NULL column is skipped, so that property keeps whatever default clsMeldung
                ' gives it.
                If Not IsDBNull(MyReader.Item("sName")) Then AMeldung.sName = MyReader.Item("sName").ToString
                ' The stored type value is cast directly to the MeldungTyp enumeration.
                If Not IsDBNull(MyReader.Item("Typ")) Then AMeldung.Typ = DirectCast(MyReader.Item("Typ"), clsMeldung.MeldungTyp)
                If Not IsDBNull(MyReader.Item("Ziel")) Then AMeldung.Ziel = MyReader.Item("Ziel").ToString
                If Not IsDBNull(MyReader.Item("Text1")) Then AMeldung.Text1 = MyReader.Item("Text1").ToString
                If Not IsDBNull(MyReader.Item("Text2")) Then AMeldung.Text2 = MyReader.Item("Text2").ToString
                If Not IsDBNull(MyReader.Item("Text3")) Then AMeldung.Text3 = MyReader.Item("Text3").ToString
                If Not IsDBNull(MyReader.Item("Text4")) Then AMeldung.Text4 = MyReader.Item("Text4").ToString
                If Not IsDBNull(MyReader.Item("Text5")) Then AMeldung.Text5 = MyReader.Item("Text5").ToString
                LoadMeldungen.Add(AMeldung)
            Loop
            ' Exit Function returns the filled collection, and the Finally block still closes the
            ' reader and the connection.
            Exit Function

        Catch Ex As Exception

            ' After an error the function falls through and returns the collection with whatever
            ' rows were read before the failure.
            LogError(Ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, MyReader)
        End Try
    End Function


    ''' <summary>
    ''' Deletes every message whose sName matches. There is no return value, so a caller can't tell
    ''' a failure, or a name that matched nothing, from a successful delete.
    ''' </summary>
    Public Overrides Sub LoescheMeldung(sName As String)

        Dim cmd As New FbCommand


        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.CommandText = "DELETE FROM TMeldung WHERE sName=@sName"

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)

            ' Returning from the Catch block does not skip the Finally block, so the connection is
            ' still released.
            Return
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Upserts a Modbus slave configuration keyed by its name and then rewrites its DK address
    ''' rows. Returns 1 on success or 0 after a logged exception.
    ''' </summary>
    Public Overrides Function schreibeConfigNModBusSlave(config As clsConfigNModbusSlave) As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' sname appears in both the SET list and the WHERE clause, so it is rewritten with the
            ' value it already has on the matched row.
            cmd.CommandText = "UPDATE TConfigNModBusSlave SET sname=@sname, bez=@bez, port=@port, active=@active, " &
                                            "defregdataformat=@defregdataformat, defcrossregdataformat=@defcrossregdataformat, " &
                                            "unitids=@unitids where sname=@sname"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", config.SName)
            cmd.Parameters.AddWithValue("@bez", config.Bez)
            cmd.Parameters.AddWithValue("@port", config.Port)
            cmd.Parameters.AddWithValue("@active", config.Aktiv)
            cmd.Parameters.AddWithValue("@defregdataformat", config.RegDataFormat)
            cmd.Parameters.AddWithValue("@defcrossregdataformat", config.CrossRegDataFormat)
            cmd.Parameters.AddWithValue("@unitids", config.UnitIDs)

            Dim RowCount As Integer = cmd.ExecuteNonQuery
            ' No updated row means the slave is new, so it is inserted with the parameters already
            ' bound.
            If (RowCount = 0) Then
                cmd.CommandText = "INSERT INTO TConfigNModBusSlave (sname, bez, port, active, " &
                    "defregdataformat, defcrossregdataformat, unitids) " &
                    "VALUES (@sname, @bez, @port, @active, @defregdataformat, @defcrossregdataformat, @unitids)"
                cmd.ExecuteNonQuery()
            Else
                ' Runs only on the update path. It removes the old address rows for this slave so
                ' the loop below replaces the list instead of adding to it, and @sname is still
                ' bound from the update.
                cmd.CommandText = "DELETE FROM TConfigNModBusSlaveDKAddr where refsname=@sname"
                cmd.ExecuteNonQuery()
            End If

            ' Parameters are cleared on every pass because the child insert uses different names.
            ' Each row's refsname comes from the address object's RefSName, not from config.SName.
            ' An empty DKAddrs list leaves an updated slave with no address rows. Each statement
            ' runs on its own, with no transaction opened here, so a failure partway through keeps
            ' the rows already written.
            For Each dkAddr As clsConfigNModbusDKAddr In config.DKAddrs
                cmd.CommandText = "INSERT INTO TConfigNModBusSlaveDKAddr (refsname, dk, functype, regdataformat, " &
                                            "crossregdataformat, unitid, datatype, startaddr, points) " &
                                            "VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, @unitid, " &
                                            "@datatype, @startaddr, @points)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", dkAddr.RefSName)
                cmd.Parameters.AddWithValue("@dk", dkAddr.DKName)
                cmd.Parameters.AddWithValue("@functype", dkAddr.FuncType)
                cmd.Parameters.AddWithValue("@regdataformat", dkAddr.RegDataFormat)
                cmd.Parameters.AddWithValue("@crossregdataformat", dkAddr.CrossRegDataFormat)
                cmd.Parameters.AddWithValue("@unitid", dkAddr.UnitID)
                cmd.Parameters.AddWithValue("@datatype", dkAddr.DataType)
                cmd.Parameters.AddWithValue("@startaddr", dkAddr.StartAddress)
                cmd.Parameters.AddWithValue("@points", dkAddr.NumberOfPoints)
                cmd.ExecuteNonQuery()
            Next

            ' Reached only after the slave row and all of its address rows have been written.
            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Upserts a Modbus master configuration keyed by its name and then rewrites both its
    ''' read-address and write-address child tables. Returns 1 on success or 0 after a logged
    ''' exception.
    ''' </summary>
    Public Overrides Function schreibeConfigNModBusMaster(Config As clsConfigNModBusMaster) As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' Unlike the slave update, sname is used only in the WHERE clause and is not
            ' rewritten.
            cmd.CommandText = "UPDATE TConfigNModBusMaster SET bez=@bez, ip=@ip, port=@port, active=@active, " &
                                            "defregdataformat=@defregdataformat, defcrossregdataformat=@defcrossregdataformat, " &
                                            "defslaveid=@defslaveid, interval=@interval where sname=@sname"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", Config.SName)
            cmd.Parameters.AddWithValue("@bez", Config.Bez)
            cmd.Parameters.AddWithValue("@ip", Config.IPadresse)
            cmd.Parameters.AddWithValue("@port", Config.Port)
            cmd.Parameters.AddWithValue("@active", Config.Aktiv)
            cmd.Parameters.AddWithValue("@defregdataformat", Config.RegDataFormat)
            cmd.Parameters.AddWithValue("@defcrossregdataformat", Config.CrossRegDataFormat)
            cmd.Parameters.AddWithValue("@defslaveid", Config.SlaveId)
            cmd.Parameters.AddWithValue("@interval", Config.Interval)

            Dim RowCount As Integer = cmd.ExecuteNonQuery
            ' A new master is inserted, including its name, from the parameters already bound for
            ' the update.
            If (RowCount = 0) Then
                cmd.CommandText = "INSERT INTO TConfigNModBusMaster (sname, bez, ip, port, active, " &
                    "defregdataformat, defcrossregdataformat, defslaveid, interval) " &
                    "VALUES (@sname, @bez, @ip, @port, @active, @defregdataformat, @defcrossregdataformat, " &
                    "@defslaveid, @interval)"
                cmd.ExecuteNonQuery()
            Else
                ' For an existing master both child tables are cleared first, while @sname is
                ' still bound, so the two loops below rebuild them completely.
                cmd.CommandText = "DELETE FROM TConfigNModBusMasterReadAddr where refsname=@sname"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "DELETE FROM TConfigNModBusMasterWriteAddr where refsname=@sname"
                cmd.ExecuteNonQuery()
            End If

            ' Each read address becomes one row, with refsname taken from the address object.
            ' Beyond the slave's columns, these rows also store teiler and cyclesinterval.
            For Each ReadAddr As clsConfigNModBusReadAddr In Config.ReadAddrs
                cmd.CommandText = "INSERT INTO TConfigNModBusMasterReadAddr (refsname, dk, functype, regdataformat, " &
                                            "crossregdataformat, slaveid, datatype, startaddr, points, teiler, cyclesinterval) " &
                                            "VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, " &
                                            "@slaveid, @datatype, @startaddr, @points, @teiler, @cyclesinterval)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", ReadAddr.RefSName)
                cmd.Parameters.AddWithValue("@dk", ReadAddr.DKNames)
                cmd.Parameters.AddWithValue("@functype", ReadAddr.FuncType)
                cmd.Parameters.AddWithValue("@regdataformat", ReadAddr.RegDataFormat)
                cmd.Parameters.AddWithValue("@crossregdataformat", ReadAddr.CrossRegDataFormat)
                cmd.Parameters.AddWithValue("@slaveid", ReadAddr.SlaveId)
                cmd.Parameters.AddWithValue("@datatype", ReadAddr.DataType)
                cmd.Parameters.AddWithValue("@startaddr", ReadAddr.StartAddress)
                cmd.Parameters.AddWithValue("@points", ReadAddr.NumberOfPoints)
                cmd.Parameters.AddWithValue("@teiler", ReadAddr.Teiler)
                cmd.Parameters.AddWithValue("@cyclesinterval", ReadAddr.Cyclesinterval)

                cmd.ExecuteNonQuery()
            Next

            ' Write addresses follow the same pattern, with one insert per entry and parameters
            ' rebound each time. Their table has no cyclesinterval column in this insert.
            For Each WriteAddr As clsConfigNModBusWriteAddr In Config.WriteAddrs
                cmd.CommandText = "INSERT INTO TConfigNModBusMasterWriteAddr (refsname, dk, functype, regdataformat, " &
                                            "crossregdataformat, slaveid, datatype, startaddr, points, teiler) " &
                                            "VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, " &
                                            "@slaveid, @datatype, @startaddr, @points, @teiler)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", WriteAddr.RefSName)
                cmd.Parameters.AddWithValue("@dk", WriteAddr.DKNames)
                cmd.Parameters.AddWithValue("@functype", WriteAddr.FuncType)
                cmd.Parameters.AddWithValue("@regdataformat", WriteAddr.RegDataFormat)
                cmd.Parameters.AddWithValue("@crossregdataformat", WriteAddr.CrossRegDataFormat)
                cmd.Parameters.AddWithValue("@slaveid", WriteAddr.SlaveId)
                cmd.Parameters.AddWithValue("@datatype", WriteAddr.DataType)
                cmd.Parameters.AddWithValue("@startaddr", WriteAddr.StartAddress)
                cmd.Parameters.AddWithValue("@points", WriteAddr.NumberOfPoints)
                cmd.Parameters.AddWithValue("@teiler", WriteAddr.Teiler)
                cmd.Parameters.AddWithValue("@cyclesinterval", WriteAddr.Cyclesinterval)
                cmd.ExecuteNonQuery()
            Next

            ' Success means the master row and both address lists have all been written.
            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Runs on both the success and the error paths, so the connection and command are
            ' released even when an insert fails.
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function

End Class
