' Reads and writes configuration tables through the Firebird client: BACnet transport settings,
' BBMD entries, UDP receive entries, per-instance device settings with their read and write
' blocks, stored images and a CGI data mapping. Each method builds its own FbCommand on a fresh
' connection from GetNewFBConnection(DBConnectionType.ConfigConnection) and releases it in a
' Finally block. Exceptions are caught and passed to LogError, so a failure never reaches the
' caller. Instead, the caller gets an empty or partly filled collection, Nothing, False or 0.
' Writes try an UPDATE keyed by name, tag or ID first and fall back to an INSERT when no row was
' affected.
Imports FirebirdSql.Data.FirebirdClient
Imports Newtonsoft.Json
Imports SiMon.clsRessource

Imports PelnoVia
Imports SIMON_MobileAppWebsocketVBHandler
Imports System.Collections.ObjectModel

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Returns one clsBACnetTransport per row of TConfigBACnetTransport. The result is never
    ''' Nothing: an empty table gives an empty collection. If an error occurs mid-read, the
    ''' collection keeps the rows added before it.
    ''' </summary>
    Public Overrides Function readConfigBACnetTransportfromDB() As ObservableCollection(Of clsBACnetTransport)
        Dim myS As New ObservableCollection(Of clsBACnetTransport)
        Dim myCMD As New FbCommand()
        Dim myreader As FbDataReader = Nothing

        Try
            '1. Create Command
            myCMD.CommandText = "SELECT * FROM TConfigBACnetTransport"

            '2. prepare Command
            myCMD.Parameters.Clear()

            '3. Connection
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            'open the reader
            myreader = myCMD.ExecuteReader
            Do While myreader.Read
                Dim myTemp As New clsBACnetTransport
                ' Each column is copied only when it is not NULL, so a NULL leaves that field at
                ' the value a new clsBACnetTransport starts with.
                If Not IsDBNull(myreader.Item("sname")) Then myTemp.sname = myreader.Item("sname").ToString
                If Not IsDBNull(myreader.Item("TransportTyp")) Then myTemp.TransportTyp = CType(myreader.Item("TransportTyp"), BACNetTransportType)
                If Not IsDBNull(myreader.Item("port")) Then myTemp.port = CInt(myreader.Item("port"))
                If Not IsDBNull(myreader.Item("localIP")) Then myTemp.localIP = myreader.Item("localIP").ToString
                myS.Add(myTemp)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Runs on success and on failure, so the connection opened for this call is handed
            ' back on every path.
            ReleaseFBObjects(myCMD.Connection, myCMD, myreader)
        End Try
        Return myS
    End Function

    ''' <summary>
    ''' Collects werttext from every xnSystemConfig row whose bez is 'BACnetServerBBMD'. Several
    ''' matching rows give several list entries, in reader order.
    ''' </summary>
    Public Overrides Function readConfigBACnetServerBBMDfromDB() As List(Of String)
        Dim R As New List(Of String)

        Dim myCMD As New FbCommand()
        Dim myreader As FbDataReader = Nothing

        Try
            '1. Create Command
            myCMD.CommandText = "SELECT * FROM xnSystemConfig WHERE bez='BACnetServerBBMD'"

            '2. prepare Command
            myCMD.Parameters.Clear()

            '3. Connection
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)


            'open the reader
            myreader = myCMD.ExecuteReader
            Do While myreader.Read
                ' Rows whose werttext is NULL are skipped, so the list can be shorter than the
                ' number of matching rows.
                If Not IsDBNull(myreader.Item("werttext")) Then R.Add(myreader.Item("werttext").ToString)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myreader)

        End Try

        Return R
    End Function

    ''' <summary>
    ''' Removes every TUDPReceive row with the given sName. The affected-row count is not checked,
    ''' so True means the statement ran, even when nothing matched. False means an exception was
    ''' logged.
    ''' </summary>
    Public Overrides Function DeleteBasicUDPBySName(ByVal sName As String) As Boolean
        Dim myCMD As New FbCommand()
        Try

            '3. Connection
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            myCMD.CommandText = "DELETE FROM TUDPReceive WHERE sName=@sName"
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", sName)
            myCMD.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Loads all TUDPReceive rows ordered by sName into clsBasicUDP objects.
    ''' </summary>
    Public Overrides Function LoadBasicUDP() As ObservableCollection(Of clsBasicUDP)
        Dim myC As New ObservableCollection(Of clsBasicUDP)

        Dim myCMD As New FbCommand()
        Dim myreader As FbDataReader = Nothing
        Try
            '1. Create our "SQL"-Statement with placeholders
            myCMD.CommandText = "Select * FROM TUDPReceive"

            'sorting
            myCMD.CommandText = myCMD.CommandText & " ORDER BY sName"
            '2. prepare Command
            myCMD.Parameters.Clear()

            '3. Connection
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            'open the reader
            myreader = myCMD.ExecuteReader
            '5. fetch the result rows!
            Dim myData As New clsBasicUDP

            Do While myreader.Read

                ' A new object is created per row so each collection entry is a separate instance;
                ' reusing one object would make every entry point to the last row.
                myData = New clsBasicUDP
                ' ID is converted without a NULL check. A NULL ID makes Convert.ToInt32 throw,
                ' which ends the loop through the Catch and returns the rows read so far.
                myData.ID = Convert.ToInt32(myreader.Item("ID"))
                If Not IsDBNull(myreader.Item("sName")) Then myData.sName = myreader.Item("sName").ToString
                If Not IsDBNull(myreader.Item("Port")) Then myData.Port = Convert.ToInt32(myreader.Item("Port"))
                If Not IsDBNull(myreader.Item("IP")) Then myData.IP = myreader.Item("IP").ToString
                If Not IsDBNull(myreader.Item("refsName")) Then myData.refsName = myreader.Item("refsName").ToString
                If Not IsDBNull(myreader.Item("Crypt")) Then myData.Crypt = Convert.ToInt32(myreader.Item("Crypt"))
                If Not IsDBNull(myreader.Item("Aktiv")) Then myData.Aktiv = Convert.ToInt32(myreader.Item("Aktiv"))
                myC.Add(myData)

            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myreader)
        End Try

        Return myC
    End Function

    ''' <summary>
    ''' Saves one UDP receive entry keyed by sName: update first, insert if absent. Returns 1 when
    ''' either statement ran and 0 after a logged error.
    ''' </summary>
    Public Overrides Function schreibeBasicUDP(ByVal Data As clsBasicUDP) As Integer
        Dim myCMD As New FbCommand()

        Try
            '3. Connection
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            myCMD.CommandText = "UPDATE TUDPReceive SET port=@port,ip=@ip,refsname=@refsname,crypt=@crypt,aktiv=@aktiv where sName=@sName"
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@port", Data.Port)
            myCMD.Parameters.AddWithValue("@ip", Data.IP)
            myCMD.Parameters.AddWithValue("@refsname", Data.refsName)
            myCMD.Parameters.AddWithValue("@crypt", Data.Crypt)
            myCMD.Parameters.AddWithValue("@aktiv", Data.Aktiv)
            myCMD.Parameters.AddWithValue("@sName", Data.sName)
            ' i is the number of rows the UPDATE touched. Every row sharing the sName is updated,
            ' so i can exceed 1.
            Dim i As Integer = myCMD.ExecuteNonQuery

            ' Zero rows updated means no entry with this sName exists yet. The INSERT reuses the
            ' six parameters already bound, and leaves ID to the database.
            If i = 0 Then
                'Nix upgedatet, also gibt es ihn noch nicht -> insert
                myCMD.CommandText = "INSERT INTO TUDPReceive (port,ip,refsname,crypt,aktiv,sname) VALUES (@port,@ip,@refsname,@crypt,@aktiv,@sname)"
                myCMD.ExecuteNonQuery()
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)

        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Reads every instance row, then runs two more queries per instance to attach its read blocks
    ''' and its write blocks. For example, three instances cost one plus six queries on the same
    ''' command and connection.
    ''' </summary>
    Public Overrides Function ReadConfigBeckhoffFromDB() As ObservableCollection(Of clsConfigBeckhoffNet)
        Dim R As New ObservableCollection(Of clsConfigBeckhoffNet)

        Dim myCMD As New FbCommand()
        Dim myreader As FbDataReader = Nothing

        Try
            '1. Create Command
            myCMD.CommandText = "SELECT * FROM TConfigBeckhoffInstances"

            '2. prepare Command
            myCMD.Parameters.Clear()

            '3. Connection
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            'open the reader
            myreader = myCMD.ExecuteReader
            Do While myreader.Read
                Dim myTemp As New clsConfigBeckhoffNet
                If Not IsDBNull(myreader.Item("sname")) Then myTemp.sName = myreader.Item("sname").ToString
                If Not IsDBNull(myreader.Item("amsid")) Then myTemp.BeckhoffNetId = myreader.Item("amsid").ToString
                ' Integer.TryParse receives the column value as text and writes through to the
                ' property. Unparsable text such as "12a" sets the field to 0 instead of raising
                ' an error.
                If Not IsDBNull(myreader.Item("interval")) Then Integer.TryParse(myreader.Item("interval"), myTemp.interval)
                If Not IsDBNull(myreader.Item("readcycle")) Then Integer.TryParse(myreader.Item("readcycle"), myTemp.ReadCycle)
                If Not IsDBNull(myreader.Item("readgrp")) Then myTemp.ReadGrp = myreader.Item("readgrp").ToString
                If Not IsDBNull(myreader.Item("readofs")) Then myTemp.ReadOfs = myreader.Item("readofs").ToString
                If Not IsDBNull(myreader.Item("readport")) Then Integer.TryParse(myreader.Item("readport"), myTemp.ReadPort)
                If Not IsDBNull(myreader.Item("Writecycle")) Then Integer.TryParse(myreader.Item("writecycle"), myTemp.WriteCycle)
                If Not IsDBNull(myreader.Item("writegrp")) Then myTemp.WriteGrp = myreader.Item("writegrp").ToString
                If Not IsDBNull(myreader.Item("writeofs")) Then myTemp.WriteOfs = myreader.Item("writeofs").ToString
                If Not IsDBNull(myreader.Item("writeport")) Then Integer.TryParse(myreader.Item("writeport"), myTemp.WritePort)
                R.Add(myTemp)
            Loop
            ' The first reader is closed before the loop because the same command and connection
            ' are reused for the per-instance block queries.
            myreader.Close()

            For Each myTemp In R
                myTemp.ReadBlock = New List(Of clsConfigBeckhoffBlock)
                ' Blocks belong to an instance when their refsname equals the instance's sName.
                myCMD.CommandText = "SELECT * FROM TConfigBeckhoffRBlocks WHERE refsname=@refsname"
                ' Parameters are cleared on every query because the same command object carries
                ' the previous query's @refsname.
                myCMD.Parameters.Clear()
                myCMD.Parameters.AddWithValue("@refsname", myTemp.sName)
                myreader = myCMD.ExecuteReader
                Do While myreader.Read
                    Dim myTempBlock As New clsConfigBeckhoffBlock
                    If Not IsDBNull(myreader.Item("ofs")) Then myTempBlock.Offset = myreader.Item("ofs").ToString
                    If Not IsDBNull(myreader.Item("refdk")) Then myTempBlock.RefDK = myreader.Item("refdk").ToString
                    If Not IsDBNull(myreader.Item("btype")) Then myTempBlock.BType = myreader.Item("btype").ToString
                    ' Enum.TryParse accepts either a member name or its numeric text. Unrecognised
                    ' text leaves the device field at the enum's zero value.
                    If Not IsDBNull(myreader.Item("bdevice")) Then [Enum].TryParse(CType(myreader.Item("bdevice"), String), myTempBlock.BeckhoffDevice)
                    myTemp.ReadBlock.Add(myTempBlock)
                Loop
                myreader.Close()


                ' Write blocks are read from their own table with the same column layout and
                ' mapping as the read blocks.
                myTemp.WriteBlock = New List(Of clsConfigBeckhoffBlock)
                myCMD.CommandText = "SELECT * FROM TConfigBeckhoffWBlocks WHERE refsname=@refsname"
                myCMD.Parameters.Clear()
                myCMD.Parameters.AddWithValue("@refsname", myTemp.sName)
                myreader = myCMD.ExecuteReader
                Do While myreader.Read
                    Dim myTempBlock As New clsConfigBeckhoffBlock
                    If Not IsDBNull(myreader.Item("ofs")) Then myTempBlock.Offset = myreader.Item("ofs").ToString
                    If Not IsDBNull(myreader.Item("refdk")) Then myTempBlock.RefDK = myreader.Item("refdk").ToString
                    If Not IsDBNull(myreader.Item("btype")) Then myTempBlock.BType = myreader.Item("btype").ToString
                    If Not IsDBNull(myreader.Item("bdevice")) Then [Enum].TryParse(CType(myreader.Item("bdevice"), String), myTempBlock.BeckhoffDevice)
                    myTemp.WriteBlock.Add(myTempBlock)
                Loop
                myreader.Close()
            Next
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' myreader holds the most recently opened reader here, which is the one released along
            ' with the shared connection.
            ReleaseFBObjects(myCMD.Connection, myCMD, myreader)
        End Try
        Return R
    End Function
    ''' <summary>
    ''' Saves an image. ID 0 means new: it is inserted without an ID so the database assigns one.
    ''' Any other ID is updated and, when no row has it, inserted with that explicit ID. Returns 1
    ''' on success and 0 after a logged error.
    ''' </summary>
    Public Overrides Function schreibeBild(ByVal Bild As clsBilder) As Integer
        Dim myCMD As New FbCommand()
        Try
            '3. Connection
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            If Bild.ID = 0 Then
                myCMD.CommandText = "INSERT INTO TBilder (pfad,orgname,binary) VALUES (@pfad,@orgname,@binary)"
            Else
                myCMD.CommandText = "UPDATE TBilder SET pfad=@pfad, orgname=@orgname, binary=@binary where ID=@ID"
            End If
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@pfad", Bild.pfad)
            myCMD.Parameters.AddWithValue("@Orgname", Bild.Orgname)
            myCMD.Parameters.AddWithValue("@Binary", Bild.Binary)
            ' @ID is bound only for a nonzero ID, because only the UPDATE and the fallback INSERT
            ' refer to it.
            If Bild.ID <> 0 Then myCMD.Parameters.AddWithValue("@ID", Bild.ID)

            'Upgedatet?
            If Bild.ID <> 0 Then
                Dim i As Integer = myCMD.ExecuteNonQuery

                ' The fallback INSERT keeps the caller's ID. An ID obtained beforehand, for
                ' example from newBildID, therefore ends up as the row's key.
                If i = 0 Then
                    'Nix upgedatet, also gibt es ihn noch nicht -> insert
                    myCMD.CommandText = "INSERT INTO TBilder (pfad,orgname,binary,ID) VALUES (@pfad,@orgname,@binary,@ID)"
                    myCMD.ExecuteNonQuery()
                End If
            Else
                myCMD.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)

        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Predicts the next image ID from the generator GEN_TBILDER_ID. gen_id with increment 0 reads
    ''' the current value without advancing it, and one is added: a generator at 41 gives 42.
    ''' </summary>
    Public Overrides Function newBildID() As Long
        Dim myCMD As New FbCommand()

        Try
            '3. Connection
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            myCMD.CommandText = "select gen_id(GEN_TBILDER_ID, 0) from rdb$database;"
            ' On error the method returns 0. schreibeBild treats an ID of 0 as a request to insert
            ' with a database-assigned ID.
            Return Convert.ToInt64(myCMD.ExecuteScalar()) + 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Deletes the image with the given ID. True means the statement ran, whether or not a row
    ''' matched.
    ''' </summary>
    Public Overrides Function DeleteBildByID(ByVal ID As Long) As Boolean
        Dim myCMD As New FbCommand()

        Try

            '3. Connection
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            myCMD.CommandText = "DELETE FROM TBILDER WHERE ID=@ID"
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@ID", ID)
            myCMD.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
        Return False

    End Function
    ''' <summary>
    ''' Lists images ordered by pfad. The binary column is fetched only when withBinary is True, so
    ''' a plain listing does not load image data.
    ''' </summary>
    Public Overrides Function LoadBilder(Optional ByVal Upload As Boolean = False, Optional ByVal withBinary As Boolean = False) As ObservableCollection(Of clsBilder)
        Dim myC As New ObservableCollection(Of clsBilder)

        Dim myCMD As New FbCommand()
        Dim myreader As FbDataReader = Nothing
        Try
            '1. Create our "SQL"-Statement with placeholders
            If withBinary Then
                myCMD.CommandText = "SELECT ID,pfad,Orgname,binary FROM TBilder"
            Else
                myCMD.CommandText = "SELECT ID,pfad,Orgname FROM TBilder"
            End If
            'sorting
            myCMD.CommandText = myCMD.CommandText & " ORDER BY pfad"
            '2. prepare Command
            myCMD.Parameters.Clear()

            '3. Connection
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            'open the reader
            myreader = myCMD.ExecuteReader
            '5. fetch the result rows!
            Dim myData As New clsBilder

            Do While myreader.Read

                myData = New clsBilder
                myData.ID = Convert.ToInt32(myreader.Item("ID"))
                If Not IsDBNull(myreader.Item("pfad")) Then myData.pfad = myreader.Item("pfad").ToString
                If Not IsDBNull(myreader.Item("Orgname")) Then myData.Orgname = myreader.Item("Orgname").ToString
                ' The Binary column is in the result only when withBinary selected it. Without
                ' this guard, asking the reader for it would throw and end the load early.
                If withBinary Then
                    If Not IsDBNull(myreader.Item("Binary")) Then myData.Binary = CType(myreader.Item("Binary"), Byte())
                End If
                myC.Add(myData)

            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myreader)
        End Try

        Return myC
    End Function
    ''' <summary>
    ''' Returns the image with the given ID including its binary data, or Nothing when no row
    ''' matches. If several rows matched, the last one read would be returned.
    ''' </summary>
    Public Overrides Function LoadBildWithBinaryByID(ByVal _id As Long) As clsBilder
        Dim R As clsBilder = Nothing

        Dim myCMD As New FbCommand()
        Dim myreader As FbDataReader = Nothing
        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            myCMD.CommandText = "SELECT * FROM TBilder WHERE id=" & _id.ToString
            myreader = myCMD.ExecuteReader
            Do While myreader.Read
                R = New clsBilder
                ' ID is converted without a NULL check. A NULL ID throws and lands in the Catch,
                ' which leaves R as already set.
                R.ID = Convert.ToInt32(myreader.Item("ID"))
                If Not IsDBNull(myreader.Item("pfad")) Then R.pfad = myreader.Item("pfad").ToString
                If Not IsDBNull(myreader.Item("Orgname")) Then R.Orgname = myreader.Item("Orgname").ToString
                If Not IsDBNull(myreader.Item("Binary")) Then R.Binary = CType(myreader.Item("Binary"), Byte())
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myreader)
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Maps a divTag to a refSName in TCONFIGCMICGIDATA: update the row with that divtag, or insert
    ''' one when none was updated. Returns 1 on success and 0 after a logged error.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGIDATA(ByVal Config As clsConfigCMICGIDATA) As Integer
        Dim myCMD As New FbCommand()
        Try
            '3. Connection
            myCMD.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            myCMD.CommandText = "UPDATE TCONFIGCMICGIDATA SET refSName=@refSName where divtag=@divtag"

            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@refSName", Config.refSName)
            myCMD.Parameters.AddWithValue("@divtag", Config.divTag)
            'erst schauen ob's den Eintrag schon gibt
            Dim i As Integer = myCMD.ExecuteNonQuery

            ' With i = 0 the INSERT reuses both bound parameters. When a row already exists, only
            ' its refSName changes.
            If i = 0 Then
                'Nix upgedatet, also gibt es ihn noch nicht -> insert
                myCMD.CommandText = "INSERT INTO TCONFIGCMICGIDATA (refSName,  divtag) VALUES (@refSName, @divtag)"
                myCMD.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)

        End Try
        Return 0
    End Function


End Class
