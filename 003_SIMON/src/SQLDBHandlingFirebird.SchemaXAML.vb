' Stores and reads schema records in the Firebird table TSchema: writing a schema, deleting by ID
' or sName, loading one or all, and loading a schema's XAML with its include tags expanded. Each
' method opens a new config connection through GetNewFBConnection, runs one or two parameterized
' commands, and hands the connection, command and any reader to ReleaseFBObjects in Finally, so
' this happens on every exit path. Exceptions go to LogError; once it returns, the method falls
' through to a default result instead of stopping the caller. The two XAML loaders call themselves
' for nested includes. Pairing EnterSchemaInclude with the Finally removal from
' _SchemaIncludeChain keeps that recursion bounded.
Option Explicit On
Option Strict On

Imports PelnoVia
Imports FirebirdSql.Data.FirebirdClient

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase


    '*********************** Methoden zur Schemaverwaltung **************************
    '********************************************************************************
    '*********************** @SiMON-DLL Funktionen ************************************

#Region "Schemaverwaltung"

    ''' <summary>
    ''' Saves the schema and returns the same instance. ID 0 means new: the INSERT's RETURNING id is
    ''' read with ExecuteScalar and written back into Schema.ID. A nonzero ID is updated in place,
    ''' and if no row has that ID it is inserted with that ID. Example: ID 17 missing from the table
    ''' gives the UPDATE 0 rows, so a row with ID 17 is inserted. On an exception the instance is
    ''' still returned, and a new schema keeps ID 0.
    ''' </summary>
    Public Overrides Function schreibeSchemaWithRet(ByVal Schema As clsSchema) As clsSchema
        Dim fbCommand As New FbCommand

        Try
            fbCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            If Schema.ID = 0 Then
                fbCommand.CommandText = "INSERT INTO TSchema (Bez,sName,bXAML,Typ,Vergangenheit,Zukunft,refBild,timerInterval,backup) VALUES (@Bez,@sName,@bXAML,@Typ,@Vergangenheit,@Zukunft,@refBild,@timerInterval,@backup) RETURNING id"
            Else
                fbCommand.CommandText = "UPDATE TSchema SET Bez=@Bez,sName=@sName,bXAML=@bXAML,Typ=@Typ,Vergangenheit=@Vergangenheit,Zukunft=@Zukunft,refBild=@refBild,timerInterval=@timerInterval,backup=@backup where ID=@ID"
            End If
            ' All nine value parameters are shared by both statements; @ID is added only for the
            ' update path, where the fallback INSERT reuses it.
            fbCommand.Parameters.Clear()
            fbCommand.Parameters.AddWithValue("@Bez", Schema.Bez)
            fbCommand.Parameters.AddWithValue("@sName", Schema.sName)
            fbCommand.Parameters.AddWithValue("@bXAML", Schema.bXAML)
            fbCommand.Parameters.AddWithValue("@Typ", Schema.Typ)
            fbCommand.Parameters.AddWithValue("@vergangenheit", Schema.vergangenheit)
            fbCommand.Parameters.AddWithValue("@zukunft", Schema.zukunft)
            fbCommand.Parameters.AddWithValue("@refBild", Schema.refBild)
            fbCommand.Parameters.AddWithValue("@timerInterval", Schema.timerInterval)
            fbCommand.Parameters.AddWithValue("@backup", Schema.backup)
            If Schema.ID <> 0 Then
                fbCommand.Parameters.AddWithValue("@ID", Schema.ID)
                ' ExecuteNonQuery returns the affected row count, so 0 here means no row carries
                ' this ID yet.
                If fbCommand.ExecuteNonQuery() = 0 Then
                    fbCommand.CommandText = "INSERT INTO TSchema (Bez,sName,bXAML,Typ,Vergangenheit,Zukunft,refBild,timerInterval,backup,ID) VALUES (@Bez,@sName,@bXAML,@Typ,@Vergangenheit,@Zukunft,@refBild,@timerInterval,@backup,@ID) RETURNING id"
                    ' The ID is already known, so the RETURNING value is not read here.
                    fbCommand.ExecuteNonQuery()
                End If
            Else
                ' RETURNING id makes the INSERT yield the generated key as a scalar. It is
                ' converted to Int64 to match Schema.ID.
                Schema.ID = Convert.ToInt64(fbCommand.ExecuteScalar())
            End If

            Return Schema

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Call ReleaseFBObjects(fbCommand.Connection, fbCommand, Nothing)
        End Try
        Return Schema

    End Function
    ''' <summary>
    ''' Deletes the row with this ID. A missing ID affects no rows and is not reported. A failure is
    ''' only logged, so the caller gets no sign that it failed.
    ''' </summary>
    Public Overrides Sub LoescheSchema(ByVal ID As Int64)
        Dim fbCommand As New FirebirdSql.Data.FirebirdClient.FbCommand

        Try
            fbCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            fbCommand.CommandText = "DELETE FROM TSchema WHERE ID=@ID"
            fbCommand.Parameters.Clear()
            fbCommand.Parameters.AddWithValue("@ID", ID)
            fbCommand.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Call ReleaseFBObjects(fbCommand.Connection, fbCommand, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every row whose sName matches. The result is True whenever the statement ran, even
    ''' if it matched no rows, and False only after an exception.
    ''' </summary>
    Public Overrides Function DeleteSchemaBySName(ByVal sName As String) As Boolean
        Dim dbCommand As New FbCommand
        Try
            dbCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            dbCommand.CommandText = "DELETE FROM TSchema WHERE sName=@sName"
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("@sName", sName)
            dbCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Call ReleaseFBObjects(dbCommand.Connection, dbCommand, Nothing)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Fills the given object from the row with Schema.ID and returns the same instance. A NULL
    ''' column leaves that property as it was. If no row matches, the object comes back unchanged.
    ''' The loop writes each row it reads into the same object, so with several rows the last one
    ''' read wins. ID itself is never read back.
    ''' </summary>
    Public Overrides Function LoadSchemataBySchema(ByVal Schema As clsSchema) As clsSchema
        Dim fbCommand As New FbCommand
        Dim fbReader As FbDataReader = Nothing

        Try
            fbCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            fbCommand.CommandText = "Select * FROM TSchema where ID=@ID"
            fbCommand.Parameters.Clear()
            fbCommand.Parameters.AddWithValue("@ID", Schema.ID)
            fbReader = fbCommand.ExecuteReader()
            Do While fbReader.Read
                If Not IsDBNull(fbReader.Item("Bez")) Then Schema.Bez = fbReader.Item("Bez").ToString
                If Not IsDBNull(fbReader.Item("sName")) Then Schema.sName = fbReader.Item("sName").ToString
                If Not IsDBNull(fbReader.Item("bXAML")) Then Schema.bXAML = fbReader.Item("bXAML").ToString
                If Not IsDBNull(fbReader.Item("refBild")) Then Schema.refBild = Convert.ToInt64(fbReader.Item("refBild"))
                If Not IsDBNull(fbReader.Item("timerInterval")) Then Schema.timerInterval = Convert.ToInt32(fbReader.Item("timerInterval"))
                If Not IsDBNull(fbReader.Item("Typ")) Then Schema.Typ = Convert.ToInt64(fbReader.Item("Typ"))
                If Not IsDBNull(fbReader.Item("vergangenheit")) Then Schema.vergangenheit = Convert.ToInt64(fbReader.Item("vergangenheit"))
                If Not IsDBNull(fbReader.Item("zukunft")) Then Schema.zukunft = Convert.ToInt64(fbReader.Item("zukunft"))
                If Not IsDBNull(fbReader.Item("backup")) Then Schema.backup = Convert.ToInt64(fbReader.Item("backup"))
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Call ReleaseFBObjects(fbCommand.Connection, fbCommand, fbReader)
        End Try
        Return Schema
    End Function

    ''' <summary>
    ''' Returns one new clsSchema per TSchema row, ordered by Bez. If an exception occurs partway
    ''' through, it is logged and the rows added so far are returned.
    ''' </summary>
    Public Overrides Function LoadSchemata(Optional ByVal BackUP As Boolean = False, Optional ByVal isOnline As Boolean = False) As ObjectModel.ObservableCollection(Of clsSchema)
        Dim Schemata As New ObjectModel.ObservableCollection(Of clsSchema)
        Dim fbCommand As New FbCommand
        Dim fbReader As FbDataReader = Nothing

        Try
            fbCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            fbCommand.CommandText = "Select * FROM TSchema"
            fbCommand.CommandText += " ORDER BY Bez"
            fbCommand.Parameters.Clear()
            fbReader = fbCommand.ExecuteReader()

            Dim schema As New clsSchema
            Do While fbReader.Read
                ' A fresh object for each row keeps the collection entries independent. Reusing
                ' one instance would make every entry point at the last row.
                schema = New clsSchema
                ' ID is read without a DBNull check, unlike the other columns, so a NULL ID raises
                ' an exception that ends the loop early.
                schema.ID = Convert.ToInt32(fbReader.Item("ID"))
                If Not IsDBNull(fbReader.Item("Bez")) Then schema.Bez = fbReader.Item("Bez").ToString
                If Not IsDBNull(fbReader.Item("sName")) Then schema.sName = fbReader.Item("sName").ToString
                If Not IsDBNull(fbReader.Item("bXAML")) Then schema.bXAML = fbReader.Item("bXAML").ToString
                If Not IsDBNull(fbReader.Item("refBild")) Then schema.refBild = Convert.ToInt64(fbReader.Item("refBild"))
                If Not IsDBNull(fbReader.Item("timerInterval")) Then schema.timerInterval = Convert.ToInt32(fbReader.Item("timerInterval"))
                If Not IsDBNull(fbReader.Item("Typ")) Then schema.Typ = Convert.ToInt64(fbReader.Item("Typ"))
                If Not IsDBNull(fbReader.Item("vergangenheit")) Then schema.vergangenheit = Convert.ToInt64(fbReader.Item("vergangenheit"))
                If Not IsDBNull(fbReader.Item("zukunft")) Then schema.zukunft = Convert.ToInt64(fbReader.Item("zukunft"))
                If Not IsDBNull(fbReader.Item("backup")) Then schema.backup = Convert.ToInt64(fbReader.Item("backup"))
                Schemata.Add(schema)
            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Call ReleaseFBObjects(fbCommand.Connection, fbCommand, fbReader)
        End Try
        Return Schemata

    End Function

#Region "SchemaXAML"


    ''' <summary>
    ''' Lists only Bez, sName and bXAML for each row, ordered by Bez. No ID is filled in, and
    ''' include tags are not expanded here.
    ''' </summary>
    Public Overrides Function LoadSchemataXAML(Optional ByVal BackUP As Boolean = False, Optional ByVal isOnline As Boolean = False) As ObjectModel.ObservableCollection(Of clsSchemaXAML)
        Dim Schemata As New ObjectModel.ObservableCollection(Of clsSchemaXAML)
        Dim fbCommand As New FbCommand
        Dim fbReader As FbDataReader = Nothing

        Try
            fbCommand.CommandText = "Select * FROM TSchema"
            fbCommand.CommandText += " ORDER BY Bez"
            fbCommand.Parameters.Clear()
            fbCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            fbReader = fbCommand.ExecuteReader()
            Do While fbReader.Read
                Dim schema As New clsSchemaXAML
                If Not IsDBNull(fbReader.Item("Bez")) Then schema.bez = fbReader.Item("Bez").ToString
                If Not IsDBNull(fbReader.Item("sName")) Then schema.sName = fbReader.Item("sName").ToString
                If Not fbReader.Item("bXAML").Equals(DBNull.Value) Then schema.bXAML = fbReader.Item("bXAML").ToString
                Schemata.Add(schema)
                schema = Nothing
            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally

            Call ReleaseFBObjects(fbCommand.Connection, fbCommand, fbReader)
        End Try
        Return Schemata

    End Function

    ''' <summary>
    ''' Writes bez and bXAML for the given sName. If the UPDATE matches no row, a new row is
    ''' inserted with only these three columns. Returns 1 on success and 0 after a logged exception.
    ''' Every row sharing the sName is updated.
    ''' </summary>
    Public Overrides Function schreibeSchemaXAML(ByVal SchemaXAML As clsSchemaXAML) As Integer
        Dim fbCommand As New FirebirdSql.Data.FirebirdClient.FbCommand

        Try
            fbCommand.CommandText = "UPDATE TSchema SET bez=@bez, bXAML=@bXAML where sName=@sName"
            fbCommand.Parameters.Clear()
            fbCommand.Parameters.AddWithValue("@bez", SchemaXAML.bez)
            fbCommand.Parameters.AddWithValue("@bXAML", SchemaXAML.bXAML)
            fbCommand.Parameters.AddWithValue("@sName", SchemaXAML.sName)
            fbCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' The INSERT reuses the three parameters already bound for the UPDATE.
            If fbCommand.ExecuteNonQuery() = 0 Then
                fbCommand.CommandText = "INSERT INTO TSchema (bez,bXAML,sName) VALUES (@bez,@bXAML,@sName)"
                fbCommand.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            Call ReleaseFBObjects(fbCommand.Connection, fbCommand, Nothing)
        End Try
        Return 0

    End Function

    ''' <summary>
    ''' Returns the schema's XAML with every simonInclude tag replaced by the XAML of the schema it
    ''' names, expanded recursively, and puts the outer schema's bez into _titel. If there is no row
    ''' or bXAML is NULL, the result is "" and _titel is left untouched. If an exception occurs
    ''' during expansion, it is logged and the partly expanded text is returned.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySName(ByVal sName As String, ByRef _titel As String) As String
        Dim _XAML As String = ""
        Dim fbCommand As New FbCommand
        Dim fbReader As FbDataReader = Nothing
        Try
            fbCommand.CommandText = "SELECT bXAML,bez FROM TSchema WHERE sname=@sName"
            fbCommand.Parameters.Clear()
            fbCommand.Parameters.AddWithValue("@sName", sName)
            fbCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            fbReader = fbCommand.ExecuteReader()

            If fbReader.Read AndAlso Not IsDBNull(fbReader.Item("bXAML")) Then
                _XAML = fbReader.Item("bXAML").ToString
                ' A NULL bez gives an empty string here, because DBNull.ToString returns
                ' String.Empty.
                _titel = fbReader.Item("bez").ToString
                '----------falls vorhanden, zu includende Schemata eintragen----------

                Dim includeStart As String = ""
                Dim includeIsName As String = ""
                Dim ix As Integer
                Dim includeIsXAML As String = ""
                Dim includeRT As String = ""

                'Suchen des ersten Vorkommens von include Schema...
                ix = _XAML.IndexOf("<SimonVis:simonInclude")
                Do While ix >= 0
                    Dim ReplArr() As String
                    Dim _ix As Integer

                    ' Finds where the tag ends. A tag ending in "/>" stands alone. Otherwise the
                    ' next ">" is taken as the end of an immediately following closing tag.
                    ' Example: for <SimonVis:simonInclude
                    ' IncludeSchema="A"></SimonVis:simonInclude>, the first ">" follows the
                    ' attribute, so the span runs to the ">" of the closing tag. If no ">" is
                    ' found, Substring throws and expansion stops.
                    _ix = _XAML.IndexOf(">", ix + 1)
                    If _XAML.Substring(_ix - 1, 2) = "/>" Then
                        includeStart = _XAML.Substring(ix, _ix - ix + 1)
                    Else
                        _ix = _XAML.IndexOf(">", _ix + 1)
                        includeStart = _XAML.Substring(ix, _ix - ix + 1)
                    End If
                    includeIsXAML = ""

                    ' 15 is the length of IncludeSchema=" (13 letters, "=" and the quote), so the
                    ' name starts right after the opening quote and ends at the next quote. The
                    ' check for greater than 0 works because includeStart always begins with the
                    ' tag text, so the attribute can never sit at position 0.
                    ix = includeStart.IndexOf("IncludeSchema=""")
                    If ix > 0 Then
                        _ix = includeStart.IndexOf("""", ix + 15)
                        includeIsName = includeStart.Substring(ix + 15, _ix - ix - 15)
                        ' Including a schema calls this method again, so includes inside it are
                        ' expanded first. The included schema's title goes into a local, so the
                        ' caller's _titel keeps the outer schema's title.
                        Dim includeTitel As String = ""
                        If EnterSchemaInclude(sName, includeIsName) Then includeIsXAML = LoadSchemaXAMLBySName(includeIsName, includeTitel)
                        'Replacements ?
                        ix = includeStart.IndexOf("ReplaceTag=""")
                        If ix > 0 Then
                            _ix = includeStart.IndexOf("""", ix + 12)
                            includeRT = includeStart.Substring(ix + 12, _ix - ix - 12)
                            If includeRT <> "" AndAlso includeRT.Contains("|") Then
                                ' ReplaceTag holds old|new pairs that apply only to the included
                                ' XAML, in order, so a later pair sees the result of earlier ones.
                                ' Example: "Pump1|Pump2|Red|Blue" first turns Pump1 into Pump2,
                                ' then Red into Blue. With an odd count such as "a|b|c", the loop
                                ' condition stops after the first pair and "c" is ignored.
                                ReplArr = includeRT.Split(CType("|", Char()))
                                Dim B_ai As Integer = 1
                                Do While ReplArr.Length >= B_ai + 1
                                    includeIsXAML = includeIsXAML.Replace(ReplArr(B_ai - 1), ReplArr(B_ai))
                                    B_ai += 2
                                Loop
                            End If
                        End If
                    End If

                    ' Every identical copy of the tag is replaced, and the search then restarts
                    ' from the top. A tag without IncludeSchema, or one naming a missing schema
                    ' or one in _SchemaIncludeChain, is replaced by an empty string, so each pass
                    ' removes at least that tag.
                    _XAML = _XAML.Replace(includeStart, includeIsXAML)
                    ix = _XAML.IndexOf("<SimonVis:simonInclude")
                Loop

            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' The null-conditional removal runs on every exit, including after an exception, so
            ' this schema leaves the include chain once its expansion ends and can be included
            ' again by a sibling.
            _SchemaIncludeChain?.Remove(sName)
            Call ReleaseFBObjects(fbCommand.Connection, fbCommand, fbReader)
        End Try
        Return _XAML

    End Function

    ''' <summary>
    ''' Works like LoadSchemaXAMLBySName but returns a clsSchemaXAML with bXAML and bez. It also
    ''' replaces $DK$ data-config markers after includes are expanded. No row gives an empty object,
    ''' and a NULL bXAML leaves both properties unset.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySNameAsClass(ByVal sName As String) As clsSchemaXAML
        Dim _Schema As New clsSchemaXAML
        Dim fbCommand As New FbCommand
        Dim fbReader As FbDataReader = Nothing

        Try
            fbCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            fbCommand.CommandText = "SELECT bXAML,bez FROM TSchema WHERE sname=@sName"
            fbCommand.Parameters.Clear()
            fbCommand.Parameters.AddWithValue("@sName", sName)
            fbReader = fbCommand.ExecuteReader()

            If fbReader.Read Then
                If Not IsDBNull(fbReader.Item("bXAML")) Then
                    If Not fbReader.Item("bXAML") Is Nothing Then
                        _Schema.bXAML = fbReader.Item("bXAML").ToString
                    End If
                    If Not fbReader.Item("bez") Is Nothing Then
                        _Schema.bez = fbReader.Item("bez").ToString
                    End If

                    '----------falls vorhanden, zu includende Schemata eintragen----------

                    Dim includeStart As String = ""
                    Dim includeIsName As String = ""
                    Dim ix As Integer
                    Dim includeIsXAML As String = ""
                    Dim includeRT As String = ""

                    'Suchen des ersten Vorkommens von include Schema...
                    ix = _Schema.bXAML.IndexOf("<SimonVis:simonInclude")
                    Dim ReplArr() As String
                    Do While ix >= 0
                        Dim _ix As Integer

                        _ix = _Schema.bXAML.IndexOf(">", ix + 1)
                        If _Schema.bXAML.Substring(_ix - 1, 2) = "/>" Then
                            includeStart = _Schema.bXAML.Substring(ix, _ix - ix + 1)
                        Else
                            _ix = _Schema.bXAML.IndexOf(">", _ix + 1)
                            includeStart = _Schema.bXAML.Substring(ix, _ix - ix + 1)
                        End If
                        includeIsXAML = ""

                        ix = includeStart.IndexOf("IncludeSchema=""")
                        If ix > 0 Then
                            _ix = includeStart.IndexOf("""", ix + 15)
                            includeIsName = includeStart.Substring(ix + 15, _ix - ix - 15)
                            ' The recursive call returns an object whose XAML already has its own
                            ' includes expanded and its $DK$ markers replaced before it is spliced
                            ' in.
                            If EnterSchemaInclude(sName, includeIsName) Then includeIsXAML = LoadSchemaXAMLBySNameAsClass(includeIsName).bXAML
                            'Replacements ?
                            ix = includeStart.IndexOf("ReplaceTag=""")
                            If ix > 0 Then
                                _ix = includeStart.IndexOf("""", ix + 12)
                                includeRT = includeStart.Substring(ix + 12, _ix - ix - 12)
                                If includeRT <> "" AndAlso includeRT.Contains("|") Then
                                    ReplArr = includeRT.Split(CType("|", Char()))
                                    Dim I_i As Integer = 1
                                    Do While ReplArr.Length >= I_i + 1
                                        includeIsXAML = includeIsXAML.Replace(ReplArr(I_i - 1), ReplArr(I_i))
                                        I_i += 2
                                    Loop
                                End If
                            End If
                        End If

                        ' As in LoadSchemaXAMLBySName, every identical copy of the tag is replaced
                        ' and the search restarts from the top.
                        _Schema.bXAML = _Schema.bXAML.Replace(includeStart, includeIsXAML)
                        ix = _Schema.bXAML.IndexOf("<SimonVis:simonInclude")
                    Loop

                    '----------bei Bedarf DataKonfigs einfügen----------
                    Dim ixDK As Integer
                    Dim DKName As String = ""

                    ' A marker has the form $DK$name$DK$. The name lies between the first marker
                    ' and the next one. Example: Value="$DK$Temp1$DK$" gives DKName Temp1. If
                    ' _newDataConfigCache holds Temp1, every copy of the full marker becomes that
                    ' entry's LastValue; otherwise it becomes "0".
                    ixDK = _Schema.bXAML.IndexOf("$DK$")
                    ' The loop runs only while a marker is found past position 0. Each pass
                    ' removes every copy of one marker, so the search restarts from the top.
                    Do While ixDK > 0
                        DKName = ""
                        ' Without a closing $DK$, ixE is -1, so Substring throws. The exception is
                        ' logged and the partly replaced object is returned.
                        Dim ixE As Integer = _Schema.bXAML.IndexOf("$DK$", ixDK + 4)
                        DKName = _Schema.bXAML.Substring(ixDK + 4, ixE - ixDK - 4)
                        DKName = DKName.Replace("$DK$", "")
                        Dim _DK As clsDataKonfig = Nothing
                        If _newDataConfigCache.TryGetValue(DKName, _DK) Then
                            _Schema.bXAML = _Schema.bXAML.Replace("$DK$" & DKName & "$DK$", _DK.LastValue)
                        Else
                            _Schema.bXAML = _Schema.bXAML.Replace("$DK$" & DKName & "$DK$", "0")
                        End If
                        ixDK = _Schema.bXAML.IndexOf("$DK$")
                    Loop
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            _SchemaIncludeChain?.Remove(sName)
            Call ReleaseFBObjects(fbCommand.Connection, fbCommand, fbReader)
        End Try
        Return _Schema

    End Function

    ''' <summary>
    ''' Returns sName, bXAML and bez for every row, ordered by sName, with no include expansion or
    ''' marker replacement. Setting Transaction to Nothing runs the query without an explicit
    ''' transaction.
    ''' </summary>
    Public Overrides Function LoadAllSchemaXAML() As ObjectModel.ObservableCollection(Of clsSchemaXAML)
        Dim Schemata As New ObjectModel.ObservableCollection(Of clsSchemaXAML)
        Dim fbCommand As New FbCommand
        Dim fbReader As FbDataReader = Nothing

        Try
            fbCommand.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            fbCommand.CommandText = "SELECT sName, bXAML, bez FROM TSchema order by sName"
            fbCommand.Transaction = Nothing
            fbCommand.Parameters.Clear()

            fbReader = fbCommand.ExecuteReader()

            Do While fbReader.Read
                Dim schema As New clsSchemaXAML

                If Not IsDBNull(fbReader.Item("sName")) Then schema.sName = fbReader.Item("sName").ToString
                If Not IsDBNull(fbReader.Item("bXAML")) Then schema.bXAML = fbReader.Item("bXAML").ToString
                If Not IsDBNull(fbReader.Item("bez")) Then schema.bez = fbReader.Item("bez").ToString
                Schemata.Add(schema)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally

            Call ReleaseFBObjects(fbCommand.Connection, fbCommand, fbReader)
        End Try
        Return Schemata

    End Function

#End Region
#End Region
End Class
