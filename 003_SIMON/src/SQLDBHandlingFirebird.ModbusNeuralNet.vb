' Loads Modbus master, Modbus slave and neural-network configuration rows from the Firebird
' configuration database into observable collections of configuration objects. Each reader gets a
' connection of the config type from GetNewFBConnection, walks an FbDataReader, copies only the
' non-null columns onto a new object, and hands command, reader and connection to ReleaseFBObjects
' in Finally. Masters are built in two levels: for each master row, a second command fetches that
' master's read addresses and then its write addresses by sname. Slaves call
' readConfigModBustSlaveDKAddr once per row, and that method swaps ConfigDefault data formats for
' the slave's own. On an exception the error goes to LogError; the master and neural-net readers
' then return the rows gathered so far, while the slave readers return Nothing.
Imports System.Collections.ObjectModel
Imports FirebirdSql.Data.FirebirdClient
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

#Region "ModbusMaster"

    ''' <summary>
    ''' With _onlyActive set, only rows with active=1 are loaded. A master is added only after both
    ''' of its address lists are read. So if an exception occurs partway through, the returned
    ''' collection holds the masters finished before it, and the master being built is dropped.
    ''' </summary>
    Public Overrides Function readConfigModBusMaster(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigNModBusMaster)
        Dim retCol As New ObservableCollection(Of clsConfigNModBusMaster)
        ' comm's reader stays open for the whole outer loop, so the per-master address queries run
        ' through a separate command, commRead, which is reused for every master and for both
        ' address tables.
        Dim comm As New FbCommand
        Dim commRead As New FbCommand
        Dim myReader As FbDataReader = Nothing
        Dim myReaderAddr As FbDataReader = Nothing

        Try
            If _onlyActive Then
                comm.CommandText = "SELECT * FROM TConfigNModBusMaster where active=1"
            Else
                comm.CommandText = "SELECT * FROM TConfigNModBusMaster"
            End If
            comm.Parameters.Clear()
            comm.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)

            myReader = comm.ExecuteReader
            While myReader.Read
                'zuerst das Hauptobjekt füllen
                Dim newObj As New clsConfigNModBusMaster
                If Not IsDBNull(myReader("sname")) Then
                    newObj.SName = myReader("sname").ToString
                End If
                If Not IsDBNull(myReader("bez")) Then
                    newObj.Bez = myReader("bez").ToString
                End If
                If Not IsDBNull(myReader("ip")) Then
                    newObj.IPadresse = myReader("ip").ToString
                End If
                If Not IsDBNull(myReader("port")) Then
                    ' Port, Aktiv, Interval, SlaveId and the two data-format fields get the raw
                    ' column object and rely on Visual Basic's implicit conversion to the property
                    ' type. The address fields below that use Convert.ToInt32 convert explicitly
                    ' instead.
                    newObj.Port = myReader("port")
                End If
                If Not IsDBNull(myReader("active")) Then
                    newObj.Aktiv = myReader("active")
                End If
                If Not IsDBNull(myReader("interval")) Then
                    newObj.Interval = myReader("interval")
                End If
                If Not IsDBNull(myReader("defslaveid")) Then
                    newObj.SlaveId = myReader("defslaveID")
                End If
                If Not IsDBNull(myReader("defregdataformat")) Then
                    newObj.RegDataFormat = myReader("defregdataformat")
                End If
                If Not IsDBNull(myReader("defcrossregdataformat")) Then
                    newObj.CrossRegDataFormat = myReader("defcrossregdataformat")
                End If
                'jetzt die readAddrs
                commRead.CommandText = "SELECT * FROM TConfigNModBusMasterReadAddr WHERE refsname = @sname ORDER BY SLAVEID"
                ' commRead is reused for every query, so its old @sname parameter must be removed
                ' first; otherwise AddWithValue would add a second parameter with the same name.
                commRead.Parameters.Clear()
                commRead.Parameters.AddWithValue("@sname", newObj.SName)
                ' The first master opens the connection for the address reads; every later
                ' master and the write query below run on that same connection.
                If commRead.Connection Is Nothing Then commRead.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
                ' Sorting by SLAVEID keeps ReadAddrs grouped by slave in the order the rows are
                ' added.
                myReaderAddr = commRead.ExecuteReader()
                While myReaderAddr.Read
                    Dim addrItem As New clsConfigNModBusReadAddr()
                    If Not IsDBNull(myReaderAddr("refsname")) Then
                        addrItem.RefSName = myReaderAddr("refsname").ToString
                    End If
                    If Not IsDBNull(myReaderAddr("dk")) Then
                        addrItem.DKNames = myReaderAddr("dk").ToString
                    End If
                    If Not IsDBNull(myReaderAddr("functype")) Then
                        addrItem.FuncType = myReaderAddr("functype")
                    End If
                    If Not IsDBNull(myReaderAddr("slaveid")) Then
                        addrItem.SlaveId = myReaderAddr("slaveID")
                    End If
                    If Not IsDBNull(myReaderAddr("regdataformat")) Then
                        addrItem.RegDataFormat = myReaderAddr("regdataformat")
                    End If
                    If Not IsDBNull(myReaderAddr("crossregdataformat")) Then
                        addrItem.CrossRegDataFormat = myReaderAddr("crossregdataformat")
                    End If
                    If Not IsDBNull(myReaderAddr("datatype")) Then
                        addrItem.DataType = myReaderAddr("datatype")
                    End If
                    If Not IsDBNull(myReaderAddr("startaddr")) Then
                        addrItem.StartAddress = Convert.ToInt32(myReaderAddr("startaddr"))
                    End If
                    If Not IsDBNull(myReaderAddr("points")) Then
                        addrItem.NumberOfPoints = Convert.ToInt32(myReaderAddr("points"))
                    End If
                    If Not IsDBNull(myReaderAddr("cyclesinterval")) Then
                        addrItem.Cyclesinterval = Convert.ToInt32(myReaderAddr("cyclesinterval"))
                    End If
                    If Not IsDBNull(myReaderAddr("teiler")) Then
                        addrItem.Teiler = Convert.ToInt32(myReaderAddr("teiler"))
                    End If
                    newObj.ReadAddrs.Add(addrItem)
                End While
                ' The reader must be closed before commRead runs the write-address query on the
                ' same command. It is set to Nothing so that, when nothing has failed, the Finally
                ' block receives no reader for commRead.
                myReaderAddr.Close()
                myReaderAddr = Nothing

                'jetzt die WriteAddrs
                commRead.CommandText = "SELECT * FROM TConfigNModBusMasterWriteAddr WHERE refsname = @sname ORDER BY SLAVEID"
                commRead.Parameters.Clear()
                commRead.Parameters.AddWithValue("@sname", newObj.SName)
                ' Write addresses use the same columns as read addresses and go into WriteAddrs.
                ' Their data formats are stored as read; no ConfigDefault fallback to the master
                ' is applied here, unlike the slave DK addresses.
                myReaderAddr = commRead.ExecuteReader()
                While myReaderAddr.Read
                    Dim addrItem As New clsConfigNModBusWriteAddr()
                    If Not IsDBNull(myReaderAddr("refsname")) Then
                        addrItem.RefSName = myReaderAddr("refsname").ToString
                    End If
                    If Not IsDBNull(myReaderAddr("dk")) Then
                        addrItem.DKNames = myReaderAddr("dk").ToString
                    End If
                    If Not IsDBNull(myReaderAddr("functype")) Then
                        addrItem.FuncType = myReaderAddr("functype")
                    End If
                    If Not IsDBNull(myReaderAddr("slaveid")) Then
                        addrItem.SlaveId = myReaderAddr("slaveID")
                    End If
                    If Not IsDBNull(myReaderAddr("regdataformat")) Then
                        addrItem.RegDataFormat = myReaderAddr("regdataformat")
                    End If
                    If Not IsDBNull(myReaderAddr("crossregdataformat")) Then
                        addrItem.CrossRegDataFormat = myReaderAddr("crossregdataformat")
                    End If
                    If Not IsDBNull(myReaderAddr("datatype")) Then
                        addrItem.DataType = myReaderAddr("datatype")
                    End If
                    If Not IsDBNull(myReaderAddr("startaddr")) Then
                        addrItem.StartAddress = Convert.ToInt32(myReaderAddr("startaddr"))
                    End If
                    If Not IsDBNull(myReaderAddr("points")) Then
                        addrItem.NumberOfPoints = Convert.ToInt32(myReaderAddr("points"))
                    End If
                    If Not IsDBNull(myReaderAddr("cyclesinterval")) Then
                        addrItem.Cyclesinterval = Convert.ToInt32(myReaderAddr("cyclesinterval"))
                    End If
                    If Not IsDBNull(myReaderAddr("teiler")) Then
                        addrItem.Teiler = Convert.ToInt32(myReaderAddr("teiler"))
                    End If
                    newObj.WriteAddrs.Add(addrItem)
                End While
                myReaderAddr.Close()
                myReaderAddr = Nothing

                ' This is reached only when both address readers have finished without error for
                ' this master.
                retCol.Add(newObj)
            End While
        Catch ex As Exception
            LogError(ex)
        Finally
            ' Both commands are released, whether the method succeeded or not. If the master query
            ' returned no rows, commRead never got a connection, and ReleaseFBObjects is called
            ' with Nothing for both connection and reader.
            Me.ReleaseFBObjects(comm.Connection, comm, myReader)
            Me.ReleaseFBObjects(commRead.Connection, commRead, myReaderAddr)
        End Try

        Return retCol
    End Function

    ''' <summary>
    ''' Slaves come back in id order, each with its DK address list filled by a separate call that
    ''' opens its own connection while this reader is still open. Unlike the master reader, an
    ''' exception here returns Nothing instead of a partial list, so callers must handle Nothing.
    ''' The Finally block still runs after either Return.
    ''' </summary>
    Public Overrides Function readConfigModBusSlave() As ObservableCollection(Of clsConfigNModbusSlave)
        Dim myReader As FbDataReader = Nothing
        Dim myCol As New ObservableCollection(Of clsConfigNModbusSlave)
        Dim comm As New FbCommand

        Try
            comm.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            comm.CommandText = "SELECT * FROM TConfigNModBusSlave ORDER BY id"
            myReader = comm.ExecuteReader
            While myReader.Read()
                Dim newObj As New clsConfigNModbusSlave
                If Not IsDBNull(myReader("sname")) Then
                    newObj.SName = myReader("sname").ToString
                End If
                If Not IsDBNull(myReader("bez")) Then
                    newObj.Bez = myReader("bez").ToString
                End If
                If Not IsDBNull(myReader("port")) Then
                    newObj.Port = myReader("port")
                End If
                If Not IsDBNull(myReader("active")) Then
                    newObj.Aktiv = myReader("active")
                End If
                If Not IsDBNull(myReader("unitids")) Then
                    newObj.UnitIDs = myReader("unitids").ToString
                End If
                ' The slave's default formats must be set before the DK addresses are read.
                ' readConfigModBustSlaveDKAddr copies them into every address whose own format is
                ' ConfigDefault.
                If Not IsDBNull(myReader("defregdataformat")) Then
                    newObj.RegDataFormat = myReader("defregdataformat")
                End If
                If Not IsDBNull(myReader("defcrossregdataformat")) Then
                    newObj.CrossRegDataFormat = myReader("defcrossregdataformat")
                End If
                'DKAddrs einlesen
                newObj.DKAddrs = Me.readConfigModBustSlaveDKAddr(newObj)
                ' If the DK address read fails, it returns Nothing. DKAddrs is then Nothing, but
                ' the slave is still added and the loop continues.
                myCol.Add(newObj)
            End While

            Return myCol
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        Finally
            Me.ReleaseFBObjects(comm.Connection, comm, myReader)
        End Try

    End Function

    ''' <summary>
    ''' refObj must already carry SName, used to select the rows, and its RegDataFormat and
    ''' CrossRegDataFormat, used as fallbacks. The method returns an empty collection when no rows
    ''' match and Nothing when an exception is logged.
    ''' </summary>
    Public Overrides Function readConfigModBustSlaveDKAddr(refObj As clsConfigNModbusSlave) As ObservableCollection(Of clsConfigNModbusDKAddr)
        Dim myReader As FbDataReader = Nothing
        Dim comm As New FbCommand
        Dim newObj As clsConfigNModbusDKAddr
        Dim myCol As New ObservableCollection(Of clsConfigNModbusDKAddr)

        Try
            comm.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            comm.CommandText = "SELECT * FROM TConfigNModBusSlaveDKAddr WHERE refsname = @sname"
            comm.Parameters.AddWithValue("@sname", refObj.SName)
            myReader = comm.ExecuteReader
            While myReader.Read()
                newObj = New clsConfigNModbusDKAddr
                If Not IsDBNull(myReader("refsname")) Then
                    newObj.RefSName = myReader("refsname").ToString
                End If
                If Not IsDBNull(myReader("dk")) Then
                    newObj.DKName = myReader("dk").ToString
                End If
                If Not IsDBNull(myReader("functype")) Then
                    newObj.FuncType = myReader("functype")
                End If
                If Not IsDBNull(myReader("unitid")) Then
                    newObj.UnitID = myReader("unitid")
                End If
                If Not IsDBNull(myReader("regdataformat")) Then
                    newObj.RegDataFormat = myReader("regdataformat")
                End If
                ' The check comes after the column read, so it also covers a null column whenever
                ' the property's starting value equals ConfigDefault. For example, a slave with
                ' RegDataFormat X and a row whose regdataformat is ConfigDefault gives an entry
                ' with RegDataFormat X.
                If newObj.RegDataFormat = ModbusDataFormat.ConfigDefault Then
                    newObj.RegDataFormat = refObj.RegDataFormat
                End If
                If Not IsDBNull(myReader("crossregdataformat")) Then
                    newObj.CrossRegDataFormat = myReader("crossregdataformat")
                End If
                ' The cross-register format gets the same fallback, separately, so an entry can
                ' inherit one format from the slave and keep its own value for the other.
                If newObj.CrossRegDataFormat = ModbusDataFormat.ConfigDefault Then
                    newObj.CrossRegDataFormat = refObj.CrossRegDataFormat
                End If
                If Not IsDBNull(myReader("datatype")) Then
                    newObj.DataType = myReader("datatype")
                End If
                If Not IsDBNull(myReader("startaddr")) Then
                    newObj.StartAddress = Convert.ToInt32(myReader("startaddr"))
                End If
                If Not IsDBNull(myReader("points")) Then
                    newObj.NumberOfPoints = Convert.ToInt32(myReader("points"))
                End If
                myCol.Add(newObj)
            End While

            Return myCol
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        Finally
            Me.ReleaseFBObjects(comm.Connection, comm, myReader)
        End Try

    End Function


#End Region

    ''' <summary>
    ''' Network definitions are read in id order. As with the master reader, an exception is logged
    ''' and the rows loaded before it are still returned.
    ''' </summary>
    Public Overrides Function LoadNeuralNetConfig() As ObservableCollection(Of clsConfigNeuralNet)
        Dim confList As ObservableCollection(Of clsConfigNeuralNet) = New ObservableCollection(Of clsConfigNeuralNet)
        Dim comm As New FbCommand
        Dim myReader As FbDataReader = Nothing

        Try
            comm.Connection = Me.GetNewFBConnection(DBConnectionType.ConfigConnection)
            comm.CommandText = "SELECT * FROM TNeuralNetworkBase ORDER BY id"
            comm.Parameters.Clear()
            myReader = comm.ExecuteReader
            While myReader.Read()
                Dim newObj = New clsConfigNeuralNet()
                ' ID is the only column read without a DBNull check. Convert.ToInt32 cannot
                ' convert DBNull, so a row with a null ID raises an exception that ends the load.
                newObj.ID = Convert.ToInt32(myReader("ID"))
                If Not IsDBNull(myReader("sname")) Then
                    newObj.sname = myReader("sname").ToString
                End If
                If Not IsDBNull(myReader("bez")) Then
                    newObj.bez = myReader("bez").ToString
                End If
                If Not IsDBNull(myReader("inputdk")) Then
                    newObj.InputDK = myReader("inputdk").ToString
                End If
                If Not IsDBNull(myReader("inputneurons")) Then
                    ' InputNeurons and NeuronTypes, like the weights and standardization columns
                    ' below, are stored as text exactly as held in the database; nothing here
                    ' parses them.
                    newObj.InputNeurons = myReader("inputneurons").ToString
                End If
                If Not IsDBNull(myReader("neurontypes")) Then
                    newObj.NeuronTypes = myReader("neurontypes").ToString
                End If
                If Not IsDBNull(myReader("hiddencount")) Then
                    newObj.HiddenNeuronsCount = Convert.ToInt32(myReader("hiddencount"))
                End If
                If Not IsDBNull(myReader("learningrate")) Then
                    newObj.LearningRate = Convert.ToDouble(myReader("learningrate"))
                End If
                If Not IsDBNull(myReader("momentum")) Then
                    newObj.Momentum = Convert.ToDouble(myReader("momentum"))
                End If
                If Not IsDBNull(myReader("epochs")) Then
                    newObj.Epochs = Convert.ToInt32(myReader("epochs"))
                End If
                If Not IsDBNull(myReader("weights")) Then
                    newObj.WeightsAndBiases = myReader("weights").ToString
                End If
                If Not IsDBNull(myReader("stdmeans")) Then
                    newObj.StandardMeans = myReader("stdmeans").ToString
                End If
                If Not IsDBNull(myReader("stddev")) Then
                    newObj.StandardDev = myReader("stddev").ToString
                End If
                If Not IsDBNull(myReader("stddistinct")) Then
                    newObj.StandardDistinctValues = myReader("stddistinct").ToString
                End If
                If Not IsDBNull(myReader("standardize")) Then
                    ' Convert.ToBoolean turns a numeric column value into True for any non-zero
                    ' value and False for zero: 1 gives True, 0 gives False.
                    newObj.Standardize = Convert.ToBoolean(myReader("standardize"))
                End If
                If Not IsDBNull(myReader("isactive")) Then
                    ' IsActive is kept as an integer, not converted to Boolean as Standardize is.
                    newObj.IsActive = Convert.ToInt32(myReader("isactive"))
                End If
                If Not IsDBNull(myReader("trainrowpercent")) Then
                    newObj.TrainRowPercent = Convert.ToDouble(myReader("trainrowpercent"))
                End If
                If Not IsDBNull(myReader("traininterval")) Then
                    ' DirectCast only unboxes and does not convert. The column value must
                    ' therefore already be boxed as the enum's underlying Integer type; a value of
                    ' another numeric type raises an exception and ends the load, which the
                    ' neighbouring Convert calls would accept.
                    newObj.TrainInterval = DirectCast(myReader("traininterval"), DateInterval)
                End If
                If Not IsDBNull(myReader("trainintervalamount")) Then
                    newObj.TrainIntervalAmount = Convert.ToInt32(myReader("trainintervalamount"))
                End If
                If Not IsDBNull(myReader("trainlastdate")) Then
                    ' If trainlastdate is null, TrainLastDate keeps whatever value the new object
                    ' started with.
                    newObj.TrainLastDate = Convert.ToDateTime(myReader("trainlastdate"))
                End If
                confList.Add(newObj)
            End While


        Catch ex As Exception
            LogError(ex)
        Finally
            Me.ReleaseFBObjects(comm.Connection, comm, myReader)
        End Try

        ' On success this holds one object per row. After a logged exception it holds the rows
        ' completed before the failure, and it is never Nothing.
        Return confList
    End Function


End Class
