' Loads SNMP manager settings and user accounts from the Firebird configuration database, and
' writes and deletes user rows there. Each method opens its own connection through
' GetNewFBConnection and runs one parameterized command, or an UPDATE followed by a fallback
' INSERT. It then hands the connection, command and reader to ReleaseFBObjects in its Finally
' block, so that call runs whether the command succeeded or threw. readConfigSNMP drives the two
' address readers once per manager row, and those readers attach a DK object looked up in
' _newDataConfigCache, which therefore has to hold its entries before the configuration is read.
' No exception leaves these methods: each one passes it to LogError and answers with Nothing, 0,
' 0L or False instead.
Imports PelnoVia
Imports System.Data
Imports FirebirdSql.Data.FirebirdClient
Imports Newtonsoft.Json
Imports FirebirdSql.Data.Isql
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Threading

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

#Region "Members"


#End Region 'Members

#Region "ReadConfig"


    ''' <summary>
    ''' Liest die SNMP-Konfiguration
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function readConfigSNMP() As ObservableCollection(Of clsConfigSNMPManager)
        ' Declared outside the Try so the Finally block can hand it to ReleaseFBObjects even when
        ' ExecuteReader never ran and it is still Nothing.
        Dim readerConfigSNMP As FbDataReader = Nothing
        ' Created before the Try, so a table without rows still yields an empty collection rather
        ' than Nothing.
        Dim mylist As New ObservableCollection(Of clsConfigSNMPManager)
        Dim FBcmdreadConfigSNMP As New FbCommand

        Try
            'Request data from TConfigSNMP
            FBcmdreadConfigSNMP.CommandText = "SELECT * FROM TConfigSNMP ORDER BY id"
            ' The command gets a fresh configuration connection; the Finally block releases it
            ' through the command's Connection property, so the connection has to stay attached to
            ' the command.
            FBcmdreadConfigSNMP.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            FBcmdreadConfigSNMP.Parameters.Clear()
            readerConfigSNMP = FBcmdreadConfigSNMP.ExecuteReader()

            ' One clsConfigSNMPManager per TConfigSNMP row, in ascending id order. A NULL column
            ' leaves the matching property at its default instead of failing the row.
            While readerConfigSNMP.Read()
                Dim newConfig As New clsConfigSNMPManager

                If Not IsDBNull(readerConfigSNMP("sname")) Then
                    newConfig.SName = readerConfigSNMP("sname").ToString
                End If
                If Not IsDBNull(readerConfigSNMP("bez")) Then
                    newConfig.Bez = readerConfigSNMP("bez").ToString
                End If
                If Not IsDBNull(readerConfigSNMP("ip")) Then
                    newConfig.IPadresse = readerConfigSNMP("ip").ToString
                End If
                If Not IsDBNull(readerConfigSNMP("port")) Then
                    ' Port, Aktiv, Interval and Timeout are assigned from the raw Object, relying
                    ' on VB's implicit conversion to the property type; a value that cannot
                    ' convert throws and aborts the whole read, not just this row.
                    newConfig.Port = readerConfigSNMP("port")
                End If
                If Not IsDBNull(readerConfigSNMP("community")) Then
                    newConfig.Community = readerConfigSNMP("community").ToString
                End If
                If Not IsDBNull(readerConfigSNMP("version")) Then
                    newConfig.Version = readerConfigSNMP("version").ToString
                End If
                If Not IsDBNull(readerConfigSNMP("active")) Then
                    newConfig.Aktiv = readerConfigSNMP("active")
                End If
                If Not IsDBNull(readerConfigSNMP("interval")) Then
                    newConfig.Interval = readerConfigSNMP("interval")
                End If
                If Not IsDBNull(readerConfigSNMP("timeout")) Then
                    newConfig.Timeout = readerConfigSNMP("timeout")
                End If

                ' The address lists are fetched per manager by its SName with two further queries,
                ' each on its own connection, while this reader is still open; n managers cost 1 +
                ' 2n queries, e.g. 3 managers cost 7. A failed sub-read returns Nothing, so
                ' ReadAddrs or WriteAddrs can be Nothing while the manager is still added.
                newConfig.ReadAddrs = readConfigSNMPReadAdd(newConfig.SName)
                newConfig.WriteAddrs = readConfigSNMPWriteAdd(newConfig.SName)

                mylist.Add(newConfig)
            End While

            readConfigSNMP = mylist
        Catch ex As Exception
            LogError(ex, True, False)
            ' Nothing marks a read that failed and was logged, while an empty collection means no
            ' rows, so callers have to tell the two apart.
            readConfigSNMP = Nothing
        Finally
            ReleaseFBObjects(FBcmdreadConfigSNMP.Connection, FBcmdreadConfigSNMP, readerConfigSNMP)
        End Try
    End Function

    ''' <summary>
    ''' Returns the read addresses of one manager, matched by refsname; an unknown name yields an
    ''' empty collection and a failed query yields Nothing.
    ''' </summary>
    Public Overrides Function readConfigSNMPReadAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim readerConfigSNMPRead As FbDataReader = Nothing
        Dim mylist As New ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim FBcmdreadConfigSNMPRead As New FbCommand

        Try
            'Request data from TConfigSNMPReadAddr
            FBcmdreadConfigSNMPRead.CommandText = "SELECT * FROM TConfigSNMPReadAddr WHERE refsname = @sname"
            FBcmdreadConfigSNMPRead.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            FBcmdreadConfigSNMPRead.Parameters.Clear()
            ' refsname is bound as a parameter, not concatenated into the SQL text, so a name
            ' containing quotes is matched literally.
            FBcmdreadConfigSNMPRead.Parameters.AddWithValue("@sname", refsname)
            readerConfigSNMPRead = FBcmdreadConfigSNMPRead.ExecuteReader()

            While readerConfigSNMPRead.Read()
                Dim newConfig As New clsConfigSNMPManagerItem

                If Not IsDBNull(readerConfigSNMPRead("refsname")) Then
                    newConfig.RefSName = readerConfigSNMPRead("refsname").ToString
                End If
                If Not IsDBNull(readerConfigSNMPRead("dk")) Then
                    newConfig.DKName = readerConfigSNMPRead("dk").ToString
                End If
                If Not IsDBNull(readerConfigSNMPRead("Oid")) Then
                    newConfig.Oid = readerConfigSNMPRead("oid").ToString
                End If
                ' Cyclesinterval, Timeout and Teiler go through the same implicit Object
                ' conversion as the manager's numeric fields.
                If Not IsDBNull(readerConfigSNMPRead("cyclesinterval")) Then
                    newConfig.Cyclesinterval = readerConfigSNMPRead("cyclesinterval")
                End If
                If Not IsDBNull(readerConfigSNMPRead("timeout")) Then
                    newConfig.Timeout = readerConfigSNMPRead("timeout")
                End If
                If Not IsDBNull(readerConfigSNMPRead("teiler")) Then
                    newConfig.Teiler = readerConfigSNMPRead("teiler")
                End If

                ' DK is resolved from the in-memory _newDataConfigCache by DKName, not from the
                ' database, so the result depends on what the cache holds at the moment of this
                ' call; when DKName is not a key there, DK is left without a cached object.
                _newDataConfigCache.TryGetValue(newConfig.DKName, newConfig.DK)

                mylist.Add(newConfig)
            End While

            readConfigSNMPReadAdd = mylist
        Catch ex As Exception
            LogError(ex, True, False)
            readConfigSNMPReadAdd = Nothing
        Finally
            ReleaseFBObjects(FBcmdreadConfigSNMPRead.Connection, FBcmdreadConfigSNMPRead, readerConfigSNMPRead)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as readConfigSNMPReadAdd against TConfigSNMPWriteAddr, but write entries carry
    ''' only dk, oid and teiler besides the reference name, so Cyclesinterval and Timeout keep their
    ''' defaults.
    ''' </summary>
    Public Overrides Function readConfigSNMPWriteAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim readerConfigSNMPWrite As FbDataReader = Nothing
        Dim mylist As New ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim FBcmdreadConfigSNMPWrite As New FbCommand

        Try
            'Request data from TConfigSNMPWriteAddr
            FBcmdreadConfigSNMPWrite.CommandText = "SELECT * FROM TConfigSNMPWriteAddr WHERE refsname = @sname"
            FBcmdreadConfigSNMPWrite.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            FBcmdreadConfigSNMPWrite.Parameters.Clear()
            FBcmdreadConfigSNMPWrite.Parameters.AddWithValue("@sname", refsname)
            readerConfigSNMPWrite = FBcmdreadConfigSNMPWrite.ExecuteReader()

            While readerConfigSNMPWrite.Read()
                Dim newConfig As New clsConfigSNMPManagerItem

                If Not IsDBNull(readerConfigSNMPWrite("refsname")) Then
                    newConfig.RefSName = readerConfigSNMPWrite("refsname").ToString
                End If
                If Not IsDBNull(readerConfigSNMPWrite("dk")) Then
                    newConfig.DKName = readerConfigSNMPWrite("dk").ToString
                End If
                If Not IsDBNull(readerConfigSNMPWrite("Oid")) Then
                    newConfig.Oid = readerConfigSNMPWrite("oid").ToString
                End If
                If Not IsDBNull(readerConfigSNMPWrite("teiler")) Then
                    newConfig.Teiler = readerConfigSNMPWrite("teiler")
                End If

                ' Same cache lookup as for read addresses, so a read item and a write item naming
                ' the same dk end up with the same cached entry.
                _newDataConfigCache.TryGetValue(newConfig.DKName, newConfig.DK)

                mylist.Add(newConfig)
            End While

            readConfigSNMPWriteAdd = mylist
        Catch ex As Exception
            LogError(ex, True, False)
            readConfigSNMPWriteAdd = Nothing
        Finally
            ReleaseFBObjects(FBcmdreadConfigSNMPWrite.Connection, FBcmdreadConfigSNMPWrite, readerConfigSNMPWrite)
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the row whose Benutzername and PasswortHash both equal the given user's
    ''' values, comparing the stored hash directly with no salt or iteration step.
    ''' </summary>
    Public Overrides Function UserLogin(USER As clsUser) As Long
        ' Starts at 0 so that every failure path falls through to returning 0.
        Dim userID As Long = 0
        Dim FBcmdreadUser As New FbCommand
        Try
            FBcmdreadUser.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            FBcmdreadUser.CommandText = "SELECT ID FROM TUser WHERE Benutzername=@Benutzername AND PasswortHash=@PasswortHash"
            FBcmdreadUser.Parameters.Clear()
            FBcmdreadUser.Parameters.AddWithValue("@Benutzername", USER.Benutzername)
            FBcmdreadUser.Parameters.AddWithValue("@PasswortHash", USER.PasswortHash)
            ' ExecuteScalar yields Nothing when no row matches, and Convert.ToInt64(Nothing) is 0,
            ' so a wrong name or hash gives 0, the same as a logged exception; e.g. an unknown
            ' name gives 0, a match on row 17 gives 17.
            userID = Convert.ToInt64(FBcmdreadUser.ExecuteScalar)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Nothing is passed for the reader because a scalar command opens none.
            ReleaseFBObjects(FBcmdreadUser.Connection, FBcmdreadUser, Nothing)
        End Try
        Return userID
    End Function

    ''' <summary>
    ''' Verifies a plain-text password against the stored salted hash and, on success, returns the
    ''' user row as a clsUser; a mismatch, an unknown name or an error gives Nothing.
    ''' </summary>
    Public Overrides Function UserLoginWithUserReturning(ByVal Benutzername As String, ByVal Passwort As String) As clsUser
        Dim returnUSER As clsUser = Nothing
        Dim FBcmdreadUser As New FbCommand
        Dim FBreaderUser As FbDataReader = Nothing
        Try
            FBcmdreadUser.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)

            ' Looks up by name only, because the hash has to be recomputed in code with this row's
            ' own salt and iteration count.
            FBcmdreadUser.CommandText = "SELECT * FROM TUser WHERE Benutzername=@Benutzername"
            FBcmdreadUser.Parameters.Clear()
            FBcmdreadUser.Parameters.AddWithValue("@Benutzername", Benutzername)
            FBreaderUser = FBcmdreadUser.ExecuteReader()

            ' Only the first returned row is examined, and a row with a NULL PasswortHash counts
            ' as a failed login.
            If FBreaderUser.Read() AndAlso Not IsDBNull(FBreaderUser("PasswortHash")) Then
                Dim dbHash As Byte() = FBreaderUser("PasswortHash")
                ' HashSalt and HashIterations are read without NULL checks; a NULL there throws an
                ' InvalidCastException inside the Try, which is logged and also ends in Nothing.
                Dim dbSalt As Byte() = FBreaderUser("HashSalt")
                Dim dbIter As Integer = Convert.ToInt32(FBreaderUser("HashIterations"))

                ' Hashes the UTF-8 password bytes with the stored salt and iteration count, asking
                ' for exactly dbHash.Length bytes so that the comparison below is between arrays
                ' of equal length; e.g. a 32-byte stored hash makes GenerateHash produce 32 bytes.
                Dim pwHash As Byte() = SiMonUserCrypt.GenerateHash(System.Text.Encoding.UTF8.GetBytes(Passwort), dbSalt, dbIter, dbHash.Length)

                ' SequenceEqual compares element by element, so the clsUser is built only when
                ' every byte matches.
                If dbHash.SequenceEqual(pwHash) Then
                    Dim user As New clsUser
                    user.ID = Convert.ToInt32(FBreaderUser("ID"))
                    If Not IsDBNull(FBreaderUser("Benutzername")) Then
                        user.Benutzername = FBreaderUser("Benutzername").ToString
                    End If
                    If Not IsDBNull(FBreaderUser("startupSchema")) Then
                        user.startupSchema = FBreaderUser("startupSchema").ToString
                    End If
                    ' Each right column is copied only when it is non-NULL, keeping the clsUser
                    ' default otherwise; rightConfig is cast to clsUser.UserTyp while the other
                    ' rights are converted to Integer.
                    If Not IsDBNull(FBreaderUser("rightCalc")) Then
                        user.rightCalcView = Convert.ToInt32(FBreaderUser("rightCalc"))
                    End If
                    If Not IsDBNull(FBreaderUser("rightConfig")) Then
                        user.rightConfigView = DirectCast(FBreaderUser("rightConfig"), clsUser.UserTyp)
                    End If
                    If Not IsDBNull(FBreaderUser("rightDK")) Then
                        user.rightDKView = Convert.ToInt32(FBreaderUser("rightDK"))
                    End If
                    If Not IsDBNull(FBreaderUser("rightRegeln")) Then
                        user.rightRegelView = Convert.ToInt32(FBreaderUser("rightRegeln"))
                    End If
                    If Not IsDBNull(FBreaderUser("rightUser")) Then
                        user.rightUserView = Convert.ToInt32(FBreaderUser("rightUser"))
                    End If
                    If Not IsDBNull(FBreaderUser("rightXAML")) Then
                        user.rightXAMLView = Convert.ToInt32(FBreaderUser("rightXAML"))
                    End If
                    If Not IsDBNull(FBreaderUser("UserXamlTag")) Then
                        user.UserXamlTag = FBreaderUser("UserXamlTag").ToString
                    End If
                    ' The stored hash, salt and iteration count are carried onto the returned
                    ' object, so a later save through schreibeUser writes the same salt and
                    ' iteration count back.
                    user.SetPassword(dbHash)
                    user.HashSalt = dbSalt
                    user.HashIterations = dbIter

                    returnUSER = user
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(FBcmdreadUser.Connection, FBcmdreadUser, FBreaderUser)
        End Try
        Return returnUSER
    End Function

#End Region 'ReadConfig

#Region "Write/Insert"

    ''' <summary>
    ''' Saves every user column and returns 1, or 0 after a logged exception. ID 0 means a new row,
    ''' inserted without an ID column; any other ID updates that row and, when none matches, inserts
    ''' it with that explicit ID.
    ''' </summary>
    Public Overrides Function schreibeUser(User As clsUser) As Integer
        Dim FBcmdWriteUser As FbCommand = New FbCommand
        Try
            FBcmdWriteUser.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            If User.ID = 0 Then
                FBcmdWriteUser.CommandText = "INSERT INTO TUser (benutzername,startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,PasswortHash,HashSalt,HashIterations) " & _
                                             "VALUES (@benutzername,@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations)"
            Else
                FBcmdWriteUser.CommandText = "UPDATE TUser SET benutzername=@benutzername, startupSchema=@startupSchema, " & _
                                             "rightConfig=@rightConfig,rightUser=@rightUser,rightRegeln=@rightRegeln,rightXAML=@rightXAML,rightDK=@rightDK,rightCalc=@rightCalc,UserXamlTag=@UserXamlTag," & _
                                             "PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations where ID=@ID"
            End If
            FBcmdWriteUser.Parameters.Clear()
            FBcmdWriteUser.Parameters.AddWithValue("@Benutzername", User.Benutzername)
            FBcmdWriteUser.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            FBcmdWriteUser.Parameters.AddWithValue("@rightConfig", User.rightConfigView)
            FBcmdWriteUser.Parameters.AddWithValue("@rightUser", User.rightUserView)
            FBcmdWriteUser.Parameters.AddWithValue("@rightRegeln", User.rightRegelView)
            FBcmdWriteUser.Parameters.AddWithValue("@rightXAML", User.rightXAMLView)
            FBcmdWriteUser.Parameters.AddWithValue("@rightDK", User.rightDKView)
            FBcmdWriteUser.Parameters.AddWithValue("@rightCalc", User.rightCalcView)
            FBcmdWriteUser.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            FBcmdWriteUser.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            FBcmdWriteUser.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            FBcmdWriteUser.Parameters.AddWithValue("@HashIterations", User.HashIterations)
            ' @ID is added only for a nonzero ID because the ID-less INSERT text has no such
            ' parameter; the fallback INSERT below reuses this same parameter set, including @ID.
            If User.ID <> 0 Then
                FBcmdWriteUser.Parameters.AddWithValue("@ID", User.ID)
            End If
            If User.ID <> 0 Then
                ' ExecuteNonQuery returns the number of affected rows, and 0 means the ID does not
                ' exist yet. Example: saving a user with ID 42 into a table without row 42 updates
                ' nothing, then inserts a row whose ID is 42.
                If FBcmdWriteUser.ExecuteNonQuery() = 0 Then
                    FBcmdWriteUser.CommandText = "INSERT INTO TUser (benutzername,startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,PasswortHash,HashSalt,HashIterations,ID) " & _
                                                 "VALUES (@benutzername,@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations,@ID)"
                    FBcmdWriteUser.ExecuteNonQuery()
                End If
            Else
                FBcmdWriteUser.ExecuteNonQuery()
            End If
            ' Reached on the insert, update and fallback paths alike, so the return value does not
            ' show which one ran.
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(FBcmdWriteUser.Connection, FBcmdWriteUser, Nothing)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Upsert keyed on benutzername instead of ID: the UPDATE never changes the name, and the
    ''' clsUser's ID is neither read nor written.
    ''' </summary>
    Public Overrides Function schreibeUserByUsername(User As clsUser) As Integer
        Dim FBcmdWriteUser As FbCommand = New FbCommand

        Try
            FBcmdWriteUser.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            FBcmdWriteUser.CommandText = "UPDATE TUser SET startupSchema=@startupSchema, " & _
                                         "rightConfig=@rightConfig,rightUser=@rightUser,rightRegeln=@rightRegeln,rightXAML=@rightXAML,rightDK=@rightDK,rightCalc=@rightCalc,UserXamlTag=@UserXamlTag," & _
                                         "PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations where benutzername=@benutzername"

            FBcmdWriteUser.Parameters.Clear()
            FBcmdWriteUser.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            FBcmdWriteUser.Parameters.AddWithValue("@rightConfig", User.rightConfigView)
            FBcmdWriteUser.Parameters.AddWithValue("@rightUser", User.rightUserView)
            FBcmdWriteUser.Parameters.AddWithValue("@rightRegeln", User.rightRegelView)
            FBcmdWriteUser.Parameters.AddWithValue("@rightXAML", User.rightXAMLView)
            FBcmdWriteUser.Parameters.AddWithValue("@rightDK", User.rightDKView)
            FBcmdWriteUser.Parameters.AddWithValue("@rightCalc", User.rightCalcView)
            FBcmdWriteUser.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            FBcmdWriteUser.Parameters.AddWithValue("@benutzername", User.Benutzername)
            FBcmdWriteUser.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            FBcmdWriteUser.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            FBcmdWriteUser.Parameters.AddWithValue("@HashIterations", User.HashIterations)

            ' The UPDATE hits every row carrying this name. Only when none matches is a new row
            ' inserted, reusing the parameters already bound, including @benutzername.
            If FBcmdWriteUser.ExecuteNonQuery() = 0 Then
                FBcmdWriteUser.CommandText = "INSERT INTO TUser (startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,benutzername,PasswortHash,HashSalt,HashIterations) " & _
                                             "VALUES (@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@benutzername,@PasswortHash,@HashSalt,@HashIterations)"
                FBcmdWriteUser.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(FBcmdWriteUser.Connection, FBcmdWriteUser, Nothing)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Writes only name, startup schema, XAML tag and the hash fields, leaving the right columns
    ''' out of both statements, and returns the id produced by RETURNING.
    ''' </summary>
    Public Overrides Function schreibeUserIDRet(User As clsUser) As Long
        Dim FBcmdWriteUser As FbCommand = New FbCommand

        Try
            FBcmdWriteUser.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ' An insert does not supply the right columns, so the new row gets whatever values the
            ' table provides for them; an update leaves the existing rights untouched.
            If User.ID = 0 Then
                FBcmdWriteUser.CommandText = "INSERT INTO TUser (benutzername,startupSchema,UserXamlTag,PasswortHash,HashSalt,HashIterations) " & _
                                             "VALUES (@benutzername,@startupSchema,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations) RETURNING id"
            Else
                FBcmdWriteUser.CommandText = "UPDATE TUser SET benutzername=@benutzername, startupSchema=@startupSchema," & _
                                             "UserXamlTag=@UserXamlTag,PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations " & _
                                             "where ID=@ID RETURNING id"
            End If
            FBcmdWriteUser.Parameters.Clear()
            FBcmdWriteUser.Parameters.AddWithValue("@Benutzername", User.Benutzername)
            FBcmdWriteUser.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            FBcmdWriteUser.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            FBcmdWriteUser.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            FBcmdWriteUser.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            FBcmdWriteUser.Parameters.AddWithValue("@HashIterations", User.HashIterations)
            If User.ID <> 0 Then
                FBcmdWriteUser.Parameters.AddWithValue("@ID", User.ID)
            End If
            ' ExecuteScalar reads the RETURNING id. A missing result becomes 0 through
            ' Convert.ToInt64(Nothing), and DBNull throws into the Catch, which also returns 0L,
            ' so 0 is the only failure value callers see.
            Return Convert.ToInt64(FBcmdWriteUser.ExecuteScalar)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(FBcmdWriteUser.Connection, FBcmdWriteUser, Nothing)
        End Try
        Return 0L
    End Function

#End Region 'Write/Insert

#Region "Read"

#End Region 'Read

#Region "Delete"

    ''' <summary>
    ''' True only means the DELETE ran without an exception; it is also returned when no row had
    ''' that ID. False follows a logged failure.
    ''' </summary>
    Public Overrides Function DeleteUserByID(ID As Long) As Boolean
        Dim cmdDeleteUser As FbCommand = New FbCommand
        Try
            cmdDeleteUser.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmdDeleteUser.CommandText = "DELETE FROM TUser WHERE ID=@ID"
            cmdDeleteUser.Parameters.Clear()
            cmdDeleteUser.Parameters.AddWithValue("@ID", ID)
            cmdDeleteUser.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmdDeleteUser.Connection, cmdDeleteUser, Nothing)
        End Try
        Return False
    End Function

#End Region 'Delete

#Region "Copy"

#End Region 'Copy

End Class
