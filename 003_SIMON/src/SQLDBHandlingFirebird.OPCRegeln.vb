' Saves neural network configuration rows to the Firebird config database, and loads OPC client
' configurations and rule definitions from it. Each method opens its own connection with
' GetNewFBConnection(ConfigConnection) and runs one parameterised statement. In Finally,
' ReleaseFBObjects always releases the connection, command and any reader. The loaders fill
' objects column by column and skip DBNull values, so those fields keep their defaults.
' readConfigOPCClient and LoadRegeln (with detail) run more queries for each row, on new
' connections, while their outer reader is still open.
Imports System.Collections.ObjectModel
Imports FirebirdSql.Data.FirebirdClient
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Inserts when NeuralNet.ID &lt;= 0 and otherwise updates the row with that ID. Returns 1 on
    ''' success, or 0 after LogError. An insert writes the new ID back into NeuralNet, so calling
    ''' again with the same object updates instead of inserting twice. Example: ID 0 → INSERT …
    ''' returning ID → the database returns 7 → NeuralNet.ID becomes 7.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetwork(NeuralNet As clsConfigNeuralNet) As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            'prüfen ob INSERT oder UPDATE
            If NeuralNet.ID <= 0 Then
                cmd.CommandText = "INSERT INTO TNeuralNetworkBase (sname, bez, inputdk, inputneurons, neurontypes, hiddencount, learningrate, momentum, epochs, weights, stdmeans, stddev, stddistinct, standardize, isactive, trainrowpercent, traininterval, trainintervalamount, trainlastdate) VALUES (@sname, @bez, @inputdk, @inputneurons, @neurontypes, @hiddencount, @learningrate, @momentum, @epochs, @weights, @stdmeans, @stddev, @stddistinct, @standardize, @isactive, @trainrowpercent, @traininterval, @trainintervalamount, @trainlastdate) returning ID"
            Else
                cmd.CommandText = "UPDATE TNeuralNetworkBase SET sname=@sname, bez=@bez, inputdk=@inputdk, inputneurons=@inputneurons, neurontypes=@neurontypes, hiddencount=@hiddencount, learningrate=@learningrate, momentum=@momentum, epochs=@epochs, weights=@weights, stdmeans=@stdmeans, stddev=@stddev, stddistinct=@stddistinct, standardize=@standardize, isactive=@isactive, trainrowpercent=@trainrowpercent, traininterval=@traininterval, trainintervalamount=@trainintervalamount, trainlastdate=@trainlastdate where ID=@ID"
            End If
            ' Both SQL texts share every parameter below. Only the UPDATE has @ID, so it is added
            ' later, in the update branch alone.
            cmd.Parameters.Clear()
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

            If NeuralNet.ID <= 0 Then
                ' ExecuteScalar returns the single value from "returning ID". Convert.ToInt32
                ' turns it into the Integer ID.
                NeuralNet.ID = Convert.ToInt32(cmd.ExecuteScalar())
            Else
                ' @ID is appended after the other parameters. The statement binds by name, so its
                ' position in the list does not matter.
                cmd.Parameters.AddWithValue("@ID", NeuralNet.ID)
                cmd.ExecuteNonQuery()
            End If
            ' Finally still runs after this Return, so the connection is released on success as
            ' well.
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' objekte aufräumen
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

        ' Reached only when an exception was caught and logged.
        Return 0
    End Function

    ''' <summary>
    ''' Updates only trainlastdate, matched by sname rather than ID. Every row with that sname is
    ''' changed. If no row matches, nothing changes and the method still returns 1, because the
    ''' affected row count is not checked.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetworkTrainTime(NeuralNet As clsConfigNeuralNet) As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            cmd.CommandText = "UPDATE TNeuralNetworkBase SET trainlastdate=@trainlastdate where sname=@sname"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", NeuralNet.sname)
            cmd.Parameters.AddWithValue("@trainlastdate", NeuralNet.TrainLastDate)

            cmd.ExecuteNonQuery()

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' objekte aufräumen
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Writes only the trained weights and the standardisation data (means, deviations, distinct
    ''' values), matched by sname. Training settings such as learning rate and epochs are left as
    ''' stored. Like the train-time update, it returns 1 even when no row matches.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetworkConfigData(NeuralNet As clsConfigNeuralNet) As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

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
            ' objekte aufräumen
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Loads every OPC client in id order and attaches its read and write address lists. On any
    ''' error it logs and returns Nothing rather than a partial list, so callers must check for
    ''' Nothing.
    ''' </summary>
    Public Overrides Function readConfigOPCClient() As ObservableCollection(Of clsConfigOPCClient)
        Dim res As New ObservableCollection(Of clsConfigOPCClient)
        Dim cmd As New FbCommand
        Dim dr As FbDataReader = Nothing

        Try
            ' SELECT * is read by column name below, so column order in the table does not matter,
            ' but the names must exist.
            cmd.CommandText = "SELECT * FROM TConfigOPCClient ORDER BY id"
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()

            dr = cmd.ExecuteReader
            Do While dr.Read()
                Dim chd As New clsConfigOPCClient
                'Daten aufbereiten
                If Not IsDBNull(dr("sname")) Then
                    chd.SName = dr("sname").ToString
                End If
                If Not IsDBNull(dr("bez")) Then
                    chd.Bez = dr("bez").ToString
                End If
                If Not IsDBNull(dr("endpoint")) Then
                    chd.EndPoint = dr("endpoint").ToString
                End If
                If Not IsDBNull(dr("interval")) Then
                    ' CInt throws if the value cannot be converted to Integer. That ends the whole
                    ' load with Nothing.
                    chd.Interval = CInt(dr("interval"))
                End If
                ' Both address loaders are keyed by chd.SName. If sname was DBNull, SName keeps
                ' whatever clsConfigOPCClient sets by default. For n clients this costs 1 + 2n
                ' queries. Each address loader returns Nothing on its own error, and that Nothing
                ' is stored here.
                chd.ReadAddrs = readConfigOPCClientReadAdd(chd.SName)
                chd.WriteAddrs = readConfigOPCClientWriteAdd(chd.SName)
                res.Add(chd)
            Loop

            Return res
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ' objekte aufräumen
            ReleaseFBObjects(cmd.Connection, cmd, dr)
        End Try
    End Function

    ''' <summary>
    ''' Loads the read addresses of one client (refsname = the client's sname). Returns an empty
    ''' collection when none match, and Nothing on error.
    ''' </summary>
    Public Overrides Function readConfigOPCClientReadAdd(refsname As String) As ObservableCollection(Of clsConfigOPCClientItem)
        Dim res As New ObservableCollection(Of clsConfigOPCClientItem)
        Dim cmd As New FbCommand
        Dim dr As FbDataReader = Nothing

        Try
            cmd.CommandText = "SELECT * FROM TConfigOPCClientReadAdd WHERE refsname = @sname"
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", refsname)

            dr = cmd.ExecuteReader
            Do While dr.Read()
                Dim chd As New clsConfigOPCClientItem

                If Not IsDBNull(dr("refsname")) Then
                    chd.RefSName = dr("refsname").ToString
                End If
                If Not IsDBNull(dr("dk")) Then
                    chd.DKName = dr("dk").ToString
                End If
                If Not IsDBNull(dr("nodeid")) Then
                    chd.NodeID = dr("nodeid").ToString
                End If
                If Not IsDBNull(dr("teiler")) Then
                    chd.Teiler = CInt(dr("teiler"))
                End If
                ' Resolves the DK name through _newDataConfigCache. chd.DK is a property passed
                ' ByRef, so VB writes the looked-up value back into it after the call. For DK to
                ' be filled, the cache must already hold the names before this loader runs.
                _newDataConfigCache.TryGetValue(chd.DKName, chd.DK)

                res.Add(chd)
            Loop

            Return res
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ' objekte aufräumen
            ReleaseFBObjects(cmd.Connection, cmd, dr)
        End Try
    End Function

    ''' <summary>
    ''' Same mapping as readConfigOPCClientReadAdd, but it reads TConfigOPCClientWriteAdd. Both
    ''' tables have the columns refsname, dk, nodeid and teiler.
    ''' </summary>
    Public Overrides Function readConfigOPCClientWriteAdd(refsname As String) As ObservableCollection(Of clsConfigOPCClientItem)
        Dim res As New ObservableCollection(Of clsConfigOPCClientItem)
        Dim cmd As New FbCommand
        Dim dr As FbDataReader = Nothing

        Try
            cmd.CommandText = "SELECT * FROM TConfigOPCClientWriteAdd WHERE refsname = @sname"
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", refsname)

            dr = cmd.ExecuteReader
            Do While dr.Read()
                Dim chd As New clsConfigOPCClientItem

                If Not IsDBNull(dr("refsname")) Then
                    chd.RefSName = dr("refsname").ToString
                End If
                If Not IsDBNull(dr("dk")) Then
                    chd.DKName = dr("dk").ToString
                End If
                If Not IsDBNull(dr("nodeid")) Then
                    chd.NodeID = dr("nodeid").ToString
                End If
                If Not IsDBNull(dr("teiler")) Then
                    chd.Teiler = CInt(dr("teiler"))
                End If
                ' Same cache lookup as for the read addresses, so write items get the same DK
                ' objects.
                _newDataConfigCache.TryGetValue(chd.DKName, chd.DK)

                res.Add(chd)
            Loop

            Return res
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ' objekte aufräumen
            ReleaseFBObjects(cmd.Connection, cmd, dr)
        End Try
    End Function

    ''' <summary>
    ''' Loads rule detail rows: all of them when refsName is empty, or only those of one rule.
    ''' Unlike the OPC loaders, an error returns the rows read so far instead of Nothing.
    ''' </summary>
    Public Overrides Function LoadRegelnDetail(Optional refsName As String = "") As ObservableCollection(Of clsRegelDetail)
        Dim result = New ObservableCollection(Of clsRegelDetail)
        Dim cmd As New FbCommand
        Dim dr As FbDataReader = Nothing

        Try
            cmd.Parameters.Clear()

            ' The default "" means "no filter". A rule whose name is the empty string therefore
            ' cannot be selected on its own.
            If refsName = "" Then
                cmd.CommandText = "SELECT * FROM TRegelDetail ORDER BY refsName"
            Else
                cmd.CommandText = "SELECT * FROM TRegelDetail WHERE refsName=@refsName ORDER BY refsName"
                cmd.Parameters.AddWithValue("@refsName", refsName)
            End If

            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            dr = cmd.ExecuteReader()

            While dr.Read()
                Dim row = New clsRegelDetail
                ' ID is read without a DBNull check and narrowed through Int32 before widening to
                ' Long. A null ID, or a value above Int32.MaxValue, throws and stops the load with
                ' the rows read so far.
                row.ID = CLng(Convert.ToInt32(dr("ID")))
                If Not IsDBNull(dr("refsName")) Then row.refsName = dr("refsName").ToString()
                If Not IsDBNull(dr("Operator")) Then row.COperator = dr("Operator").ToString()
                If Not IsDBNull(dr("refDataKonfig")) Then row.refDataKonfig = dr("refDataKonfig").ToString()
                ' DirectCast unboxes the column straight into RegelCTyp. This works only when the
                ' column's CLR type matches the enum's underlying type. Otherwise an
                ' InvalidCastException ends the load.
                If Not IsDBNull(dr("CTyp")) Then row.CTyp = DirectCast(dr("CTyp"), clsRegel.RegelCTyp)
                If Not IsDBNull(dr("CValue")) Then row.CValue = dr("CValue").ToString()
                result.Add(row)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, dr)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Loads rule result rows: all of them, or those of one rule. They are sorted by refsName, then
    ''' ErgTyp, then Pos, so each rule's results arrive grouped by type and in position order.
    ''' </summary>
    Public Overrides Function LoadRegelnErg(Optional refsName As String = "") As ObservableCollection(Of clsRegelErg)
        Dim result = New ObservableCollection(Of clsRegelErg)
        Dim cmd As New FbCommand
        Dim dr As FbDataReader = Nothing

        Try
            cmd.Parameters.Clear()

            If refsName = "" Then
                cmd.CommandText = "SELECT * FROM TRegelErg ORDER BY refsName, ErgTyp, Pos"
            Else
                cmd.CommandText = "SELECT * FROM TRegelErg WHERE refsName=@refsName ORDER BY refsName, ErgTyp, Pos"
                cmd.Parameters.AddWithValue("@refsName", refsName)
            End If

            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            dr = cmd.ExecuteReader()

            While dr.Read()
                Dim row = New clsRegelErg
                ' Here ID goes through Convert.ToInt64, so unlike the detail and rule loaders it
                ' accepts values above the Int32 range.
                row.ID = Convert.ToInt64(dr("ID"))
                If Not IsDBNull(dr("refsName")) Then row.refsName = dr("refsName").ToString()
                ' Convert.ToBoolean maps a numeric 0 to False and any other number to True.
                If Not IsDBNull(dr("ErgTyp")) Then row.ErgTyp = Convert.ToBoolean(dr("ErgTyp"))
                If Not IsDBNull(dr("ErgValue")) Then row.ErgValue = dr("ErgValue").ToString()
                If Not IsDBNull(dr("RegTyp")) Then row.RegTyp = DirectCast(dr("RegTyp"), clsRegel.RegelCTyp)
                If Not IsDBNull(dr("TargetDataKonfig")) Then row.TargetDataKonfig = dr("TargetDataKonfig").ToString()
                If Not IsDBNull(dr("Pos")) Then row.Pos = Convert.ToInt64(dr("Pos"))
                result.Add(row)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, dr)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Loads all rules ordered by sName. With WithDetail = True (the default), each rule also gets
    ''' its detail and result rows. Pass False to fetch only the TRegel rows in a single query.
    ''' </summary>
    Public Overrides Function LoadRegeln(Optional WithDetail As Boolean = True) As ObservableCollection(Of clsRegel)
        Dim result = New ObservableCollection(Of clsRegel)
        Dim cmd As New FbCommand
        Dim dr As FbDataReader = Nothing

        Try
            cmd.CommandText = "SELECT * FROM TRegel ORDER BY sName"
            cmd.Parameters.Clear()

            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            dr = cmd.ExecuteReader()

            While dr.Read()
                Dim row = New clsRegel
                ' Same Int32 narrowing as for the detail ID: values above Int32.MaxValue throw and
                ' end the load with the rules read so far.
                row.ID = CLng(Convert.ToInt32(dr("ID")))
                ' IstAktiv is stored as a number (Convert.ToInt64), not as a Boolean, unlike
                ' TriggerAlways below.
                If Not IsDBNull(dr("IstAktiv")) Then row.IstAktiv = Convert.ToInt64(dr("IstAktiv"))
                If Not IsDBNull(dr("sName")) Then row.sName = dr("sName").ToString()
                If Not IsDBNull(dr("BOperator")) Then row.BOperator = dr("BOperator").ToString()
                If Not IsDBNull(dr("TTargetDataKonfig")) Then row.TTargetDataKonfig = dr("TTargetDataKonfig").ToString()
                If Not IsDBNull(dr("TTyp")) Then row.TTyp = DirectCast(dr("TTyp"), clsRegel.RegelCTyp)
                If Not IsDBNull(dr("TValue")) Then row.TValue = dr("TValue").ToString()
                If Not IsDBNull(dr("FTargetDataKonfig")) Then row.FTargetDataKonfig = dr("FTargetDataKonfig").ToString()
                If Not IsDBNull(dr("FTyp")) Then row.FTyp = DirectCast(dr("FTyp"), clsRegel.RegelCTyp)
                If Not IsDBNull(dr("FValue")) Then row.FValue = dr("FValue").ToString()
                If Not IsDBNull(dr("TriggerAlways")) Then row.TriggerAlways = Convert.ToBoolean(dr("TriggerAlways"))
                If WithDetail Then
                    ' Two more queries run for each rule, each on its own connection while this
                    ' reader stays open. Their errors are logged inside them and give partial or
                    ' empty collections, so this loop keeps going.
                    row.RegelDetails = LoadRegelnDetail(row.sName)
                    row.RegelErg = LoadRegelnErg(row.sName)
                End If
                result.Add(row)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, dr)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Deletes one detail row by its ID. An ID that does not exist deletes nothing. Errors are only
    ''' logged, so the caller gets no signal of failure.
    ''' </summary>
    Public Overrides Sub LoescheRegelDetail(ID As Long)
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            cmd.CommandText = "DELETE FROM TREGELDETAIL WHERE ID=@ID"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' objekte aufräumen
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Sub
End Class
