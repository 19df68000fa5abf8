' Loads Modbus slave, neural network and OPC client configuration from SQL Server tables into
' ObservableCollection objects, and writes neural network settings and training results back. Each
' method requests a connection from GetNewSqlConnection(DBConnectionType.ConfigConnection), runs
' one query, copies each non-NULL column onto a new config object, and passes connection, command
' and reader to ReleaseSQLObjects in Finally. Parent readers call child readers per row: slaves
' fill their DK address lists and OPC clients their item lists, and each child call requests its
' own connection while the parent reader is still open. Errors go to LogError; most readers then
' return Nothing, LoadNeuralNetConfig returns what it gathered, and writers return 0 instead of 1.
Imports System.Collections.ObjectModel
Imports PelnoVia
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports Simon_MobileAppWebsocketVBHandler.ProcedureAuth

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase
    ''' <summary>
    ''' Builds one clsConfigNModbusSlave per TConfigNModBusSlave row and attaches its DK address
    ''' list by calling readConfigModBustSlaveDKAddr with the half-filled slave.
    ''' </summary>
    Public Overrides Function readConfigModBusSlave() As ObservableCollection(Of clsConfigNModbusSlave)
        Dim rdr As SqlDataReader = Nothing

        Dim returnConfigNModbusSlave As New ObservableCollection(Of clsConfigNModbusSlave)
        Dim cmd As New SqlCommand

        Try
            'access config collection
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            ' ORDER BY id keeps the returned collection in the same order on every load.
            cmd.CommandText = "SELECT * FROM TConfigNModBusSlave ORDER BY id"
            rdr = cmd.ExecuteReader

            While rdr.Read
                Dim tmpTNMBSlave As New clsConfigNModbusSlave

                ' Columns that are NULL are skipped, so the property keeps the value the new
                ' object was created with.
                If Not IsDBNull(rdr("sname")) Then
                    tmpTNMBSlave.SName = rdr("sname").ToString
                End If
                If Not IsDBNull(rdr("bez")) Then
                    tmpTNMBSlave.Bez = rdr("bez").ToString
                End If
                If Not IsDBNull(rdr("port")) Then
                    tmpTNMBSlave.Port = CInt(rdr("port"))
                End If
                If Not IsDBNull(rdr("active")) Then
                    tmpTNMBSlave.Aktiv = CInt(rdr("active"))
                End If
                If Not IsDBNull(rdr("unitids")) Then
                    tmpTNMBSlave.UnitIDs = rdr("unitids").ToString
                End If
                ' These two default formats must be copied before the DK address read below,
                ' because each address row whose own format is 0 takes the slave's value.
                If Not IsDBNull(rdr("defregdataformat")) Then
                    tmpTNMBSlave.RegDataFormat = CInt(rdr("defregdataformat"))
                End If
                If Not IsDBNull(rdr("defcrossregdataformat")) Then
                    tmpTNMBSlave.CrossRegDataFormat = CInt(rdr("defcrossregdataformat"))
                End If
                'refill the list
                tmpTNMBSlave.DKAddrs = readConfigModBustSlaveDKAddr(tmpTNMBSlave)

                'add tmpTNMBSlave to list
                returnConfigNModbusSlave.Add(tmpTNMBSlave)
            End While

            ' A table with no rows gives an empty collection here, not Nothing.
            Return returnConfigNModbusSlave

        Catch ex As Exception
            LogError(ex, True, False)
            ' Any failure, including a bad cast of one column, drops every slave read so far;
            ' callers must handle Nothing separately from an empty collection.
            Return Nothing
        Finally
            ' Runs on success and on failure, so the connection, command and reader are always
            ' handed back even after an early Return.
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)
        End Try


    End Function
    ''' <summary>
    ''' Reads the TConfigNModBusSlaveDKAddr rows whose refsname equals refObj.SName and resolves
    ''' unset formats from refObj.
    ''' </summary>
    Public Overrides Function readConfigModBustSlaveDKAddr(refObj As clsConfigNModbusSlave) As ObservableCollection(Of clsConfigNModbusDKAddr)
        Dim rdr As SqlDataReader = Nothing

        Dim returnConfigNModbusSlaveDKAddr As New ObservableCollection(Of clsConfigNModbusDKAddr)
        Dim tmpTNMBSlaveDKAddr As clsConfigNModbusDKAddr
        Dim cmd As New SqlCommand

        Try
            'access config collection
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "SELECT * FROM TConfigNModBusSlaveDKAddr WHERE refsname = @sname"
            ' The name is sent as a parameter, so its text is never spliced into the SQL.
            cmd.Parameters.AddWithValue("@sname", refObj.SName)
            rdr = cmd.ExecuteReader
            ' The query has no ORDER BY, so address order is whatever SQL Server returns.
            While rdr.Read
                'create new TNModbusSlaveDKAddr and fill with values
                tmpTNMBSlaveDKAddr = New clsConfigNModbusDKAddr
                If Not IsDBNull(rdr("refsname")) Then
                    tmpTNMBSlaveDKAddr.RefSName = rdr("refsname").ToString
                End If
                If Not IsDBNull(rdr("dk")) Then
                    tmpTNMBSlaveDKAddr.DKName = rdr("dk").ToString
                End If
                If Not IsDBNull(rdr("functype")) Then
                    tmpTNMBSlaveDKAddr.FuncType = CInt(rdr("functype"))
                End If
                If Not IsDBNull(rdr("unitid")) Then
                    tmpTNMBSlaveDKAddr.UnitID = CInt(rdr("unitid"))
                End If
                If Not IsDBNull(rdr("regdataformat")) Then
                    tmpTNMBSlaveDKAddr.RegDataFormat = CInt(rdr("regdataformat"))
                End If
                ' Both a stored 0 and, when the new object starts at 0, a NULL column fall back to
                ' the parent; for example a row with regdataformat 0 under a slave whose
                ' defregdataformat is 3 ends up with 3.
                If tmpTNMBSlaveDKAddr.RegDataFormat = 0 Then
                    'set to reference object (Parent SLave) as this data type is not defined / set
                    tmpTNMBSlaveDKAddr.RegDataFormat = refObj.RegDataFormat
                End If
                If Not IsDBNull(rdr("crossregdataformat")) Then
                    tmpTNMBSlaveDKAddr.CrossRegDataFormat = CInt(rdr("crossregdataformat"))
                End If
                ' Same fallback for the cross-register format, taken from the parent's
                ' CrossRegDataFormat.
                If tmpTNMBSlaveDKAddr.CrossRegDataFormat = 0 Then
                    'set to reference object (Parent SLave) as this data type is not defined / set
                    tmpTNMBSlaveDKAddr.CrossRegDataFormat = refObj.CrossRegDataFormat
                End If
                If Not IsDBNull(rdr("datatype")) Then
                    tmpTNMBSlaveDKAddr.DataType = CInt(rdr("datatype"))
                End If
                If Not IsDBNull(rdr("startaddr")) Then
                    ' Convert.ToInt32 accepts any numeric column type and throws on values outside
                    ' the Int32 range, which ends the read.
                    tmpTNMBSlaveDKAddr.StartAddress = Convert.ToInt32(rdr("startaddr"))
                End If
                If Not IsDBNull(rdr("points")) Then
                    tmpTNMBSlaveDKAddr.NumberOfPoints = Convert.ToInt32(rdr("points"))
                End If

                'add tmpTNMBSlaveDKAddr to list
                returnConfigNModbusSlaveDKAddr.Add(tmpTNMBSlaveDKAddr)
            End While

            ' An unknown slave name yields an empty collection.
            Return returnConfigNModbusSlaveDKAddr

        Catch ex As Exception
            LogError(ex, True, False)
            ' On failure the caller stores Nothing as the slave's DKAddrs while the outer slave
            ' loop carries on.
            Return Nothing
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)
        End Try

    End Function
    ''' <summary>
    ''' Reads every TNeuralNetworkBase row in id order into clsConfigNeuralNet objects, including
    ''' the serialised weights and standardisation data as plain strings.
    ''' </summary>
    Public Overrides Function LoadNeuralNetConfig() As ObservableCollection(Of clsConfigNeuralNet)
        Dim tmpConfigNeuralNet As New ObservableCollection(Of clsConfigNeuralNet)

        Dim cmd As New SqlCommand
        Dim rdr As SqlDataReader = Nothing
        Try
            'access config collection
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "SELECT * FROM TNeuralNetworkBase ORDER BY id"
            cmd.Parameters.Clear()
            rdr = cmd.ExecuteReader

            While rdr.Read
                Dim tmpNeuralNet As New clsConfigNeuralNet
                ' ID is read without a NULL check; a NULL here throws and ends the load with the
                ' rows gathered so far.
                tmpNeuralNet.ID = Convert.ToInt32(rdr("ID"))

                If Not IsDBNull(rdr("sname")) Then
                    tmpNeuralNet.sname = rdr("sname").ToString
                End If
                If Not IsDBNull(rdr("bez")) Then
                    tmpNeuralNet.bez = rdr("bez").ToString
                End If
                If Not IsDBNull(rdr("inputdk")) Then
                    tmpNeuralNet.InputDK = rdr("inputdk").ToString
                End If
                If Not IsDBNull(rdr("inputneurons")) Then
                    tmpNeuralNet.InputNeurons = rdr("inputneurons").ToString
                End If
                If Not IsDBNull(rdr("neurontypes")) Then
                    tmpNeuralNet.NeuronTypes = rdr("neurontypes").ToString
                End If
                If Not IsDBNull(rdr("hiddencount")) Then
                    tmpNeuralNet.HiddenNeuronsCount = Convert.ToInt32(rdr("hiddencount"))
                End If
                If Not IsDBNull(rdr("learningrate")) Then
                    tmpNeuralNet.LearningRate = Convert.ToDouble(rdr("learningrate"))
                End If
                If Not IsDBNull(rdr("momentum")) Then
                    tmpNeuralNet.Momentum = Convert.ToDouble(rdr("momentum"))
                End If
                If Not IsDBNull(rdr("epochs")) Then
                    tmpNeuralNet.Epochs = Convert.ToInt32(rdr("epochs"))
                End If
                If Not IsDBNull(rdr("weights")) Then
                    tmpNeuralNet.WeightsAndBiases = rdr("weights").ToString
                End If
                If Not IsDBNull(rdr("stdmeans")) Then
                    tmpNeuralNet.StandardMeans = rdr("stdmeans").ToString
                End If
                If Not IsDBNull(rdr("stddev")) Then
                    tmpNeuralNet.StandardDev = rdr("stddev").ToString
                End If
                If Not IsDBNull(rdr("stddistinct")) Then
                    tmpNeuralNet.StandardDistinctValues = rdr("stddistinct").ToString
                End If
                If Not IsDBNull(rdr("standardize")) Then
                    ' A bit column arrives as Boolean; a numeric column becomes True for any
                    ' non-zero value.
                    tmpNeuralNet.Standardize = Convert.ToBoolean(rdr("standardize"))
                End If
                If Not IsDBNull(rdr("isactive")) Then
                    tmpNeuralNet.IsActive = Convert.ToInt32(rdr("isactive"))
                End If
                If Not IsDBNull(rdr("trainrowpercent")) Then
                    tmpNeuralNet.TrainRowPercent = Convert.ToDouble(rdr("trainrowpercent"))
                End If
                If Not IsDBNull(rdr("traininterval")) Then
                    ' DirectCast only unboxes, so the column must come back as a 32-bit integer,
                    ' the underlying type of DateInterval; any other stored type throws and stops
                    ' the load.
                    tmpNeuralNet.TrainInterval = DirectCast(rdr("traininterval"), DateInterval)
                End If

                If Not IsDBNull(rdr("trainintervalamount")) Then
                    tmpNeuralNet.TrainIntervalAmount = Convert.ToInt32(rdr("trainintervalamount"))
                End If

                If Not IsDBNull(rdr("trainlastdate")) Then
                    tmpNeuralNet.TrainLastDate = Convert.ToDateTime(rdr("trainlastdate"))
                End If

                'add tmpNeuralNet to list
                tmpConfigNeuralNet.Add(tmpNeuralNet)
            End While

        Catch ex As Exception
            ' Unlike the other readers, nothing returns Nothing here: the Return after Finally
            ' hands back the rows read before the error, possibly an empty collection.
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)
        End Try
        Return tmpConfigNeuralNet
    End Function

    ''' <summary>
    ''' Inserts the network when its ID is not positive and updates the row with that ID otherwise,
    ''' returning 1 on success and 0 after a logged error.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetwork(NeuralNet As clsConfigNeuralNet) As Integer
        Dim cmd As New SqlCommand
        Try
            'access config collection
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            ' An ID of 0 or below marks a network that has not been saved yet.
            If NeuralNet.ID <= 0 Then
                cmd.CommandText = "INSERT INTO TNeuralNetworkBase (sname, bez, inputdk, inputneurons, neurontypes, " &
                "hiddencount, learningrate, momentum, epochs, weights, stdmeans, stddev, stddistinct, standardize, " &
                "isactive, trainrowpercent, traininterval, trainintervalamount, trainlastdate) " & "OUTPUT Inserted.ID VALUES (@sname, @bez, @inputdk, @inputneurons, @neurontypes, " &
                "@hiddencount, @learningrate, @momentum, @epochs, @weights, @stdmeans, @stddev, @stddistinct, @standardize, " &
                "@isactive, @trainrowpercent, @traininterval, @trainintervalamount, @trainlastdate)"
            Else
                cmd.CommandText = "UPDATE TNeuralNetworkBase SET sname=@sname, bez=@bez, inputdk=@inputdk, " &
                 "inputneurons=@inputneurons, neurontypes=@neurontypes, hiddencount=@hiddencount, learningrate=@learningrate, momentum=@momentum, epochs=@epochs, " &
                 "weights=@weights, stdmeans=@stdmeans, stddev=@stddev, stddistinct=@stddistinct, standardize=@standardize, isactive=@isactive, " &
                "trainrowpercent=@trainrowpercent, traininterval=@traininterval, trainintervalamount=@trainintervalamount, trainlastdate=@trainlastdate where ID=@ID"
            End If
            ' One parameter set serves both statements; @ID is added in both cases but only the
            ' UPDATE text refers to it.
            cmd.Parameters.Clear()
            ' A property left as Nothing becomes a parameter without a value, which SQL Server
            ' rejects, so the save then returns 0.
            cmd.Parameters.AddWithValue("@sname", NeuralNet.sname)
            cmd.Parameters.AddWithValue("@bez", NeuralNet.bez)

            cmd.Parameters.AddWithValue("@inputdk", NeuralNet.InputDK)
            cmd.Parameters.AddWithValue("@inputneurons", NeuralNet.InputNeurons)
            cmd.Parameters.AddWithValue("@neurontypes", NeuralNet.NeuronTypes)
            cmd.Parameters.AddWithValue("@hiddencount", NeuralNet.HiddenNeuronsCount)
            cmd.Parameters.AddWithValue("@learningrate", NeuralNet.LearningRate)
            cmd.Parameters.AddWithValue("@momentum", NeuralNet.Momentum)
            cmd.Parameters.AddWithValue("@epochs", NeuralNet.Epochs)
            cmd.Parameters.AddWithValue("@weights", NeuralNet.WeightsAndBiases)
            cmd.Parameters.AddWithValue("@stdmeans", NeuralNet.StandardMeans)
            cmd.Parameters.AddWithValue("@stddev", NeuralNet.StandardDev)
            cmd.Parameters.AddWithValue("@stddistinct", NeuralNet.StandardDistinctValues)
            cmd.Parameters.AddWithValue("@standardize", NeuralNet.Standardize)
            cmd.Parameters.AddWithValue("@isactive", NeuralNet.IsActive)
            cmd.Parameters.AddWithValue("@trainrowpercent", NeuralNet.TrainRowPercent)
            cmd.Parameters.AddWithValue("@traininterval", NeuralNet.TrainInterval)
            cmd.Parameters.AddWithValue("@trainintervalamount", NeuralNet.TrainIntervalAmount)
            cmd.Parameters.AddWithValue("@trainlastdate", NeuralNet.TrainLastDate)
            cmd.Parameters.AddWithValue("@ID", NeuralNet.ID)

            ' For the INSERT, ExecuteScalar returns the OUTPUT Inserted.ID value, and writing it
            ' back makes the next save of the same object take the UPDATE branch.
            If NeuralNet.ID <= 0 Then
                'get id of this neural net and write it back to the collection item
                NeuralNet.ID = Convert.ToInt32(cmd.ExecuteScalar)
            Else
                cmd.ExecuteNonQuery()
            End If

            ' The row count of the UPDATE is not checked, so an ID that matches no row still
            ' returns 1.
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        ' Reached only after the Catch, since the Try block returns 1 on success.
        Return 0
    End Function
    ''' <summary>
    ''' Updates only trainlastdate, matching rows by sname rather than ID, so every row sharing that
    ''' name is changed.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetworkTrainTime(NeuralNet As clsConfigNeuralNet) As Integer
        Dim cmd As New SqlCommand
        Try
            'access config collection
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.CommandText = "UPDATE TNeuralNetworkBase SET trainlastdate=@trainlastdate where sname=@sname"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", NeuralNet.sname)
            cmd.Parameters.AddWithValue("@trainlastdate", NeuralNet.TrainLastDate)

            ' The affected row count is ignored; a name with no row still gives 1.
            cmd.ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Saves only the trained state (weights, means, deviations, distinct values), keyed by sname,
    ''' leaving all other settings of the row untouched.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetworkConfigData(NeuralNet As clsConfigNeuralNet) As Integer
        Dim cmd As New SqlCommand
        Try
            'access config collection
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            ' Because it matches by sname, a network must have a unique name for this to touch
            ' only its own row.
            cmd.CommandText = "UPDATE TNeuralNetworkBase SET weights=@weights, stdmeans=@stdmeans, stddev=@stddev, stddistinct=@stddistinct where sname=@sname"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", NeuralNet.sname)
            cmd.Parameters.AddWithValue("@weights", NeuralNet.WeightsAndBiases)
            cmd.Parameters.AddWithValue("@stdmeans", NeuralNet.StandardMeans)
            cmd.Parameters.AddWithValue("@stddev", NeuralNet.StandardDev)
            cmd.Parameters.AddWithValue("@stddistinct", NeuralNet.StandardDistinctValues)

            cmd.ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Builds one clsConfigOPCClient per TConfigOPCClient row and fills its read and write item
    ''' lists by the client's SName.
    ''' </summary>
    Public Overrides Function readConfigOPCClient() As ObservableCollection(Of clsConfigOPCClient)
        Dim rdr As SqlDataReader = Nothing

        Dim cfgOPCClient As New ObservableCollection(Of clsConfigOPCClient)
        Dim cmd As New SqlCommand

        Try
            ' Setting the text before the connection is harmless; nothing runs until
            ' ExecuteReader.
            cmd.CommandText = "SELECT * FROM TConfigOPCClient ORDER BY id"

            'access config collection
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.Parameters.Clear()
            rdr = cmd.ExecuteReader

            While rdr.Read
                'create new TOPCClient and fill with values
                Dim tmpOPCClnt As New clsConfigOPCClient
                If Not IsDBNull(rdr("sname")) Then
                    tmpOPCClnt.SName = rdr("sname").ToString
                End If
                If Not IsDBNull(rdr("bez")) Then
                    tmpOPCClnt.Bez = rdr("bez").ToString
                End If
                If Not IsDBNull(rdr("endpoint")) Then
                    tmpOPCClnt.EndPoint = rdr("endpoint").ToString
                End If
                If Not IsDBNull(rdr("interval")) Then
                    tmpOPCClnt.Interval = CInt(rdr("interval"))
                End If
                'refill the list of OPC Data Items
                tmpOPCClnt.ReadAddrs = readConfigOPCClientReadAdd(tmpOPCClnt.SName)
                ' Both child reads use SName as set above; a NULL sname column leaves the initial
                ' value, and that is what gets looked up.
                tmpOPCClnt.WriteAddrs = readConfigOPCClientWriteAdd(tmpOPCClnt.SName)

                'add tmpOPCClnt to list
                cfgOPCClient.Add(tmpOPCClnt)
            End While

            'return list
            Return cfgOPCClient

        Catch ex As Exception
            LogError(ex, True, False)
            ' As with the Modbus slaves, one failure discards the whole client list.
            Return Nothing
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)
        End Try
    End Function
    ''' <summary>
    ''' Reads the OPC read items for one client name and links each to its cached DK object.
    ''' </summary>
    Public Overrides Function readConfigOPCClientReadAdd(refsname As String) As ObservableCollection(Of clsConfigOPCClientItem)
        Dim rdr As SqlDataReader = Nothing

        Dim cfgOPCCltHReadAdd As New ObservableCollection(Of clsConfigOPCClientItem)
        Dim cmd As New SqlCommand

        Try
            cmd.CommandText = "SELECT * FROM TConfigOPCClientReadAdd WHERE refsname = @sname"

            'access config collection
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", refsname)
            rdr = cmd.ExecuteReader

            While rdr.Read
                Dim tmpOPCItem As New clsConfigOPCClientItem
                If Not IsDBNull(rdr("refsname")) Then
                    'should match the SName above
                    tmpOPCItem.RefSName = rdr("refsname").ToString()
                End If
                If Not IsDBNull(rdr("dk")) Then
                    tmpOPCItem.DKName = rdr("dk").ToString
                End If
                If Not IsDBNull(rdr("nodeid")) Then
                    tmpOPCItem.NodeID = rdr("nodeid").ToString
                End If
                If Not IsDBNull(rdr("teiler")) Then
                    tmpOPCItem.Teiler = CInt(rdr("teiler"))
                End If

                ' VB passes the DK property ByRef by copy-in/copy-out, so the setter receives
                ' whatever TryGetValue writes; for a name not in _newDataConfigCache that is the
                ' default value, leaving the item without a linked DK.
                _newDataConfigCache.TryGetValue(tmpOPCItem.DKName, tmpOPCItem.DK)

                'add tmpOPCItem to list
                cfgOPCCltHReadAdd.Add(tmpOPCItem)
            End While

            ' Items are returned in database order, as the query has no ORDER BY.
            Return cfgOPCCltHReadAdd

        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)
        End Try

    End Function
End Class
