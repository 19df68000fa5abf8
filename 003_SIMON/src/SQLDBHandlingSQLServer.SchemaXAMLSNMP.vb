' Loads and stores configuration rows from SQL Server for the partial SQLDBHandlingSQLServer
' class: XAML schemas, SNMP manager settings with their read and write address lists, and users.
' Each method builds its own SqlCommand on a new configuration connection from GetNewSqlConnection
' and passes connection, command and reader to ReleaseSQLObjects in a Finally block. The two
' schema loaders expand simonInclude tags by calling themselves recursively for each included
' schema. The class variant also replaces $DK$ tokens from _newDataConfigCache, and the SNMP
' address readers use the same cache to attach data configurations. readConfigSNMP calls both
' address readers for each manager row while its own reader is still open, and exceptions are
' logged through LogError and turned into an empty, partial, Nothing or zero result depending on
' the method.
Imports System.Data.SqlClient
Imports PelnoVia

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Returns the schema's XAML with its include tags expanded, or empty text when no row matches
    ''' or bXAML is NULL. _titel is set only when a row is found and otherwise keeps the caller's
    ''' value. The result is built in the function's own name, so after a logged exception the
    ''' partly expanded text is returned.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySName(ByVal sName As String, ByRef _titel As String) As String
        LoadSchemaXAMLBySName = ""
        Dim comm As New System.Data.SqlClient.SqlCommand
        Dim dbReader As SqlDataReader = Nothing
        Try
            comm.CommandText = "SELECT bXAML,bez FROM TSchema WHERE sname=@sName"
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@sName", sName)
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            dbReader = comm.ExecuteReader

            If dbReader.Read AndAlso Not PortingFromFramework.IsDBNull(dbReader.Item("bXAML")) Then
                LoadSchemaXAMLBySName = dbReader.Item("bXAML").ToString
                ' A NULL bez gives empty text, since DBNull.ToString returns an empty string.
                _titel = dbReader.Item("bez").ToString
                Dim mSchem As String = ""
                Dim xaml As String = ""
                Dim indBegin As Integer
                Dim indEnd As Integer
                Dim newMockup As String = ""
                Dim ersetze As String = ""

                indBegin = LoadSchemaXAMLBySName.IndexOf("<SimonVis:simonInclude")
                ' IndexOf returns -1 when nothing is found, which ends the loop.
                Do While indBegin >= 0
                    ' If the first '>' ends a self-closing '/>' tag, the element ends there;
                    ' otherwise the element is taken to end at the following '>', which covers an
                    ' opening tag directly followed by its closing tag. E.g.
                    ' '<SimonVis:simonInclude IncludeSchema="A"></SimonVis:simonInclude>' spans
                    ' both tags.
                    indEnd = LoadSchemaXAMLBySName.IndexOf(">", indBegin + 1)
                    If LoadSchemaXAMLBySName.Substring(indEnd - 1, 2) = "/>" Then
                        xaml = LoadSchemaXAMLBySName.Substring(indBegin, indEnd - indBegin + 1)
                    Else
                        indEnd = LoadSchemaXAMLBySName.IndexOf(">", indEnd + 1)
                        xaml = LoadSchemaXAMLBySName.Substring(indBegin, indEnd - indBegin + 1)
                    End If
                    ' Reset for each tag, so a tag with no IncludeSchema, or with a refused
                    ' include, is replaced by empty text. This still removes the tag, which lets
                    ' the loop move on.
                    newMockup = ""
                    ' 15 is the length of IncludeSchema=" and 12 below is the length of
                    ' ReplaceTag=", so each Substring takes the text between the quotes. xaml
                    ' starts with the tag name, so a found attribute always has an index above 0.
                    indBegin = xaml.IndexOf("IncludeSchema=""")
                    If indBegin > 0 Then
                        indEnd = xaml.IndexOf("""", indBegin + 15)
                        mSchem = xaml.Substring(indBegin + 15, indEnd - indBegin - 15)
                        ' The outer reader and connection stay open during this recursive call, so
                        ' a chain of n nested includes holds n connections at once. The included
                        ' schema's bez goes into a local, so _titel keeps the outer schema's.
                        Dim incTitel As String = ""
                        ' Recursion happens only when EnterSchemaInclude returns True for this
                        ' parent and child name; otherwise newMockup stays empty and the tag is
                        ' dropped.
                        If EnterSchemaInclude(sName, mSchem) Then newMockup = LoadSchemaXAMLBySName(mSchem, incTitel)
                        indBegin = xaml.IndexOf("ReplaceTag=""")
                        If indBegin > 0 Then
                            indEnd = xaml.IndexOf("""", indBegin + 12)
                            ersetze = xaml.Substring(indBegin + 12, indEnd - indBegin - 12)
                            If ersetze <> "" Then
                                ' ReplaceTag holds pipe-separated old|new pairs applied in order
                                ' to the included XAML. E.g. 'A|B|C|D' replaces A with B, then C
                                ' with D. A trailing unpaired item, as in 'A|B|C', is ignored, and
                                ' a value without '|' changes nothing.
                                If ersetze.Contains("|") Then
                                    Dim Tags() As String = ersetze.Split("|")
                                    For i As Integer = 1 To Tags.Length - 1 Step 2
                                        newMockup = newMockup.Replace(Tags(i - 1), Tags(i))
                                    Next
                                End If
                            End If
                        End If
                    End If

                    ' String.Replace swaps every identical copy of this tag text at once, so
                    ' repeated identical include tags cost only one recursive load. The search
                    ' then restarts from the start because the text has changed length.
                    LoadSchemaXAMLBySName = LoadSchemaXAMLBySName.Replace(xaml, newMockup)
                    indBegin = LoadSchemaXAMLBySName.IndexOf("<SimonVis:simonInclude")
                Loop

            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Runs on success and failure alike. It removes this schema's name from
            ' _SchemaIncludeChain when that collection exists.
            _SchemaIncludeChain?.Remove(sName)
            ReleaseSQLObjects(comm.Connection, comm, dbReader)
        End Try


    End Function
    ''' <summary>
    ''' Uses the same include expansion as LoadSchemaXAMLBySName, but returns bXAML and bez in a
    ''' clsSchemaXAML and afterwards resolves $DK$ tokens. When no row matches, a new clsSchemaXAML
    ''' with its default values is returned.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySNameAsClass(ByVal sName As String) As clsSchemaXAML
        LoadSchemaXAMLBySNameAsClass = New clsSchemaXAML
        Dim comm As New System.Data.SqlClient.SqlCommand
        Dim dbReader As SqlDataReader = Nothing
        Try
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            comm.CommandText = "SELECT bXAML,bez FROM TSchema WHERE sname=@sName"
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@sName", sName)
            dbReader = comm.ExecuteReader
            If dbReader.Read AndAlso Not PortingFromFramework.IsDBNull(dbReader.Item("bXAML")) Then
                If dbReader.Item("bXAML") IsNot Nothing Then LoadSchemaXAMLBySNameAsClass.bXAML = dbReader.Item("bXAML").ToString
                If dbReader.Item("bez") IsNot Nothing Then LoadSchemaXAMLBySNameAsClass.bez = dbReader.Item("bez").ToString
                Dim mSchem As String = ""
                Dim xaml As String = ""
                Dim indBegin As Integer
                Dim indEnd As Integer
                Dim newMockup As String = ""
                Dim ersetze As String = ""

                indBegin = LoadSchemaXAMLBySNameAsClass.bXAML.IndexOf("<SimonVis:simonInclude")
                Do While indBegin >= 0
                    indEnd = LoadSchemaXAMLBySNameAsClass.bXAML.IndexOf(">", indBegin + 1)
                    If LoadSchemaXAMLBySNameAsClass.bXAML.Substring(indEnd - 1, 2) = "/>" Then
                        xaml = LoadSchemaXAMLBySNameAsClass.bXAML.Substring(indBegin, indEnd - indBegin + 1)
                    Else
                        indEnd = LoadSchemaXAMLBySNameAsClass.bXAML.IndexOf(">", indEnd + 1)
                        xaml = LoadSchemaXAMLBySNameAsClass.bXAML.Substring(indBegin, indEnd - indBegin + 1)
                    End If
                    newMockup = ""
                    indBegin = xaml.IndexOf("IncludeSchema=""")
                    If indBegin > 0 Then
                        indEnd = xaml.IndexOf("""", indBegin + 15)
                        mSchem = xaml.Substring(indBegin + 15, indEnd - indBegin - 15)
                        ' The recursive call returns the included schema with its own includes and
                        ' $DK$ tokens already resolved, so the ReplaceTag pairs below act on
                        ' resolved text.
                        If EnterSchemaInclude(sName, mSchem) Then newMockup = LoadSchemaXAMLBySNameAsClass(mSchem).bXAML
                        indBegin = xaml.IndexOf("ReplaceTag=""")
                        If indBegin > 0 Then
                            indEnd = xaml.IndexOf("""", indBegin + 12)
                            ersetze = xaml.Substring(indBegin + 12, indEnd - indBegin - 12)
                            If ersetze <> "" Then
                                If ersetze.Contains("|") Then
                                    Dim Tags() As String = ersetze.Split("|")
                                    For i As Integer = 1 To Tags.Length - 1 Step 2
                                        newMockup = newMockup.Replace(Tags(i - 1), Tags(i))
                                    Next
                                End If
                            End If
                        End If
                    End If

                    LoadSchemaXAMLBySNameAsClass.bXAML = LoadSchemaXAMLBySNameAsClass.bXAML.Replace(xaml, newMockup)
                    indBegin = LoadSchemaXAMLBySNameAsClass.bXAML.IndexOf("<SimonVis:simonInclude")
                Loop

                ' Alle DataKonfig ID einsetzen         ' z.B. <bez>$DK$Text_$DK$</bez>   -->  <bez>Text_0
                Dim txt As String = ""
                indBegin = LoadSchemaXAMLBySNameAsClass.bXAML.IndexOf("$DK$")
                Do While indBegin > 0
                    txt = ""
                    ' Each token is the text between one $DK$ and the next. It is replaced by the
                    ' LastValue of the _newDataConfigCache entry with that name, or by "0" when
                    ' the name is not cached; e.g. $DK$Pump1$DK$ with no Pump1 entry becomes 0. An
                    ' unmatched $DK$ makes Substring throw, and the object is then returned as
                    ' built so far.
                    indEnd = LoadSchemaXAMLBySNameAsClass.bXAML.IndexOf("$DK$", indBegin + 4)
                    txt = LoadSchemaXAMLBySNameAsClass.bXAML.Substring(indBegin + 4, indEnd - indBegin - 4)
                    txt = txt.Replace("$DK$", "")
                    Dim lDK As clsDataKonfig = Nothing
                    If _newDataConfigCache.TryGetValue(txt, lDK) Then
                        LoadSchemaXAMLBySNameAsClass.bXAML = LoadSchemaXAMLBySNameAsClass.bXAML.Replace("$DK$" & txt & "$DK$", lDK.LastValue)
                    Else
                        LoadSchemaXAMLBySNameAsClass.bXAML = LoadSchemaXAMLBySNameAsClass.bXAML.Replace("$DK$" & txt & "$DK$", "0")
                    End If
                    indBegin = LoadSchemaXAMLBySNameAsClass.bXAML.IndexOf("$DK$")
                Loop
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            _SchemaIncludeChain?.Remove(sName)
            ReleaseSQLObjects(comm.Connection, comm, dbReader)
        End Try

    End Function

    ''' <summary>
    ''' Lists every schema ordered by sName with raw bXAML; no includes or $DK$ tokens are resolved.
    ''' NULL columns leave the clsSchemaXAML defaults, and after an error the rows read so far are
    ''' returned.
    ''' </summary>
    Public Overrides Function LoadAllSchemaXAML() As System.Collections.ObjectModel.ObservableCollection(Of clsSchemaXAML)
        LoadAllSchemaXAML = New ObjectModel.ObservableCollection(Of clsSchemaXAML)
        Dim comm As New System.Data.SqlClient.SqlCommand
        Dim dbReader As SqlDataReader = Nothing
        Try
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            comm.CommandText = "SELECT sName, bXAML, bez FROM TSchema order by sName"
            comm.Transaction = Nothing
            comm.Parameters.Clear()
            dbReader = comm.ExecuteReader
            Do While dbReader.Read
                Dim tmp As New clsSchemaXAML
                If PortingFromFramework.IsDBNull(dbReader.Item("sName")) = False Then tmp.sName = dbReader.Item("sName").ToString
                If PortingFromFramework.IsDBNull(dbReader.Item("bXAML")) = False Then tmp.bXAML = dbReader.Item("bXAML").ToString
                If PortingFromFramework.IsDBNull(dbReader.Item("bez")) = False Then tmp.bez = dbReader.Item("bez").ToString
                LoadAllSchemaXAML.Add(tmp)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, dbReader)
        End Try
    End Function



    ''' <summary>
    ''' Builds one clsConfigSNMPManager per TConfigSNMP row in id order and attaches its read and
    ''' write addresses by SName. On any exception here it returns Nothing, not an empty collection,
    ''' so callers must check for Nothing.
    ''' </summary>
    Public Overrides Function readConfigSNMP() As ObjectModel.ObservableCollection(Of clsConfigSNMPManager)
        Dim dbReader As SqlDataReader = Nothing
        Dim lResult As New ObjectModel.ObservableCollection(Of clsConfigSNMPManager)
        Dim comm As New System.Data.SqlClient.SqlCommand
        Try
            comm.CommandText = "SELECT * FROM TConfigSNMP ORDER BY id"
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            comm.Parameters.Clear()
            dbReader = comm.ExecuteReader
            Do While dbReader.Read
                Dim tmp As New clsConfigSNMPManager
                If PortingFromFramework.IsDBNull(dbReader.Item("sname")) = False Then tmp.SName = dbReader.Item("sname").ToString
                If PortingFromFramework.IsDBNull(dbReader.Item("bez")) = False Then tmp.Bez = dbReader.Item("bez").ToString
                If PortingFromFramework.IsDBNull(dbReader.Item("ip")) = False Then tmp.IPadresse = dbReader.Item("ip").ToString
                ' CType requires a value convertible to Integer; otherwise it throws and the whole
                ' method returns Nothing.
                If PortingFromFramework.IsDBNull(dbReader.Item("port")) = False Then tmp.Port = CType(dbReader.Item("port"), Integer)
                If PortingFromFramework.IsDBNull(dbReader.Item("community")) = False Then tmp.Community = dbReader.Item("community").ToString
                If PortingFromFramework.IsDBNull(dbReader.Item("version")) = False Then tmp.Version = dbReader.Item("version").ToString
                If PortingFromFramework.IsDBNull(dbReader.Item("active")) = False Then tmp.Aktiv = CType(dbReader.Item("active"), Integer)
                If PortingFromFramework.IsDBNull(dbReader.Item("interval")) = False Then tmp.Interval = CType(dbReader.Item("interval"), Integer)
                If PortingFromFramework.IsDBNull(dbReader.Item("timeout")) = False Then tmp.Timeout = CType(dbReader.Item("timeout"), Integer)
                ' These calls run while dbReader is still open, and each opens its own connection
                ' next to the outer one. If an address read fails, that method logs and returns
                ' Nothing, which is stored here without stopping this loop.
                tmp.ReadAddrs = readConfigSNMPReadAdd(tmp.SName)
                tmp.WriteAddrs = readConfigSNMPWriteAdd(tmp.SName)
                lResult.Add(tmp)
            Loop
            Return lResult
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSQLObjects(comm.Connection, comm, dbReader)
        End Try
    End Function
    ''' <summary>
    ''' Returns the read addresses of one SNMP manager, matched by refsname, or Nothing on error.
    ''' </summary>
    Public Overrides Function readConfigSNMPReadAdd(ByVal refsname As String) As ObjectModel.ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim dbReader As SqlDataReader = Nothing
        Dim lResult As New ObjectModel.ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim comm As New System.Data.SqlClient.SqlCommand
        Try
            comm.CommandText = "SELECT * FROM TConfigSNMPReadAddr WHERE refsname = @sname"
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@sname", refsname)
            dbReader = comm.ExecuteReader
            Do While dbReader.Read
                Dim tmp As New clsConfigSNMPManagerItem
                If PortingFromFramework.IsDBNull(dbReader.Item("refsname")) = False Then tmp.RefSName = dbReader.Item("refsname").ToString
                If PortingFromFramework.IsDBNull(dbReader.Item("dk")) = False Then tmp.DKName = dbReader.Item("dk").ToString
                ' SqlDataReader name lookup falls back to a case-insensitive match, so "Oid" and
                ' "oid" reach the same column.
                If PortingFromFramework.IsDBNull(dbReader.Item("Oid")) = False Then tmp.Oid = dbReader.Item("oid").ToString
                If PortingFromFramework.IsDBNull(dbReader.Item("cyclesinterval")) = False Then tmp.Cyclesinterval = CType(dbReader.Item("cyclesinterval"), Integer)
                If PortingFromFramework.IsDBNull(dbReader.Item("timeout")) = False Then tmp.Timeout = CType(dbReader.Item("timeout"), Integer)
                If PortingFromFramework.IsDBNull(dbReader.Item("teiler")) = False Then tmp.Teiler = CType(dbReader.Item("teiler"), Integer)
                ' tmp.DK is a property passed ByRef, so VB copies TryGetValue's output back into
                ' it: the cached entry when found, otherwise the default value. The Boolean result
                ' is not used.
                _newDataConfigCache.TryGetValue(tmp.DKName, tmp.DK)
                lResult.Add(tmp)
            Loop
            Return lResult
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSQLObjects(comm.Connection, comm, dbReader)
        End Try

    End Function
    ''' <summary>
    ''' Works like readConfigSNMPReadAdd on TConfigSNMPWriteAddr, but reads only refsname, dk, Oid
    ''' and teiler, so cyclesinterval and timeout keep their defaults.
    ''' </summary>
    Public Overrides Function readConfigSNMPWriteAdd(ByVal refsname As String) As ObjectModel.ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim dbReader As SqlDataReader = Nothing
        Dim lResult As New ObjectModel.ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim comm As New System.Data.SqlClient.SqlCommand
        Try
            comm.CommandText = "SELECT * FROM TConfigSNMPWriteAddr WHERE refsname = @sname"
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@sname", refsname)
            dbReader = comm.ExecuteReader
            Do While dbReader.Read
                Dim tmp As New clsConfigSNMPManagerItem
                If PortingFromFramework.IsDBNull(dbReader.Item("refsname")) = False Then tmp.RefSName = dbReader.Item("refsname").ToString
                If PortingFromFramework.IsDBNull(dbReader.Item("dk")) = False Then tmp.DKName = dbReader.Item("dk").ToString
                If PortingFromFramework.IsDBNull(dbReader.Item("Oid")) = False Then tmp.Oid = dbReader.Item("oid").ToString
                If PortingFromFramework.IsDBNull(dbReader.Item("teiler")) = False Then tmp.Teiler = CType(dbReader.Item("teiler"), Integer)
                _newDataConfigCache.TryGetValue(tmp.DKName, tmp.DK)
                lResult.Add(tmp)
            Loop
            Return lResult
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSQLObjects(comm.Connection, comm, dbReader)
        End Try
    End Function

    ' Schemahandling beendet
    ' User
    Public Overrides Function UserLogin(ByVal USER As clsUser) As Int64
        UserLogin = 0
        Dim comm As New System.Data.SqlClient.SqlCommand
        Try
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            comm.CommandText = "SELECT ID FROM TUser WHERE Benutzername=@Benutzername AND PasswortHash=@PasswortHash"
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@Benutzername", USER.Benutzername)
            comm.Parameters.AddWithValue("@PasswortHash", USER.PasswortHash)
            ' ExecuteScalar yields Nothing when no row matches both name and hash, and
            ' Convert.ToInt64 turns that into 0. A result of 0 therefore means either no match or
            ' a logged error.
            UserLogin = Convert.ToInt64(comm.ExecuteScalar)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Checks a plain password by recomputing its hash with the stored salt and iteration count.
    ''' Returns the filled clsUser on a match, and Nothing when the name is unknown, PasswortHash is
    ''' NULL, the hashes differ or an exception is logged.
    ''' </summary>
    Public Overrides Function UserLoginWithUserReturning(ByVal Benutzername As String, Passwort As String) As clsUser
        UserLoginWithUserReturning = Nothing
        Dim comm As New System.Data.SqlClient.SqlCommand
        Dim dbReader As SqlDataReader = Nothing
        Try
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            comm.CommandText = "SELECT * FROM TUser WHERE Benutzername=@Benutzername"
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@Benutzername", Benutzername)
            dbReader = comm.ExecuteReader
            ' Only the first row with this name is checked.
            If dbReader.Read Then
                If Not PortingFromFramework.IsDBNull(dbReader.Item("PasswortHash")) Then
                    Dim hashFromDB() As Byte = CType(dbReader.Item("PasswortHash"), Byte())
                    ' HashSalt and HashIterations are cast without a NULL check, so a NULL there
                    ' throws and the method returns Nothing.
                    Dim HashSalt() As Byte = CType(dbReader.Item("HashSalt"), Byte())
                    Dim HashIterations As Integer = Convert.ToInt32(dbReader.Item("HashIterations"))

                    ' The password is encoded as UTF-8. The requested hash length equals the
                    ' stored hash's length, so the two arrays can be compared byte for byte.
                    Dim hashPasword() As Byte = SiMonUserCrypt.GenerateHash(System.Text.Encoding.UTF8.GetBytes(Passwort), HashSalt, HashIterations, hashFromDB.Length)

                    ' SequenceEqual is true only when both arrays have the same length and the
                    ' same bytes in the same order.
                    If hashFromDB.SequenceEqual(hashPasword) Then
                        Dim NewUser As New clsUser
                        NewUser.ID = Convert.ToInt32(dbReader.Item("ID"))
                        If Not PortingFromFramework.IsDBNull(dbReader.Item("Benutzername")) = True Then NewUser.Benutzername = dbReader.Item("Benutzername").ToString
                        If Not PortingFromFramework.IsDBNull(dbReader.Item("startupSchema")) = True Then NewUser.startupSchema = dbReader.Item("startupSchema").ToString
                        If Not PortingFromFramework.IsDBNull(dbReader.Item("rightCalc")) = True Then NewUser.rightCalcView = Convert.ToInt32(dbReader.Item("rightCalc"))
                        ' DirectCast unboxes straight to clsUser.UserTyp. It succeeds only when
                        ' the stored value's type matches the enum's underlying type; otherwise it
                        ' throws and the method returns Nothing.
                        If Not PortingFromFramework.IsDBNull(dbReader.Item("rightConfig")) = True Then NewUser.rightConfigView = DirectCast(dbReader.Item("rightConfig"), clsUser.UserTyp)
                        If Not PortingFromFramework.IsDBNull(dbReader.Item("rightDK")) = True Then NewUser.rightDKView = Convert.ToInt32(dbReader.Item("rightDK"))
                        If Not PortingFromFramework.IsDBNull(dbReader.Item("rightRegeln")) = True Then NewUser.rightRegelView = Convert.ToInt32(dbReader.Item("rightRegeln"))
                        If Not PortingFromFramework.IsDBNull(dbReader.Item("rightUser")) = True Then NewUser.rightUserView = Convert.ToInt32(dbReader.Item("rightUser"))
                        If Not PortingFromFramework.IsDBNull(dbReader.Item("rightXAML")) = True Then NewUser.rightXAMLView = Convert.ToInt32(dbReader.Item("rightXAML"))
                        If Not PortingFromFramework.IsDBNull(dbReader.Item("UserXamlTag")) = True Then NewUser.UserXamlTag = dbReader.Item("UserXamlTag").ToString
                        ' The new user receives the stored hash, salt and iteration count read
                        ' from the row, not the entered password.
                        NewUser.SetPassword(hashFromDB)
                        NewUser.HashSalt = HashSalt
                        NewUser.HashIterations = HashIterations
                        Return NewUser
                    End If

                End If
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, dbReader)
        End Try
    End Function
    ''' <summary>
    ''' Writes a user. ID 0 inserts a new row without an ID; any other ID updates that row and, if
    ''' no row was updated, inserts one with that explicit ID. Returns 1 when the statements ran and
    ''' 0 after a logged exception.
    ''' </summary>
    Public Overrides Function schreibeUser(ByVal User As clsUser) As Integer
        Dim comm As New System.Data.SqlClient.SqlCommand
        Try
            comm.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            If User.ID = 0 Then
                comm.CommandText = "INSERT INTO TUser (benutzername,startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,PasswortHash,HashSalt,HashIterations) VALUES (@benutzername,@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations)"
            Else
                comm.CommandText = "UPDATE TUser SET benutzername=@benutzername, startupSchema=@startupSchema, rightConfig=@rightConfig,rightUser=@rightUser,rightRegeln=@rightRegeln,rightXAML=@rightXAML,rightDK=@rightDK,rightCalc=@rightCalc,UserXamlTag=@UserXamlTag,PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations where ID=@ID"
            End If
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@Benutzername", User.Benutzername)
            comm.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            comm.Parameters.AddWithValue("@rightConfig", User.rightConfigView)
            comm.Parameters.AddWithValue("@rightUser", User.rightUserView)
            comm.Parameters.AddWithValue("@rightRegeln", User.rightRegelView)
            comm.Parameters.AddWithValue("@rightXAML", User.rightXAMLView)
            comm.Parameters.AddWithValue("@rightDK", User.rightDKView)
            comm.Parameters.AddWithValue("@rightCalc", User.rightCalcView)
            comm.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            comm.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            comm.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            comm.Parameters.AddWithValue("@HashIterations", User.HashIterations)
            ' @ID is added only for the update path; the first INSERT does not reference it.
            If User.ID <> 0 Then comm.Parameters.AddWithValue("@ID", User.ID)

            If User.ID <> 0 Then
                ' The fallback INSERT reuses the same parameter collection, @ID included; only
                ' CommandText changes. E.g. for ID 42 with no such row, the UPDATE affects 0 rows,
                ' so a row with ID 42 is inserted.
                If comm.ExecuteNonQuery = 0 Then
                    ' User nicht vorhanden ist die ID mitgegeben worden 
                    comm.CommandText = "INSERT INTO TUser (benutzername,startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,PasswortHash,HashSalt,HashIterations,ID) VALUES (@benutzername,@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations,@ID)"
                    comm.ExecuteNonQuery()
                End If
            Else
                comm.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(comm.Connection, comm, Nothing)
        End Try
        ' Reached only through the Catch block, because the Try block returns 1.
        Return 0
    End Function

End Class
