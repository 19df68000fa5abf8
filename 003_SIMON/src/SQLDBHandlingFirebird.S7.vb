' Reads and writes controller configuration and screen schema records in the Firebird
' configuration database. Loading fills observable collections from TS7WriteConfigs, TS7ReadBase
' and TS7ReadConfigs; each read main config loads its own sub configs by controller name and DB
' number, and every item is linked to the parent passed in. Saving runs top-down from
' schreibeS7BySName: upsert the base row by sName, delete and rewrite the write configs, then
' delete and rewrite the read main configs, each of which writes its sub configs. Every method
' opens its own connection through GetNewFBConnection and hands it to ReleaseFBObjects in Finally.
' Exceptions are caught and passed to LogError, and the code after the Try returns 0 or the items
' built so far.
Imports System.Collections.ObjectModel
Imports PelnoVia


Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

#Region "TS7Config"

    ''' <summary>
    ''' Returns every write config stored for the controller named refsname, in reader order, each
    ''' with Parent set to the given base object. An empty or unknown name gives an empty
    ''' collection. If a row fails to convert, the exception is logged and the rows read before it
    ''' are still returned.
    ''' </summary>
    Public Overrides Function LoadS7WriteConfig(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7WriteConfig)

        Dim RueckgabeWert As New ObservableCollection(Of clsConfigS7WriteConfig)
        Dim myDBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim myReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing

        Try
            myDBCommand.CommandText = "SELECT * FROM TS7WriteConfigs where refsname=@refsname"
            myDBCommand.Parameters.AddWithValue("@refsname", refsname)
            myDBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myReader = myDBCommand.ExecuteReader()

            While myReader.Read
                Dim mySchema As New clsConfigS7WriteConfig
                mySchema.ID = CInt(myReader.Item("ID"))
                If Not IsDBNull(myReader.Item("REFSNAME")) Then
                    mySchema.refsName = myReader.Item("REFSNAME").ToString
                End If
                If Not IsDBNull(myReader.Item("REFDK")) Then
                    mySchema.refDKsName = myReader.Item("REFDK").ToString
                End If

                If Not IsDBNull(myReader.Item("DBNUMBER")) Then
                    ' Numeric columns are turned into text and then converted to Integer, so
                    ' non-numeric content throws and ends the loop at that row. A NULL column
                    ' leaves the property at whatever value a new object has.
                    mySchema.DBNumber = CType(myReader.Item("DBNUMBER").ToString, Integer)
                End If

                If Not IsDBNull(myReader.Item("MPOSITION")) Then
                    mySchema.Position = CType(myReader.Item("MPOSITION").ToString, Integer)
                End If

                If Not IsDBNull(myReader.Item("BITPOSITION")) Then
                    mySchema.BitPosition = CType(myReader.Item("BITPOSITION").ToString, Integer)
                End If

                If Not IsDBNull(myReader.Item("TYP")) Then
                    ' The column's text is converted to the S7Types enum, so a stored 3 becomes
                    ' the S7Types value 3.
                    mySchema.Typ = CType(myReader.Item("TYP").ToString, S7Types)
                End If

                If Not IsDBNull(myReader.Item("ISTAKTIV")) Then
                    mySchema.istAktiv = CType(myReader.Item("ISTAKTIV").ToString, Integer)
                End If

                ' The same parent reference is assigned to every row, which links each item back
                ' to its owning base configuration.
                mySchema.Parent = Parent

                RueckgabeWert.Add(mySchema)

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myDBCommand.Connection, myDBCommand, myReader)
        End Try

        Return RueckgabeWert
    End Function

    ''' <summary>
    ''' Loads the read main configs of one controller and, for each row, its sub configs. The result
    ''' is a two-level tree: main configs with Parent set to the base object, and sub configs with
    ''' Parent set to their main config.
    ''' </summary>
    Public Overrides Function LoadS7ReadBase(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7ReadMainConfig)

        Dim RueckgabeWert As New ObservableCollection(Of clsConfigS7ReadMainConfig)
        Dim myDBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim myReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing

        Try
            myDBCommand.CommandText = "SELECT * FROM TS7ReadBase where refsname=@refsname"
            myDBCommand.Parameters.AddWithValue("@refsname", refsname)
            myDBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myReader = myDBCommand.ExecuteReader()

            While myReader.Read
                Dim mySchema As New clsConfigS7ReadMainConfig
                mySchema.ID = CInt(myReader.Item("ID"))
                If Not IsDBNull(myReader.Item("REFSNAME")) Then
                    mySchema.refsName = myReader.Item("REFSNAME").ToString
                End If

                If Not IsDBNull(myReader.Item("DBNUMBER")) Then
                    mySchema.DBNumber = CType(myReader.Item("DBNUMBER").ToString, Integer)
                End If

                If Not IsDBNull(myReader.Item("BUFFERSIZE")) Then
                    mySchema.BufferSize = CType(myReader.Item("BUFFERSIZE").ToString, Integer)
                End If
                If Not IsDBNull(myReader.Item("ISTAKTIV")) Then
                    mySchema.istAktiv = CType(myReader.Item("ISTAKTIV").ToString, Integer)
                End If

                ' Runs while this reader is still open; LoadS7ReadConfig opens its own connection,
                ' so each main row costs one more query. The sub configs are chosen by refsName
                ' and DBNumber. If either column was NULL, the values of a new object are used as
                ' the key instead.
                mySchema.ReadSubConfigs = LoadS7ReadConfig(mySchema.refsName, mySchema.DBNumber, mySchema)

                mySchema.Parent = Parent

                RueckgabeWert.Add(mySchema)

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myDBCommand.Connection, myDBCommand, myReader)
        End Try

        Return RueckgabeWert
    End Function

    ''' <summary>
    ''' Returns the sub configs that belong to one read main config, matched on both controller name
    ''' and DB number. For example, refsname "A" with refdbnumber 10 returns only rows whose
    ''' refsname is "A" and whose refdbnumber is 10, each with Parent set to that main config.
    ''' </summary>
    Public Overrides Function LoadS7ReadConfig(refsname As String, refdbnumber As Integer, ByRef Parent As clsConfigS7ReadMainConfig) As ObservableCollection(Of clsConfigS7ReadSubConfig)

        Dim RueckgabeWert As New ObservableCollection(Of clsConfigS7ReadSubConfig)
        Dim myDBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim myReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing

        Try
            myDBCommand.CommandText = "SELECT * FROM TS7ReadConfigs where refsname=@refsname AND refdbnumber=@refdbnumber"
            myDBCommand.Parameters.AddWithValue("@refsname", refsname)
            myDBCommand.Parameters.AddWithValue("@refdbnumber", refdbnumber)
            myDBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myReader = myDBCommand.ExecuteReader()

            While myReader.Read
                Dim mySchema As New clsConfigS7ReadSubConfig
                mySchema.ID = CInt(myReader.Item("ID"))
                If Not IsDBNull(myReader.Item("REFSNAME")) Then
                    mySchema.refsName = myReader.Item("REFSNAME").ToString
                End If

                If Not IsDBNull(myReader.Item("REFDBNUMBER")) Then
                    mySchema.refDBNumber = CType(myReader.Item("REFDBNUMBER").ToString, Integer)
                End If

                If Not IsDBNull(myReader.Item("MPOSITION")) Then
                    mySchema.Position = CType(myReader.Item("MPOSITION").ToString, Integer)
                End If

                If Not IsDBNull(myReader.Item("BITPOSITION")) Then
                    mySchema.BitPosition = CType(myReader.Item("BITPOSITION").ToString, Integer)
                End If

                If Not IsDBNull(myReader.Item("TYP")) Then
                    mySchema.Typ = CType(myReader.Item("TYP").ToString, S7Types)
                End If


                If Not IsDBNull(myReader.Item("REFDK")) Then
                    mySchema.refDKsName = myReader.Item("REFDK").ToString
                End If


                If Not IsDBNull(myReader.Item("ISTAKTIV")) Then
                    mySchema.istAktiv = CType(myReader.Item("ISTAKTIV").ToString, Integer)
                End If


                mySchema.Parent = Parent


                RueckgabeWert.Add(mySchema)

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myDBCommand.Connection, myDBCommand, myReader)
        End Try

        Return RueckgabeWert
    End Function

    ''' <summary>
    ''' Saves a complete controller configuration and returns 1 only if the base row and all of the
    ''' child writes succeed. The child rows are replaced wholesale. The rows keyed by S7Main.sName
    ''' are deleted first, then the collections are written, so the configs being written should
    ''' carry the same refsName or the deleted rows will not come back.
    ''' </summary>
    Public Overrides Function schreibeS7BySName(S7Main As clsConfigS7Base) As Integer
        Dim myDBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            myDBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myDBCommand.CommandText = "UPDATE TS7Base SET ip=@ip,rack=@rack,slot=@slot,readinterval=@readinterval,istaktiv=@istaktiv where sName=@sName"

            myDBCommand.Parameters.Clear()
            myDBCommand.Parameters.AddWithValue("@ip", S7Main.IP)
            myDBCommand.Parameters.AddWithValue("@rack", S7Main.Rack)
            myDBCommand.Parameters.AddWithValue("@slot", S7Main.Slot)
            myDBCommand.Parameters.AddWithValue("@readinterval", S7Main.ReadInterval)
            myDBCommand.Parameters.AddWithValue("@istaktiv", S7Main.istAktiv)
            myDBCommand.Parameters.AddWithValue("@sName", S7Main.sName)


            ' Upsert by sName: if the UPDATE changes no rows, the controller is new and the same
            ' parameters feed the INSERT.
            If myDBCommand.ExecuteNonQuery = 0 Then
                myDBCommand.CommandText = "INSERT INTO TS7Base (sname, ip, rack, slot, readinterval, istaktiv) VALUES (@sname, @ip, @rack, @slot, @readinterval, @istaktiv)"
                myDBCommand.ExecuteNonQuery()
            End If

            ' After this delete, the UPDATE inside schreibeS7WriteConfig matches nothing for this
            ' controller, so each entry is inserted. A later entry with the same refsName and
            ' refDK updates the row that was just inserted.
            DoExecuteNonQuery("DELETE FROM TS7WriteConfigs where refsName=@refsName", DBConnectionType.ConfigConnection, New List(Of System.Data.Common.DbParameter) From {New FirebirdSql.Data.FirebirdClient.FbParameter("@refsName", S7Main.sName)})
            ' Returning here happens before the read tables are deleted, so a failure while
            ' writing the write configs leaves the stored read configuration as it was.
            If schreibeS7WriteConfig(S7Main.WriteConfigs) = 0 Then
                Return 0
            End If
            ' Both read tables are cleared before schreibeS7ReadBase runs, because it writes the
            ' sub configs of each main config as it goes.
            DoExecuteNonQuery("DELETE FROM TS7ReadBase where refsName=@refsName", DBConnectionType.ConfigConnection, New List(Of System.Data.Common.DbParameter) From {New FirebirdSql.Data.FirebirdClient.FbParameter("@refsName", S7Main.sName)})
            DoExecuteNonQuery("DELETE FROM TS7ReadConfigs where refsName=@refsName", DBConnectionType.ConfigConnection, New List(Of System.Data.Common.DbParameter) From {New FirebirdSql.Data.FirebirdClient.FbParameter("@refsName", S7Main.sName)})
            If schreibeS7ReadBase(S7Main.ReadConfigs) = 0 Then
                Return 0
            End If


            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myDBCommand.Connection, myDBCommand, Nothing)
        End Try

        ' Reached only after an exception, because every path through the Try that completes
        ' normally returns.
        Return 0
    End Function

    ''' <summary>
    ''' Upserts each write config on one shared command, keyed by refsName plus refDK. Returns 1
    ''' once the loop finishes, which includes an empty collection. An exception stops the loop and
    ''' returns 0, and the rows written before it stay in the table.
    ''' </summary>
    Public Overrides Function schreibeS7WriteConfig(WriteConfigs As ObservableCollection(Of clsConfigS7WriteConfig)) As Integer
        Dim myDBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            myDBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            Dim myUpdateCommandText = "UPDATE TS7WriteConfigs SET dbnumber=@dbnumber,mposition=@mposition,bitposition=@bitposition,typ=@typ,istaktiv=@istaktiv where refsName=@refsName and refDK=@refDK"
            Dim myInsertCommandText = "INSERT INTO TS7WriteConfigs (refsName,refDK,dbnumber,mposition,bitposition,typ,istaktiv) VALUES (@refsName,@refDK,@dbnumber,@mposition,@bitposition,@typ,@istaktiv)"

            For Each myConfig As clsConfigS7WriteConfig In WriteConfigs

                myDBCommand.CommandText = myUpdateCommandText
                ' The parameters are cleared on every pass so that values from the previous config
                ' never carry over. The INSERT below reuses this same parameter set.
                myDBCommand.Parameters.Clear()
                myDBCommand.Parameters.AddWithValue("@dbnumber", myConfig.DBNumber)
                myDBCommand.Parameters.AddWithValue("@mposition", myConfig.Position)
                myDBCommand.Parameters.AddWithValue("@bitposition", myConfig.BitPosition)
                myDBCommand.Parameters.AddWithValue("@typ", myConfig.Typ)
                myDBCommand.Parameters.AddWithValue("@istaktiv", myConfig.istAktiv)
                myDBCommand.Parameters.AddWithValue("@refsName", myConfig.refsName)
                myDBCommand.Parameters.AddWithValue("@refDK", myConfig.refDKsName)


                ' No matching row means this signal is not stored yet, so the INSERT runs with the
                ' identical parameter values.
                If myDBCommand.ExecuteNonQuery = 0 Then
                    myDBCommand.CommandText = myInsertCommandText
                    myDBCommand.ExecuteNonQuery()
                End If

            Next

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myDBCommand.Connection, myDBCommand, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Upserts each read main config and then its sub configs, returning 1 only when every main row
    ''' and every sub collection was written.
    ''' </summary>
    Public Overrides Function schreibeS7ReadBase(ReadBase As ObservableCollection(Of clsConfigS7ReadMainConfig)) As Integer
        Dim myDBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            myDBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' This UPDATE matches on refsName and dbnumber, so it touches only the main config row
            ' of that controller with the same dbnumber.
            Dim myUpdateCommandText = "UPDATE TS7ReadBase SET dbnumber=@dbnumber,buffersize=@buffersize,istaktiv=@istaktiv where refsName=@refsName and dbnumber=@dbnumber"
            Dim myInsertCommandText = "INSERT INTO TS7ReadBase (refsName,dbnumber,buffersize,istaktiv) VALUES (@refsName,@dbnumber,@buffersize,@istaktiv)"
            ' Remembers a failed sub write without stopping the loop, so the main configs after it
            ' are still saved.
            Dim subFailed As Boolean = False

            For Each myConfig As clsConfigS7ReadMainConfig In ReadBase

                myDBCommand.CommandText = myUpdateCommandText
                myDBCommand.Parameters.Clear()
                myDBCommand.Parameters.AddWithValue("@dbnumber", myConfig.DBNumber)
                myDBCommand.Parameters.AddWithValue("@buffersize", myConfig.BufferSize)
                myDBCommand.Parameters.AddWithValue("@istaktiv", myConfig.istAktiv)
                myDBCommand.Parameters.AddWithValue("@refsName", myConfig.refsName)

                ' The UPDATE is keyed on refsName and dbnumber, so a changed DB number finds no
                ' row and is inserted as a new main config.
                If myDBCommand.ExecuteNonQuery = 0 Then
                    myDBCommand.CommandText = myInsertCommandText
                    myDBCommand.ExecuteNonQuery()
                End If

                ' Sub configs are written on their own command, after their main config row
                ' exists. A failure is remembered and the loop goes on, so 0 is returned at the end.
                If schreibeS7ReadSub(myConfig.ReadSubConfigs) = 0 Then
                    subFailed = True
                End If

            Next

            ' Any failed sub collection makes the whole call report 0, even though every main row
            ' was written.
            If subFailed Then
                Return 0
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myDBCommand.Connection, myDBCommand, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Upserts read sub configs keyed by refsName, refdbnumber and refdk, so the same signal name
    ''' under two DB numbers is stored as two rows. Returns 1 after the loop, or 0 if an exception
    ''' stopped it part way.
    ''' </summary>
    Public Overrides Function schreibeS7ReadSub(ReadBase As ObservableCollection(Of clsConfigS7ReadSubConfig)) As Integer
        Dim myDBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Try
            myDBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            Dim myUpdateCommandText = "UPDATE TS7ReadConfigs SET mposition=@mposition,bitposition=@bitposition,typ=@typ,istaktiv=@istaktiv where refsName=@refsName and refdbnumber=@refdbnumber and refdk=@refdk"
            Dim myInsertCommandText = "INSERT INTO TS7ReadConfigs (refsName,refdbnumber,mposition,bitposition,typ,refdk,istaktiv) VALUES (@refsName,@refdbnumber,@mposition,@bitposition,@typ,@refdk,@istaktiv)"

            For Each myConfig As clsConfigS7ReadSubConfig In ReadBase

                myDBCommand.CommandText = myUpdateCommandText
                myDBCommand.Parameters.Clear()
                myDBCommand.Parameters.AddWithValue("@mposition", myConfig.Position)
                myDBCommand.Parameters.AddWithValue("@bitposition", myConfig.BitPosition)
                myDBCommand.Parameters.AddWithValue("@typ", myConfig.Typ)
                myDBCommand.Parameters.AddWithValue("@istaktiv", myConfig.istAktiv)
                myDBCommand.Parameters.AddWithValue("@refsName", myConfig.refsName)
                myDBCommand.Parameters.AddWithValue("@refdbnumber", myConfig.refDBNumber)
                myDBCommand.Parameters.AddWithValue("@refdk", myConfig.refDKsName)

                ' No row for this name, DB number and signal means a new sub config, which is
                ' inserted with the same parameter values.
                If myDBCommand.ExecuteNonQuery = 0 Then
                    myDBCommand.CommandText = myInsertCommandText
                    myDBCommand.ExecuteNonQuery()
                End If

            Next

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myDBCommand.Connection, myDBCommand, Nothing)
        End Try

        Return 0
    End Function

#End Region

#Region "TSchema"

    ''' <summary>
    ''' Loads the TSchema row with the given ID. A new clsSchema is always returned, so when no row
    ''' matches, or the query fails, the caller gets an object with default values rather than
    ''' Nothing.
    ''' </summary>
    Public Overrides Function GetSchemaInfo(menuRef As Long) As clsSchema
        Dim mySchema As New clsSchema
        Dim myDBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim myReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing

        Try
            myDBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            myDBCommand.CommandText = "SELECT * FROM TSchema WHERE ID=@ID"
            myDBCommand.Parameters.Clear()
            myDBCommand.Parameters.AddWithValue("@ID", menuRef)
            myReader = myDBCommand.ExecuteReader()
            ' If more than one row were returned, each would overwrite the same object, and the
            ' last row read would win.
            While myReader.Read
                mySchema.ID = CInt(myReader.Item("ID"))
                If Not IsDBNull(myReader.Item("Bez")) Then
                    mySchema.Bez = myReader.Item("Bez").ToString
                End If
                If Not IsDBNull(myReader.Item("refBild")) Then
                    mySchema.refBild = CLng(myReader.Item("refBild"))
                End If
                If Not IsDBNull(myReader.Item("timerInterval")) Then
                    mySchema.timerInterval = CInt(myReader.Item("timerInterval"))
                End If
                If Not IsDBNull(myReader.Item("Typ")) Then
                    mySchema.Typ = CLng(myReader.Item("Typ"))
                End If
                If Not IsDBNull(myReader.Item("vergangenheit")) Then
                    mySchema.vergangenheit = CLng(myReader.Item("vergangenheit"))
                End If
                If Not IsDBNull(myReader.Item("zukunft")) Then
                    mySchema.zukunft = CLng(myReader.Item("zukunft"))
                End If
                If Not IsDBNull(myReader.Item("backup")) Then
                    mySchema.backup = CLng(myReader.Item("backup"))
                End If
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myDBCommand.Connection, myDBCommand, myReader)
        End Try

        Return mySchema
    End Function

    ''' <summary>
    ''' Saves a schema and returns 1 on success. An ID of 0 means a new record, and the ID that the
    ''' database assigns is written back into Schema.ID so the caller can use it.
    ''' </summary>
    Public Overrides Function schreibeSchema(Schema As clsSchema) As Integer

        Dim myDBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand

        Try

            myDBCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' Only the UPDATE and the explicit-ID INSERT use @ID, so @ID is added further down
            ' only when the ID is nonzero.
            If Schema.ID = 0 Then
                myDBCommand.CommandText = "INSERT INTO TSchema (Bez,sName,bXAML,Typ,Vergangenheit,Zukunft,refBild,timerInterval,backup) VALUES (@Bez,@sName,@bXAML,@Typ,@Vergangenheit,@Zukunft,@refBild,@timerInterval,@backup) RETURNING id"
            Else
                myDBCommand.CommandText = "UPDATE TSchema SET Bez=@Bez,sName=@sName,bXAML=@bXAML,Typ=@Typ,Vergangenheit=@Vergangenheit,Zukunft=@Zukunft,refBild=@refBild,timerInterval=@timerInterval,backup=@backup where ID=@ID"
            End If

            myDBCommand.Parameters.Clear()
            myDBCommand.Parameters.AddWithValue("@Bez", Schema.Bez)
            myDBCommand.Parameters.AddWithValue("@sName", Schema.sName)
            myDBCommand.Parameters.AddWithValue("@bXAML", Schema.bXAML)
            myDBCommand.Parameters.AddWithValue("@Typ", Schema.Typ)
            myDBCommand.Parameters.AddWithValue("@vergangenheit", Schema.vergangenheit)
            myDBCommand.Parameters.AddWithValue("@zukunft", Schema.zukunft)
            myDBCommand.Parameters.AddWithValue("@refBild", Schema.refBild)
            myDBCommand.Parameters.AddWithValue("@timerInterval", Schema.timerInterval)
            myDBCommand.Parameters.AddWithValue("@backup", Schema.backup)

            If Schema.ID <> 0 Then
                myDBCommand.Parameters.AddWithValue("@ID", Schema.ID)
                ' A nonzero ID that matches no row is inserted under that same ID. For example,
                ' Schema.ID = 42 with no row 42 creates row 42, so the caller's ID stays valid.
                If myDBCommand.ExecuteNonQuery() = 0 Then
                    myDBCommand.CommandText = "INSERT INTO TSchema (Bez,sName,bXAML,Typ,Vergangenheit,Zukunft,refBild,timerInterval,backup,ID) VALUES (@Bez,@sName,@bXAML,@Typ,@Vergangenheit,@Zukunft,@refBild,@timerInterval,@backup,@ID) RETURNING id"
                    myDBCommand.ExecuteNonQuery()
                End If
            Else
                ' The INSERT ... RETURNING id yields the new key as a scalar. CLng converts it, so
                ' after the call Schema.ID is nonzero and the next save takes the UPDATE path.
                Schema.ID = CLng(myDBCommand.ExecuteScalar)
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myDBCommand.Connection, myDBCommand, Nothing)
        End Try

        ' Reached only after an exception. For a new schema, Schema.ID is still 0 at this point.
        Return 0
    End Function

#End Region

End Class
