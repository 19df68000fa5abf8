' Loads configuration rows from SQL Server tables into collections of API-method, BACnet,
' UDP-receiver and Beckhoff objects, and writes or deletes UDP receivers and pictures. Every
' method opens its own connection through GetNewSqlConnection with the config connection type.
' Readers copy only non-null columns onto a fresh object per row. Any exception is passed to
' LogError and not rethrown, so callers get whatever was collected before the failure, or a
' 0/False status from the writers. The BACnet property readers look up DK objects in
' _newDataConfigCache, so that cache must already be filled for rows to be matched to a DK.
Imports System.Data.SqlClient
Imports PelnoVia
Imports System.Collections.ObjectModel
Partial Public Class SQLDBHandlingSQLServer
  Inherits SQLDBHandlingBase




#Region "Config only ----------------------------------------------------------------------------------------------------------------"

  ''' <summary>
  ''' Builds one clsConfigApiMethod per row of TConfigApiMethod; a null column leaves that property
  ''' at the object's initial value.
  ''' </summary>
  Public Overrides Function readConfigApiMethodFromDB() As ObservableCollection(Of clsConfigApiMethod)
    Dim myConfigApiMethods As New ObservableCollection(Of clsConfigApiMethod)
    Dim myCMD1 As SqlClient.SqlCommand = New SqlClient.SqlCommand
    Dim myReader As SqlClient.SqlDataReader = Nothing
    Try
      myCMD1.CommandText = "SELECT * FROM TConfigApiMethod"
      myCMD1.Parameters.Clear()

      ' The connection is attached after the command text is set; ExecuteReader needs both before
      ' it can run.
      myCMD1.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myReader = myCMD1.ExecuteReader

      While myReader.Read
        Dim myConfigApiMethod As clsConfigApiMethod = New clsConfigApiMethod
        If Not IsDBNull(myReader("id")) Then myConfigApiMethod.ID = myReader("id")

        If Not IsDBNull(myReader("sname")) Then myConfigApiMethod.MethodName = myReader("sname").ToString
        If Not IsDBNull(myReader("method_body")) Then myConfigApiMethod.MethodBody = myReader("method_body").ToString
        If Not IsDBNull(myReader("returnvaluetype")) Then myConfigApiMethod.ReturnValueType = myReader("returnvaluetype").ToString
        If Not IsDBNull(myReader("is_active")) Then myConfigApiMethod.IsActive = myReader("is_active")
        If Not IsDBNull(myReader("minversion")) Then myConfigApiMethod.MinVersion = myReader("minversion")
        If Not IsDBNull(myReader("maxversion")) Then myConfigApiMethod.MaxVersion = myReader("maxversion")


        myConfigApiMethods.Add(myConfigApiMethod)
      End While
    Catch ex As Exception
      ' If the query fails partway, the rows already added stay in the collection returned below.
      LogError(ex, True, False)
    Finally
      ' Runs on success and on failure, so the connection, command and reader are handed back even
      ' when ExecuteReader threw and myReader is still Nothing.
      ReleaseSQLObjects(myCMD1.Connection, myCMD1, myReader)
    End Try

    Return myConfigApiMethods
  End Function

#End Region 'Config only ------------------------------------------------------------------------------------------------------------

#Region "BACnet"
  ''' <summary>
  ''' With _onlyActive False every row is returned; with True only rows whose refDK was found in
  ''' _newDataConfigCache are kept.
  ''' </summary>
  Public Overrides Function readConfigBACnetPropfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsBACnetProperty)
    Dim myConfigs As New ObservableCollection(Of clsBACnetProperty)
    Dim myCMD1 As SqlClient.SqlCommand = New SqlClient.SqlCommand
    Dim myReader As SqlClient.SqlDataReader = Nothing
    Try
      myCMD1.CommandText = "SELECT * FROM TConfigBACnetProp"
      myCMD1.Parameters.Clear()

      myCMD1.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myReader = myCMD1.ExecuteReader

      While myReader.Read
        Dim myConfig As clsBACnetProperty = New clsBACnetProperty
        If Not IsDBNull(myReader("ip")) Then myConfig.ip = myReader("ip").ToString
        If Not IsDBNull(myReader("refDK")) Then myConfig.refDK = myReader("refDK").ToString()
        If Not IsDBNull(myReader("device")) Then myConfig.device = myReader("device").ToString
        If Not IsDBNull(myReader("instance")) Then myConfig.instance = myReader("instance").ToString
        If Not IsDBNull(myReader("interval")) Then myConfig.interval = myReader("interval")
        If Not IsDBNull(myReader("rw")) Then myConfig.rw = myReader("rw")

        'try to load the DK here
        Try
          ' If refDK was null in the table it is never assigned, and the lookup may throw. The
          ' empty Catch swallows any lookup error, so the row still reaches the filter below with
          ' myDK left unset.
          _newDataConfigCache.TryGetValue(myConfig.refDK, myConfig.myDK)
        Catch ex As Exception

        End Try

        ' Or evaluates both sides, which is harmless here. Example: _onlyActive True and refDK
        ' missing from the cache gives False Or False, so the row is skipped.
        If _onlyActive = False Or myConfig.myDK IsNot Nothing Then
          myConfigs.Add(myConfig)
        End If

      End While
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD1.Connection, myCMD1, myReader)
    End Try

    Return myConfigs
  End Function

  ''' <summary>
  ''' Unlike the property reader, this one always drops rows without a cached DK, and returns the
  ''' rest in BACnetKey order.
  ''' </summary>
  Public Overrides Function readConfigBACnetServerPropfromDB() As ObservableCollection(Of clsBACnetServerProperty)
    Dim myConfigs As New ObservableCollection(Of clsBACnetServerProperty)
    Dim myCMD1 As SqlClient.SqlCommand = New SqlClient.SqlCommand
    Dim myReader As SqlClient.SqlDataReader = Nothing
    Try
      myCMD1.CommandText = "SELECT * FROM TConfigBACnetServerProp order by BACnetKey"
      myCMD1.Parameters.Clear()

      myCMD1.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myReader = myCMD1.ExecuteReader

      While myReader.Read
        Dim myConfig As clsBACnetServerProperty = New clsBACnetServerProperty
        If Not IsDBNull(myReader("refDK")) Then
          myConfig.refDK = myReader("refDK").ToString()
        End If
        If Not IsDBNull(myReader("BACnetKey")) Then
          myConfig.Key = myReader("BACnetKey").ToString()
        End If
        If Not IsDBNull(myReader("BACnetType")) Then
          ' ObjectType is assigned from the raw column value, so the column must convert to that
          ' property's type or the whole read stops at this row.
          myConfig.ObjectType = myReader("BACnetType")
        End If
        'try to load the DK here
        Try
          _newDataConfigCache.TryGetValue(myConfig.refDK, myConfig.myDK)
        Catch ex As Exception

        End Try

        If myConfig.myDK IsNot Nothing Then
          myConfigs.Add(myConfig)
        End If
      End While
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD1.Connection, myCMD1, myReader)
    End Try

    Return myConfigs
  End Function


  ''' <summary>
  ''' Returns every transport row unfiltered; port and TransportTyp are assigned from the raw column
  ''' values.
  ''' </summary>
  Public Overrides Function readConfigBACnetTransportfromDB() As ObservableCollection(Of clsBACnetTransport)
    Dim myConfigs As New ObservableCollection(Of clsBACnetTransport)
    Dim myCMD1 As SqlClient.SqlCommand = New SqlClient.SqlCommand
    Dim myReader As SqlClient.SqlDataReader = Nothing
    Try
      myCMD1.CommandText = "SELECT * FROM TConfigBACnetTransport"
      myCMD1.Parameters.Clear()

      myCMD1.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myReader = myCMD1.ExecuteReader

      While myReader.Read
        Dim myConfig As clsBACnetTransport = New clsBACnetTransport
        If Not IsDBNull(myReader("sname")) Then myConfig.sname = myReader("sname").ToString
        If Not IsDBNull(myReader("TransportTyp")) Then myConfig.TransportTyp = myReader("TransportTyp")
        If Not IsDBNull(myReader("port")) Then myConfig.port = myReader("port")
        If Not IsDBNull(myReader("localIP")) Then myConfig.localIP = myReader("localIP").ToString
        myConfigs.Add(myConfig)
      End While
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD1.Connection, myCMD1, myReader)
    End Try

    Return myConfigs
  End Function

  ''' <summary>
  ''' Every matching xnSystemConfig row adds one entry, so several BBMD rows produce several strings
  ''' in table order, and null werttext rows are skipped.
  ''' </summary>
  Public Overrides Function readConfigBACnetServerBBMDfromDB() As List(Of String)
    Dim myConfigs As New List(Of String)
    Dim myCMD1 As SqlClient.SqlCommand = New SqlClient.SqlCommand
    Dim myReader As SqlClient.SqlDataReader = Nothing
    Try
      myCMD1.CommandText = "SELECT * FROM xnSystemConfig WHERE bez='BACnetServerBBMD'"
      myCMD1.Parameters.Clear()

      myCMD1.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myReader = myCMD1.ExecuteReader

      While myReader.Read
        If Not IsDBNull(myReader("werttext")) Then myConfigs.Add(myReader("werttext").ToString)
      End While
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD1.Connection, myCMD1, myReader)
    End Try

    Return myConfigs
  End Function

#End Region 'BACnet


#Region "BasicUDP"

  ''' <summary>
  ''' Removes every row with the given sName. It returns True whenever the statement ran, even if no
  ''' row matched, and False only after a logged exception.
  ''' </summary>
  Public Overrides Function DeleteBasicUDPBySName(sName As String) As Boolean
    Dim myCMD As SqlClient.SqlCommand = New SqlClient.SqlCommand
    Try
      myCMD.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myCMD.CommandText = "DELETE FROM TUDPReceive WHERE sName=@sName"
      myCMD.Parameters.Clear()
      myCMD.Parameters.AddWithValue("@sName", sName)
      myCMD.ExecuteNonQuery()
      Return True
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD.Connection, myCMD, Nothing)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Returns the UDP receivers sorted by sName, one new clsBasicUDP per row.
  ''' </summary>
  Public Overrides Function LoadBasicUDP() As ObservableCollection(Of clsBasicUDP)
    Dim myConfigs As New ObservableCollection(Of clsBasicUDP)
    Dim myCMD1 As SqlClient.SqlCommand = New SqlClient.SqlCommand
    Dim myReader As SqlClient.SqlDataReader = Nothing
    Try
      myCMD1.CommandText = "Select * FROM TUDPReceive"
      myCMD1.CommandText &= " ORDER BY sName"
      myCMD1.Parameters.Clear()

      myCMD1.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myReader = myCMD1.ExecuteReader

      ' The object created here is replaced at the start of each pass, so each list entry is a
      ' separate instance.
      Dim myConfig As clsBasicUDP = New clsBasicUDP
      While myReader.Read
        myConfig = New clsBasicUDP
        ' ID is read without a DBNull check. A null ID throws, ends the loop, and the rows read so
        ' far are returned.
        myConfig.ID = Convert.ToInt32(myReader("ID"))
        If Not IsDBNull(myReader("sName")) Then myConfig.sName = myReader("sName").ToString
        If Not IsDBNull(myReader("Port")) Then myConfig.Port = Convert.ToInt32(myReader("Port"))
        If Not IsDBNull(myReader("IP")) Then myConfig.IP = myReader("IP").ToString
        If Not IsDBNull(myReader("refsName")) Then myConfig.refsName = myReader("refsName").ToString
        If Not IsDBNull(myReader("Crypt")) Then myConfig.Crypt = Convert.ToInt32(myReader("Crypt"))
        If Not IsDBNull(myReader("Aktiv")) Then myConfig.Aktiv = Convert.ToInt32(myReader("Aktiv"))

        myConfigs.Add(myConfig)

      End While
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD1.Connection, myCMD1, myReader)
    End Try

    Return myConfigs
  End Function


  ''' <summary>
  ''' Upsert keyed on sName. It returns 1 when the statements ran and 0 after a logged exception.
  ''' </summary>
  Public Overrides Function schreibeBasicUDP(Data As clsBasicUDP) As Integer
    'erst DO UPDATE wenn kein Datensatz vorhanden ist dann insert

    Dim myCMD As SqlClient.SqlCommand = New SqlClient.SqlCommand
    Try
      myCMD.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

      ' The UPDATE changes every row sharing this sName, if there is more than one.
      myCMD.CommandText = "UPDATE TUDPReceive SET port=@port,ip=@ip,refsname=@refsname,crypt=@crypt,aktiv=@aktiv where sName=@sName"
      myCMD.Parameters.Clear()

      myCMD.Parameters.AddWithValue("@port", Data.Port)
      myCMD.Parameters.AddWithValue("@ip", Data.IP)
      myCMD.Parameters.AddWithValue("@refsname", Data.refsName)
      myCMD.Parameters.AddWithValue("@crypt", Data.Crypt)
      myCMD.Parameters.AddWithValue("@aktiv", Data.Aktiv)
      myCMD.Parameters.AddWithValue("@sName", Data.sName)

      ' ExecuteNonQuery returns the affected row count. Example: for a new sName the UPDATE
      ' touches 0 rows, so the same command and its six parameters are reused for the INSERT.
      If myCMD.ExecuteNonQuery = 0 Then

        myCMD.CommandText = "INSERT INTO TUDPReceive (port,ip,refsname,crypt,aktiv,sname) VALUES (@port,@ip,@refsname,@crypt,@aktiv,@sname)"
        myCMD.ExecuteNonQuery()
      End If


      Return 1
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD.Connection, myCMD, Nothing)
    End Try
    Return 0
  End Function


#End Region 'BasicUDP


#Region "Beckhoff"


  ''' <summary>
  ''' Reads the Beckhoff instances first, then fills each instance's read and write block lists with
  ''' two more queries on the same command and connection.
  ''' </summary>
  Public Overrides Function ReadConfigBeckhoffFromDB() As ObservableCollection(Of clsConfigBeckhoffNet)
    Dim myReturn As New ObservableCollection(Of clsConfigBeckhoffNet)

    Dim myCMD As SqlClient.SqlCommand = New SqlClient.SqlCommand
    Dim myReader As SqlClient.SqlDataReader = Nothing
    Try
      myCMD.CommandText = "SELECT * FROM TConfigBeckhoffInstances"
      myCMD.Parameters.Clear()

      myCMD.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
      myReader = myCMD.ExecuteReader
      While myReader.Read
        Dim clsConfigBeck As New clsConfigBeckhoffNet
        If Not IsDBNull(myReader("sname")) Then clsConfigBeck.sName = myReader("sname").ToString
        If Not IsDBNull(myReader("amsid")) Then clsConfigBeck.BeckhoffNetId = myReader("amsid").ToString
        ' The column value is turned into a string for TryParse, and an unparsable value leaves
        ' interval at 0. The other TryParse calls below behave the same way.
        If Not IsDBNull(myReader("interval")) Then Integer.TryParse(myReader("interval"), clsConfigBeck.interval)
        If Not IsDBNull(myReader("readcycle")) Then Integer.TryParse(myReader("readcycle"), clsConfigBeck.ReadCycle)
        If Not IsDBNull(myReader("readgrp")) Then clsConfigBeck.ReadGrp = myReader("readgrp").ToString
        If Not IsDBNull(myReader("readofs")) Then clsConfigBeck.ReadOfs = myReader("readofs").ToString
        If Not IsDBNull(myReader("readport")) Then Integer.TryParse(myReader("readport"), clsConfigBeck.ReadPort)
        ' The null check names "Writecycle" and the read names "writecycle"; both resolve to one
        ' column because the reader falls back to a case-insensitive name match.
        If Not IsDBNull(myReader("Writecycle")) Then Integer.TryParse(myReader("writecycle"), clsConfigBeck.WriteCycle)
        If Not IsDBNull(myReader("writegrp")) Then clsConfigBeck.WriteGrp = myReader("writegrp").ToString
        If Not IsDBNull(myReader("writeofs")) Then clsConfigBeck.WriteOfs = myReader("writeofs").ToString
        If Not IsDBNull(myReader("writeport")) Then Integer.TryParse(myReader("writeport"), clsConfigBeck.WritePort)

        myReturn.Add(clsConfigBeck)
      End While

      'read the rblocks for each entry now - this cannot be done while reading with sql server
      For Each mycnf In myReturn

        ' Both lists are replaced with new empty lists for every instance, so an instance with no
        ' block rows ends up with an empty list rather than Nothing.
        mycnf.ReadBlock = New List(Of clsConfigBeckhoffBlock)
        ' The reader still open on this connection must be closed before the command can execute
        ' again. On the first pass this closes the instance reader; on later passes it closes the
        ' previous write-block reader.
        myReader.Close()
        myCMD.CommandText = "SELECT * FROM TConfigBeckhoffRBlocks WHERE refsname=@refsname"
        myCMD.Parameters.Clear()
        ' Parameters are cleared and re-added on every pass because the same command object serves
        ' each instance in turn.
        myCMD.Parameters.AddWithValue("@refsname", mycnf.sName)
        myReader = myCMD.ExecuteReader
        While myReader.Read
          Dim myRBlock As New clsConfigBeckhoffBlock
          If Not IsDBNull(myReader("ofs")) Then myRBlock.Offset = myReader("ofs").ToString
          If Not IsDBNull(myReader("refdk")) Then myRBlock.RefDK = myReader("refdk").ToString
          If Not IsDBNull(myReader("btype")) Then myRBlock.BType = myReader("btype").ToString
          ' An unrecognised bdevice text makes TryParse set BeckhoffDevice to the enum's default
          ' value instead of throwing.
          If Not IsDBNull(myReader("bdevice")) Then [Enum].TryParse(CStr(myReader("bdevice")), myRBlock.BeckhoffDevice)
          mycnf.ReadBlock.Add(myRBlock)
        End While

        mycnf.WriteBlock = New List(Of clsConfigBeckhoffBlock)
        ' Closes the read-block reader so the write-block query can run on the same connection.
        myReader.Close()
        myCMD.CommandText = "SELECT * FROM TConfigBeckhoffWBlocks WHERE refsname=@refsname"
        myCMD.Parameters.Clear()
        myCMD.Parameters.AddWithValue("@refsname", mycnf.sName)
        myReader = myCMD.ExecuteReader
        While myReader.Read
          Dim myWBlock As New clsConfigBeckhoffBlock
          If Not IsDBNull(myReader("ofs")) Then myWBlock.Offset = myReader("ofs").ToString
          If Not IsDBNull(myReader("refdk")) Then myWBlock.RefDK = myReader("refdk").ToString
          If Not IsDBNull(myReader("btype")) Then myWBlock.BType = myReader("btype").ToString
          If Not IsDBNull(myReader("bdevice")) Then [Enum].TryParse(CStr(myReader("bdevice")), myWBlock.BeckhoffDevice)
          mycnf.WriteBlock.Add(myWBlock)
        End While


      Next


    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ' Whichever reader was opened last is released here, including the instance reader itself
      ' when no instances were found.
      ReleaseSQLObjects(myCMD.Connection, myCMD, myReader)
    End Try

    Return myReturn
  End Function

#End Region 'Beckhoff

#Region "Bilder"


  ''' <summary>
  ''' ID 0 means a new picture and goes straight to INSERT. A non-zero ID is tried as an UPDATE
  ''' first and inserted with that same ID if no row matched. It returns 1 on success and 0 after a
  ''' logged exception.
  ''' </summary>
  Public Overrides Function schreibeBild(Bild As clsBilder) As Integer
    Dim myCMD As SqlClient.SqlCommand = New SqlClient.SqlCommand
    Try
      myCMD.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

      'check if ID is filled. if it is filled update if not filled do update or insert!
      If Bild.ID = 0 Then
        'neue ID erforderlich

        myCMD.CommandText = "INSERT INTO TBilder (pfad,orgname,binary) VALUES (@pfad,@orgname,@binary)"

      Else
        'ID vorhanden
        myCMD.CommandText = "UPDATE TBilder SET pfad=@pfad, orgname=@orgname, binary=@binary where ID=@ID"
      End If
      myCMD.Parameters.Clear()
      myCMD.Parameters.AddWithValue("@pfad", Bild.pfad)
      myCMD.Parameters.AddWithValue("@Orgname", Bild.Orgname)
      myCMD.Parameters.AddWithValue("@Binary", Bild.Binary)
      ' @ID is added only for the non-zero case, because the plain INSERT text has no @ID
      ' placeholder.
      If Bild.ID <> 0 Then
        myCMD.Parameters.AddWithValue("@ID", Bild.ID)
      End If


      ' Example: ID 7 with no row 7 in TBilder makes the UPDATE return 0, so the INSERT runs with
      ' ID 7 included in its column list.
      If Bild.ID <> 0 Then
        If myCMD.ExecuteNonQuery() = 0 Then
          myCMD.CommandText = "INSERT INTO TBilder (pfad,orgname,binary,ID) VALUES (@pfad,@orgname,@binary,@ID)"
          myCMD.ExecuteNonQuery()
        End If
      Else
        ' The ID of a newly inserted row is not read back, so Bild.ID stays 0 after this call.
        myCMD.ExecuteNonQuery()
      End If

      Return 1
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSQLObjects(myCMD.Connection, myCMD, Nothing)
    End Try
    Return 0
  End Function

#End Region 'Bilder
End Class
