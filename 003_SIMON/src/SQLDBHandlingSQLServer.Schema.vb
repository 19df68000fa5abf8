' Reads and writes configuration rows in SQL Server for S7 read settings (TS7ReadBase,
' TS7ReadConfigs) and for schemas (TSchema). Every method gets its own connection from
' GetNewSqlConnection with the config connection type. It builds one parameterized SqlCommand and
' hands connection, command and any reader to ReleaseSQLObjects in Finally. Most writes run an
' UPDATE first and, when it touches no row, reuse the same bound parameters for an INSERT. Errors
' don't propagate: they go to LogError, and the method returns its failure value or whatever it
' had filled so far. schreibeS7ReadBase calls schreibeS7ReadSub for each base, so a base's sub
' rows are written right after its base row.
Imports Microsoft
Imports Newtonsoft
Imports System
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports PelnoVia
Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Upserts each read base by refsName and dbnumber, then its sub configs. Returns 1 when all are written, or
    ''' 0 after a logged error. Rows written before the error stay, since no transaction spans the
    ''' loop. An empty collection writes nothing and returns 1.
    ''' </summary>
    Public Overrides Function schreibeS7ReadBase(ReadBase As ObservableCollection(Of clsConfigS7ReadMainConfig)) As Integer
        Dim cmd As SqlCommand = New SqlCommand()
        Try

            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)


            ' refsName and dbnumber together pick the row, and dbnumber is set to the value it was
            ' matched on, so only buffersize and istaktiv actually change.
            Dim updateString As String = "UPDATE TS7ReadBase SET dbnumber=@dbnumber,buffersize=@buffersize,istaktiv=@istaktiv where refsName=@refsName and dbnumber=@dbnumber"


            Dim insertString As String = "INSERT INTO TS7ReadBase (refsName,dbnumber,buffersize,istaktiv) VALUES (@refsName,@dbnumber,@buffersize,@istaktiv)"
            Dim subFailed As Boolean = False
            For Each Base As clsConfigS7ReadMainConfig In ReadBase


                cmd.CommandText = updateString
                ' Clearing on each pass drops the previous base's values; without it, AddWithValue
                ' would add the same four names again to the one reused command.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@dbnumber", Base.DBNumber)
                cmd.Parameters.AddWithValue("@buffersize", Base.BufferSize)
                cmd.Parameters.AddWithValue("@istaktiv", Base.istAktiv)
                cmd.Parameters.AddWithValue("@refsName", Base.refsName)

                'Doesn't exist, insert instead
                If cmd.ExecuteNonQuery() = 0 Then
                    cmd.CommandText = insertString
                    ' The INSERT reuses the four parameters bound for the UPDATE; SqlClient binds
                    ' by name, so their order in the statement does not matter.
                    cmd.ExecuteNonQuery()
                End If
                ' The sub configs are written on their own connection. That method logs its own
                ' errors and returns 0, so this loop goes on with the next base and 0 is returned at the end.
                If schreibeS7ReadSub(Base.ReadSubConfigs) = 0 Then subFailed = True
            Next Base
            ' Example: with three bases where the second one's sub write fails, all three base
            ' rows are written. The first and third sub sets are written, and so are the second's
            ' sub rows up to the failing one. The method then returns 0.
            If subFailed Then Return 0
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)

        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Upserts sub configs keyed by refsName, refdbnumber and refdk; the UPDATE changes mposition,
    ''' bitposition, typ and istaktiv. It returns 1 after every item is written, or 0 after a logged
    ''' error, with earlier rows kept. An empty collection runs no statement and returns 1. When
    ''' called from schreibeS7ReadBase, the caller's connection is still assigned and not yet
    ''' released, so two connections are held at once.
    ''' </summary>
    Public Overrides Function schreibeS7ReadSub(ReadBase As ObservableCollection(Of clsConfigS7ReadSubConfig)) As Integer
        Dim cmd As SqlCommand = New SqlCommand()
        Try

            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            Dim updateString As String = "UPDATE TS7ReadConfigs SET mposition=@mposition,bitposition=@bitposition,typ=@typ,istaktiv=@istaktiv where refsName=@refsName and refdbnumber=@refdbnumber and refdk=@refdk"


            Dim insertString As String = "INSERT INTO TS7ReadConfigs (refsName,refdbnumber,mposition,bitposition,typ,refdk,istaktiv) VALUES (@refsName,@refdbnumber,@mposition,@bitposition,@typ,@refdk,@istaktiv)"
            For Each Base As clsConfigS7ReadSubConfig In ReadBase


                cmd.CommandText = updateString
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@mposition", Base.Position)
                cmd.Parameters.AddWithValue("@bitposition", Base.BitPosition)
                cmd.Parameters.AddWithValue("@typ", Base.Typ)
                cmd.Parameters.AddWithValue("@istaktiv", Base.istAktiv)
                cmd.Parameters.AddWithValue("@refsName", Base.refsName)
                cmd.Parameters.AddWithValue("@refdbnumber", Base.refDBNumber)
                cmd.Parameters.AddWithValue("@refdk", Base.refDKsName)

                'Doesn't exist, insert instead
                If cmd.ExecuteNonQuery() = 0 Then
                    ' The parameters bound for the UPDATE carry over, so the new row gets exactly
                    ' the key and values that failed to match.
                    cmd.CommandText = insertString
                    cmd.ExecuteNonQuery()
                End If
            Next Base
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)

        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Loads one TSchema row by ID into a new clsSchema. If no row matches, the object keeps its
    ''' default values, so the return alone doesn't show whether the row exists. After an error, it
    ''' holds whatever was read before the failure. Unlike LoadSchemataBySchema, this method doesn't
    ''' read sName or bXAML.
    ''' </summary>
    Public Overrides Function GetSchemaInfo(menuRef As Long) As clsSchema

        Dim myClsSchema As New clsSchema


        Dim cmd As SqlCommand = New SqlCommand()
        Dim rdr As SqlDataReader = Nothing

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.CommandText = "SELECT * FROM TSchema WHERE ID=@ID"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", menuRef)
            rdr = cmd.ExecuteReader()

            ' If several rows should match, each one overwrites the fields and the last row wins;
            ' a NULL column keeps the previous or default value.
            Do While rdr.Read()
                ' ID goes through Convert.ToInt32, so a stored value above Int32.MaxValue throws,
                ' is logged, and leaves the object partly filled.
                myClsSchema.ID = Convert.ToInt32(rdr("ID"))
                If Not IsDBNull(rdr("Bez")) Then myClsSchema.Bez = rdr("Bez").ToString
                If Not IsDBNull(rdr("refBild")) Then myClsSchema.refBild = Convert.ToInt64(rdr("refBild"))
                If Not IsDBNull(rdr("timerInterval")) Then myClsSchema.timerInterval = Convert.ToInt32(rdr("timerInterval"))
                If Not IsDBNull(rdr("Typ")) Then myClsSchema.Typ = Convert.ToInt64(rdr("Typ"))
                If Not IsDBNull(rdr("vergangenheit")) Then myClsSchema.vergangenheit = Convert.ToInt64(rdr("vergangenheit"))
                If Not IsDBNull(rdr("zukunft")) Then myClsSchema.zukunft = Convert.ToInt64(rdr("zukunft"))
                If Not IsDBNull(rdr("backup")) Then myClsSchema.backup = Convert.ToInt64(rdr("backup"))
            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)

        End Try
        Return myClsSchema
    End Function
    ''' <summary>
    ''' Saves a schema and returns 1, or 0 after a logged error. ID 0 means a new row: the INSERT's
    ''' OUTPUT clause yields the generated ID, which is written back into Schema.ID. Any other ID is
    ''' updated in place, and inserted under that explicit ID if no row had it.
    ''' </summary>
    Public Overrides Function schreibeSchema(Schema As clsSchema) As Integer
        Dim cmd As SqlCommand = New SqlCommand()

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            If Schema.ID = 0 Then
                cmd.CommandText = "INSERT INTO TSchema (Bez,sName,bXAML,Typ,Vergangenheit,Zukunft,refBild,timerInterval,backup) OUTPUT Inserted.ID VALUES (@Bez,@sName,@bXAML,@Typ,@Vergangenheit,@Zukunft,@refBild,@timerInterval,@backup)"
            Else
                cmd.CommandText = "UPDATE TSchema SET Bez=@Bez,sName=@sName,bXAML=@bXAML,Typ=@Typ,Vergangenheit=@Vergangenheit,Zukunft=@Zukunft,refBild=@refBild,timerInterval=@timerInterval,backup=@backup where ID=@ID"
            End If
            ' Both statements use the same nine value parameters; @ID is added only on the update
            ' path, since the plain INSERT has no @ID.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Bez", Schema.Bez)
            cmd.Parameters.AddWithValue("@sName", Schema.sName)
            cmd.Parameters.AddWithValue("@bXAML", Schema.bXAML)
            cmd.Parameters.AddWithValue("@Typ", Schema.Typ)
            cmd.Parameters.AddWithValue("@vergangenheit", Schema.vergangenheit)
            cmd.Parameters.AddWithValue("@zukunft", Schema.zukunft)
            cmd.Parameters.AddWithValue("@refBild", Schema.refBild)
            cmd.Parameters.AddWithValue("@timerInterval", Schema.timerInterval)
            cmd.Parameters.AddWithValue("@backup", Schema.backup)
            If Schema.ID <> 0 Then
                cmd.Parameters.AddWithValue("@ID", Schema.ID)
                ' Example: a schema with ID 42 whose row was deleted meanwhile updates 0 rows, so
                ' it is inserted again under 42 with the parameters already bound, plus the added
                ' ID column.
                If cmd.ExecuteNonQuery = 0 Then
                    cmd.CommandText = "INSERT INTO TSchema (Bez,sName,bXAML,Typ,Vergangenheit,Zukunft,refBild,timerInterval,backup,ID) OUTPUT Inserted.ID VALUES (@Bez,@sName,@bXAML,@Typ,@Vergangenheit,@Zukunft,@refBild,@timerInterval,@backup,@ID)"
                    cmd.ExecuteNonQuery()
                End If
            Else
                ' ExecuteScalar returns the first column of the first row, here the single
                ' Inserted.ID value from the OUTPUT clause.
                Schema.ID = Convert.ToInt64(cmd.ExecuteScalar)
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)

        End Try
        Return 0

    End Function
    ''' <summary>
    ''' Uses the same save logic as schreibeSchema, but returns the passed instance instead of a
    ''' status code. The same object comes back on success and after a logged error. For a new
    ''' schema, an ID still 0 after the call is the visible sign that the insert did not complete.
    ''' </summary>
    Public Overrides Function schreibeSchemaWithRet(Schema As clsSchema) As clsSchema
        Dim cmd As SqlCommand = New SqlCommand()

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            If Schema.ID = 0 Then
                cmd.CommandText = "INSERT INTO TSchema (Bez,sName,bXAML,Typ,Vergangenheit,Zukunft,refBild,timerInterval,backup) OUTPUT Inserted.ID VALUES (@Bez,@sName,@bXAML,@Typ,@Vergangenheit,@Zukunft,@refBild,@timerInterval,@backup)"
            Else
                cmd.CommandText = "UPDATE TSchema SET Bez=@Bez,sName=@sName,bXAML=@bXAML,Typ=@Typ,Vergangenheit=@Vergangenheit,Zukunft=@Zukunft,refBild=@refBild,timerInterval=@timerInterval,backup=@backup where ID=@ID"
            End If
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Bez", Schema.Bez)
            cmd.Parameters.AddWithValue("@sName", Schema.sName)
            cmd.Parameters.AddWithValue("@bXAML", Schema.bXAML)
            cmd.Parameters.AddWithValue("@Typ", Schema.Typ)
            cmd.Parameters.AddWithValue("@vergangenheit", Schema.vergangenheit)
            cmd.Parameters.AddWithValue("@zukunft", Schema.zukunft)
            cmd.Parameters.AddWithValue("@refBild", Schema.refBild)
            cmd.Parameters.AddWithValue("@timerInterval", Schema.timerInterval)
            cmd.Parameters.AddWithValue("@backup", Schema.backup)
            If Schema.ID <> 0 Then
                cmd.Parameters.AddWithValue("@ID", Schema.ID)
                If cmd.ExecuteNonQuery = 0 Then
                    cmd.CommandText = "INSERT INTO TSchema (Bez,sName,bXAML,Typ,Vergangenheit,Zukunft,refBild,timerInterval,backup,ID) OUTPUT Inserted.ID VALUES (@Bez,@sName,@bXAML,@Typ,@Vergangenheit,@Zukunft,@refBild,@timerInterval,@backup,@ID)"
                    cmd.ExecuteNonQuery()
                End If
            Else
                Schema.ID = Convert.ToInt64(cmd.ExecuteScalar)
            End If


            Return Schema
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)

        End Try
        Return Schema
    End Function
    ''' <summary>
    ''' Deletes the schema with the given ID. A missing ID deletes nothing and isn't reported, and a
    ''' failure is only logged because the Sub returns nothing.
    ''' </summary>
    Public Overrides Sub LoescheSchema(ID As Long)
        Dim cmd As SqlCommand = New SqlCommand()

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)


            cmd.CommandText = "DELETE FROM TSchema WHERE ID=@ID"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)

        End Try

    End Sub
    ''' <summary>
    ''' Deletes every TSchema row with that sName. Returns True once the statement ran, even when no
    ''' row matched, and False only after a logged error.
    ''' </summary>
    Public Overrides Function DeleteSchemaBySName(sName As String) As Boolean
        Dim cmd As SqlCommand = New SqlCommand()

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)


            cmd.CommandText = "DELETE FROM TSchema WHERE sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Refreshes the passed schema in place from the row with its ID and returns the same instance.
    ''' ID itself is not reread. A NULL column or a missing row leaves the object's current value
    ''' untouched, so earlier values can survive the reload.
    ''' </summary>
    Public Overrides Function LoadSchemataBySchema(Schema As clsSchema) As clsSchema


        Dim cmd As SqlCommand = New SqlCommand()
        Dim rdr As SqlDataReader = Nothing

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.CommandText = "Select * FROM TSchema where ID=@ID"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", Schema.ID)

            rdr = cmd.ExecuteReader()

            Do While rdr.Read()
                If Not IsDBNull(rdr("Bez")) Then
                    Schema.Bez = rdr("Bez").ToString
                End If
                If Not IsDBNull(rdr("sName")) Then
                    Schema.sName = rdr("sName").ToString
                End If
                If Not IsDBNull(rdr("bXAML")) Then
                    Schema.bXAML = rdr("bXAML").ToString
                End If

                If Not IsDBNull(rdr("refBild")) Then
                    Schema.refBild = Convert.ToInt64(rdr("refBild"))
                End If
                If Not IsDBNull(rdr("timerInterval")) Then
                    Schema.timerInterval = Convert.ToInt32(rdr("timerInterval"))
                End If
                If Not IsDBNull(rdr("Typ")) Then
                    Schema.Typ = Convert.ToInt64(rdr("Typ"))
                End If
                If Not IsDBNull(rdr("vergangenheit")) Then
                    Schema.vergangenheit = Convert.ToInt64(rdr("vergangenheit"))
                End If
                If Not IsDBNull(rdr("zukunft")) Then
                    Schema.zukunft = Convert.ToInt64(rdr("zukunft"))
                End If
                If Not IsDBNull(rdr("backup")) Then
                    Schema.backup = Convert.ToInt64(rdr("backup"))
                End If
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)

        End Try
        Return Schema

    End Function

    'Get all results...
    Public Overrides Function LoadSchemata(Optional BackUP As Boolean = False, Optional isOnline As Boolean = False) As ObservableCollection(Of clsSchema)

        Dim SchemataCollection = New ObservableCollection(Of clsSchema)


        Dim cmd As SqlCommand = New SqlCommand()
        Dim rdr As SqlDataReader = Nothing

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.CommandText = "Select * FROM TSchema"

            cmd.CommandText += " ORDER BY Bez"
            cmd.Parameters.Clear()
            rdr = cmd.ExecuteReader()
            Dim Schema = New clsSchema
            Do While rdr.Read()
                ' A fresh instance per row is required; reusing one object would add the same
                ' reference each time, and every entry would end up with the last row's values.
                Schema = New clsSchema


                ' ID is read with Convert.ToInt32 here as well, so the Int32 range limit applies
                ' as in GetSchemaInfo.
                Schema.ID = Convert.ToInt32(rdr("ID"))
                If Not IsDBNull(rdr("Bez")) Then Schema.Bez = rdr("Bez").ToString
                If Not IsDBNull(rdr("sName")) Then Schema.sName = rdr("sName").ToString
                If Not IsDBNull(rdr("bXAML")) Then Schema.bXAML = rdr("bXAML").ToString
                If Not IsDBNull(rdr("refBild")) Then Schema.refBild = Convert.ToInt64(rdr("refBild"))
                If Not IsDBNull(rdr("timerInterval")) Then Schema.timerInterval = Convert.ToInt32(rdr("timerInterval"))
                If Not IsDBNull(rdr("Typ")) Then Schema.Typ = Convert.ToInt64(rdr("Typ"))
                If Not IsDBNull(rdr("vergangenheit")) Then Schema.vergangenheit = Convert.ToInt64(rdr("vergangenheit"))
                If Not IsDBNull(rdr("zukunft")) Then Schema.zukunft = Convert.ToInt64(rdr("zukunft"))
                If Not IsDBNull(rdr("backup")) Then Schema.backup = Convert.ToInt64(rdr("backup"))
                SchemataCollection.Add(Schema)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)

        End Try
        Return SchemataCollection
    End Function

    'Get all results...
    Public Overrides Function LoadSchemataXAML(Optional BackUP As Boolean = False, Optional isOnline As Boolean = False) As ObservableCollection(Of clsSchemaXAML)

        Dim SchemataXAMLCollection = New ObservableCollection(Of clsSchemaXAML)


        Dim cmd As SqlCommand = New SqlCommand()
        Dim rdr As SqlDataReader = Nothing

        Try

            cmd.CommandText = "Select * FROM TSchema"

            cmd.CommandText += " ORDER BY Bez"
            cmd.Parameters.Clear()
            ' The connection is attached after the text is set; only ExecuteReader needs it, so
            ' this order works the same as in the other methods.
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            rdr = cmd.ExecuteReader()
            While rdr.Read()
                Dim SchemaXAML = New clsSchemaXAML

                If Not IsDBNull(rdr("Bez")) Then SchemaXAML.bez = rdr("Bez").ToString
                If Not IsDBNull(rdr("sName")) Then SchemaXAML.sName = rdr("sName").ToString
                ' Comparing with DBNull.Value has the same effect as the IsDBNull checks on the
                ' two lines above.
                If Not rdr("bXAML").Equals(DBNull.Value) Then SchemaXAML.bXAML = rdr("bXAML").ToString

                SchemataXAMLCollection.Add(SchemaXAML)
                SchemaXAML = Nothing
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)

        End Try
        Return SchemataXAMLCollection
    End Function
    ''' <summary>
    ''' Upserts the XAML parts of a schema keyed by sName; the UPDATE sets bez and bXAML on every
    ''' row with that sName. Returns 1 on success, or 0 after a logged error.
    ''' </summary>
    Public Overrides Function schreibeSchemaXAML(SchemaXAML As clsSchemaXAML) As Integer
        Dim cmd As SqlCommand = New SqlCommand()

        Try
            cmd.CommandText = "UPDATE TSchema SET bez=@bez, bXAML=@bXAML where sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@bez", SchemaXAML.bez)
            cmd.Parameters.AddWithValue("@bXAML", SchemaXAML.bXAML)
            cmd.Parameters.AddWithValue("@sName", SchemaXAML.sName)
            cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            'Nothing updated, insert instead
            If cmd.ExecuteNonQuery = 0 Then
                ' A row created here gets only bez, bXAML and sName; every other TSchema column is
                ' left to whatever the table supplies when a column is omitted.
                cmd.CommandText = "INSERT INTO TSchema (bez,bXAML,sName) VALUES (@bez,@bXAML,@sName)"
                cmd.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)

        End Try
        Return 0
    End Function


End Class
