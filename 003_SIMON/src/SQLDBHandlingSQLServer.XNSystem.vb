' Stores and reads users, web schemas and key/value system settings in SQL Server. Each method
' opens its own connection through GetNewSqlConnection, runs parameterized commands, and hands
' connection, command and reader to ReleaseSQLObjects in its Finally block. Most write methods are
' upserts: they run an UPDATE keyed by name, and if no row is affected they run an INSERT with the
' same parameters. Exceptions are logged through LogError and replaced by a neutral result such as
' 0, False, an empty object or the default value. The settings table name comes from
' getXNSystemNameByConnType, so the same settings methods work against whichever database ConnType
' selects.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Security.Cryptography
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports PelnoVia
Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase
    ''' <summary>
    ''' Upsert keyed by benutzername that writes all rights, the XAML tag and the password hash
    ''' data; returns 1 when both steps run without error and 0 after a logged exception.
    ''' </summary>
    Public Overrides Function schreibeUserByUsername(User As clsUser) As Integer
        Dim MyConnection As SqlConnection
        Dim cmd As New SqlCommand
        Try
            MyConnection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.Connection = MyConnection
            ' SqlCommand binds parameters by name, so the order of the AddWithValue calls below
            ' does not need to match the order of columns in the statement.
            cmd.CommandText = "UPDATE TUser SET startupSchema=@startupSchema, rightConfig=@rightConfig,rightUser=@rightUser,rightRegeln=@rightRegeln,rightXAML=@rightXAML,rightDK=@rightDK,rightCalc=@rightCalc,UserXamlTag=@UserXamlTag,PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations where benutzername=@benutzername"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            cmd.Parameters.AddWithValue("@rightConfig", User.rightConfigView)
            cmd.Parameters.AddWithValue("@rightUser", User.rightUserView)
            cmd.Parameters.AddWithValue("@rightRegeln", User.rightRegelView)
            cmd.Parameters.AddWithValue("@rightXAML", User.rightXAMLView)
            cmd.Parameters.AddWithValue("@rightDK", User.rightDKView)
            cmd.Parameters.AddWithValue("@rightCalc", User.rightCalcView)
            cmd.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            cmd.Parameters.AddWithValue("@benutzername", User.Benutzername)
            cmd.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            cmd.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            cmd.Parameters.AddWithValue("@HashIterations", User.HashIterations)
            ' ExecuteNonQuery returns the number of rows affected. For example, if no row has
            ' benutzername "meier", the UPDATE affects 0 rows and the user is inserted instead.
            If (cmd.ExecuteNonQuery() = 0) Then

                ' The parameter collection is kept from the UPDATE. Every parameter the INSERT
                ' names is already present, so only the command text changes.
                cmd.CommandText = "INSERT INTO TUser (startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,benutzername,PasswortHash,HashSalt,HashIterations) VALUES (@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@benutzername,@PasswortHash,@HashSalt,@HashIterations)"
                cmd.ExecuteNonQuery()
            End If
            Return (1)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return (0)
    End Function


    ''' <summary>
    ''' Inserts when User.ID is 0 and otherwise updates the row with that ID, returning the row's ID
    ''' from the OUTPUT clause. Only name, startup schema, XAML tag and hash fields are written;
    ''' rights columns are left as they are. A return of 0 after an exception looks the same as the
    ''' ID of an unsaved user.
    ''' </summary>
    Public Overrides Function schreibeUserIDRet(User As clsUser) As Long
        Dim MyConnection As SqlConnection
        Dim cmd As New SqlCommand
        Try
            MyConnection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.Connection = MyConnection
            If User.ID = 0 Then
                cmd.CommandText = "INSERT INTO TUser (benutzername,startupSchema,UserXamlTag,PasswortHash,HashSalt,HashIterations) OUTPUT INSERTED.ID VALUES (@benutzername,@startupSchema,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations)"
            Else
                ' In an UPDATE, OUTPUT INSERTED.ID yields the value after the update. If no row
                ' has this ID, no row is output, ExecuteScalar returns Nothing and Convert.ToInt64
                ' turns that into 0.
                cmd.CommandText = "UPDATE TUser SET benutzername=@benutzername, startupSchema=@startupSchema,UserXamlTag=@UserXamlTag,PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations OUTPUT INSERTED.ID where ID=@ID"
            End If

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Benutzername", User.Benutzername)
            cmd.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            cmd.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            cmd.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            cmd.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            cmd.Parameters.AddWithValue("@HashIterations", User.HashIterations)
            ' @ID is added only on the update path, because only the UPDATE text refers to it.
            If Not User.ID = 0 Then
                cmd.Parameters.AddWithValue("@ID", User.ID)
            End If
            Return (Convert.ToInt64(cmd.ExecuteScalar()))
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return (0)
    End Function

    ''' <summary>
    ''' Returns True whenever the DELETE runs, even if no row had this ID; False means an exception
    ''' was logged.
    ''' </summary>
    Public Overrides Function DeleteUserByID(ID As Long) As Boolean
        Dim MyConnection As SqlConnection
        Dim cmd As New SqlCommand
        Try
            MyConnection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.Connection = MyConnection
            cmd.CommandText = "DELETE FROM TUser WHERE ID=@ID"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            cmd.ExecuteNonQuery()
            Return (True)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return (False)
    End Function

    ''' <summary>
    ''' Returns every user ordered by benutzername. A column that is NULL leaves the clsUser default
    ''' for that property. If an exception occurs mid-read, the rows already added are still
    ''' returned.
    ''' </summary>
    Public Overrides Function LoadUser(Optional Upload As Boolean = False) As ObservableCollection(Of clsUser)
        Dim retVal As New ObservableCollection(Of clsUser)
        Dim Cmd As New SqlCommand
        Dim rdr As SqlDataReader = Nothing
        Try
            Cmd.CommandText = "SELECT * FROM TUser"

            Cmd.CommandText = Cmd.CommandText & " ORDER BY benutzername"

            Cmd.Parameters.Clear()
            Cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            rdr = Cmd.ExecuteReader
            Dim tmpObj As New clsUser
            While rdr.Read
                ' A new instance is needed for each row; reusing one object would fill the
                ' collection with the same reference many times.
                tmpObj = New clsUser
                tmpObj.ID = Convert.ToInt32(rdr("ID"))
                If Not IsDBNull(rdr("Benutzername")) Then tmpObj.Benutzername = rdr("Benutzername").ToString
                If Not IsDBNull(rdr("startupSchema")) Then tmpObj.startupSchema = rdr("startupSchema").ToString
                If Not IsDBNull(rdr("rightCalc")) Then tmpObj.rightCalcView = Convert.ToInt32(rdr("rightCalc"))

                If Not IsDBNull(rdr("rightConfig")) Then tmpObj.rightConfigView = DirectCast(rdr("rightConfig"), clsUser.UserTyp)
                If Not IsDBNull(rdr("rightDK")) Then tmpObj.rightDKView = Convert.ToInt32(rdr("rightDK"))
                If Not IsDBNull(rdr("rightRegeln")) Then tmpObj.rightRegelView = Convert.ToInt32(rdr("rightRegeln"))
                If Not IsDBNull(rdr("rightUser")) Then tmpObj.rightUserView = Convert.ToInt32(rdr("rightUser"))
                If Not IsDBNull(rdr("rightXAML")) Then tmpObj.rightXAMLView = Convert.ToInt32(rdr("rightXAML"))
                If Not IsDBNull(rdr("UserXamlTag")) Then tmpObj.UserXamlTag = rdr("UserXamlTag").ToString
                ' The hash and salt columns are cast directly to byte arrays, so the stored column
                ' type must be binary. Otherwise the cast throws and loading stops at that row.
                If Not IsDBNull(rdr("PasswortHash")) Then tmpObj.PasswortHash = DirectCast(rdr("PasswortHash"), Byte())
                If Not IsDBNull(rdr("HashSalt")) Then tmpObj.HashSalt = DirectCast(rdr("HashSalt"), Byte())
                If Not IsDBNull(rdr("HashIterations")) Then tmpObj.HashIterations = Convert.ToInt32(rdr("HashIterations"))


                retVal.Add(tmpObj)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, rdr)
        End Try
        Return (retVal)
    End Function

    ''' <summary>
    ''' Removes every schema row with this sName; True unless an exception was logged.
    ''' </summary>
    Public Overrides Function DeleteWWWSchemaBySName(sName As String) As Boolean
        Dim MyConnection As SqlConnection
        Dim cmd As New SqlCommand
        Try
            MyConnection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.Connection = MyConnection
            cmd.CommandText = "DELETE FROM TWWWSchema WHERE sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.ExecuteNonQuery()
            Return (True)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return (False)
    End Function

    ''' <summary>
    ''' Returns an empty clsWWWSchema when no row matches. If several rows share the sName, each row
    ''' overwrites the fields, so the last row read wins.
    ''' </summary>
    Public Overrides Function LoadWWWSchemataBySName(sName As String) As clsWWWSchema
        Dim retVal As New clsWWWSchema
        Dim Cmd As New SqlCommand
        Dim rdr As SqlDataReader = Nothing
        Try
            Cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            Cmd.CommandText = "Select * FROM TWWWSchema where sName=@sName"
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@sName", sName)
            rdr = Cmd.ExecuteReader
            Do While rdr.Read
                If Not IsDBNull(rdr("ID")) Then retVal.ID = Convert.ToInt64(rdr("ID"))
                If Not IsDBNull(rdr("Bez")) Then retVal.bez = rdr("Bez").ToString
                If Not IsDBNull(rdr("sName")) Then retVal.sName = rdr("sName").ToString
                If Not IsDBNull(rdr("bHTML")) Then retVal.bHTML = rdr("bHTML").ToString
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, rdr)
        End Try
        Return (retVal)

    End Function

    ''' <summary>
    ''' Returns all web schemas ordered by Bez, one new clsWWWSchema per row; an ID that cannot be
    ''' converted throws and ends the read.
    ''' </summary>
    Public Overrides Function LoadWWWSchemata(Optional isOnline As Boolean = False) As ObservableCollection(Of clsWWWSchema)
        Dim retVal As New ObservableCollection(Of clsWWWSchema)
        Dim Cmd As New SqlCommand
        Dim rdr As SqlDataReader = Nothing
        Try
            Cmd.CommandText = "Select * FROM TWWWSchema"

            Cmd.CommandText = Cmd.CommandText & " ORDER BY Bez"

            Cmd.Parameters.Clear()
            Cmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            rdr = Cmd.ExecuteReader
            Dim tmpObj As New clsWWWSchema
            Do While rdr.Read
                tmpObj = New clsWWWSchema
                tmpObj.ID = Convert.ToInt32(rdr("ID"))
                If Not IsDBNull(rdr("Bez")) Then tmpObj.bez = rdr("Bez").ToString
                If Not IsDBNull(rdr("sName")) Then tmpObj.sName = rdr("sName").ToString
                If Not IsDBNull(rdr("bHTML")) Then tmpObj.bHTML = rdr("bHTML").ToString
                retVal.Add(tmpObj)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, rdr)
        End Try
        Return (retVal)

    End Function

    ''' <summary>
    ''' Upsert keyed by sName; only bez and bHTML change on update, and a zero row count triggers
    ''' the INSERT with the same three parameters.
    ''' </summary>
    Public Overrides Function schreibeWWWSchema(Schema As clsWWWSchema) As Integer
        Dim MyConnection As SqlConnection
        Dim cmd As New SqlCommand
        Try
            MyConnection = GetNewSqlConnection(DBConnectionType.ConfigConnection)

            cmd.Connection = MyConnection
            cmd.CommandText = "UPDATE TWWWSchema SET bez=@bez, bHTML=@bHTML  where sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@bez", Schema.bez)
            cmd.Parameters.AddWithValue("@bHTML", Schema.bHTML)
            cmd.Parameters.AddWithValue("@sName", Schema.sName)
            If (cmd.ExecuteNonQuery() = 0) Then
                cmd.CommandText = "INSERT INTO TWWWSchema (bez,bHTML,sName) VALUES (@bez,@bHTML,@sName)"
                cmd.ExecuteNonQuery()
            End If
            Return (1)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return (0)
    End Function

    ''' <summary>
    ''' Upsert of one setting keyed by bez in the table for the given connection type. The table
    ''' name is formatted into the text because SQL identifiers cannot be passed as parameters; the
    ''' values are still parameters.
    ''' </summary>
    Public Overrides Function schreibeXNSystem(xnSys As clsXNSystem, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Dim MyConnection As SqlConnection
        Dim cmd As New SqlCommand
        Try
            MyConnection = GetNewSqlConnection(ConnType)

            cmd.Connection = MyConnection
            cmd.CommandText = String.Format("UPDATE {0} SET werttext=@werttext, wertnr=@wertnr where bez=@bez", getXNSystemNameByConnType(ConnType))
            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@werttext", xnSys.WERTTEXT)
            cmd.Parameters.AddWithValue("@wertnr", xnSys.WERTNR)
            cmd.Parameters.AddWithValue("@bez", xnSys.BEZ)
            If (cmd.ExecuteNonQuery() = 0) Then
                cmd.CommandText = String.Format("INSERT INTO {0} (werttext,wertnr,bez) VALUES (@werttext,@wertnr,@bez)", getXNSystemNameByConnType(ConnType))
                cmd.ExecuteNonQuery()
            End If
            Return (1)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return (0)
    End Function

    ''' <summary>
    ''' Loads all rows of the settings table for ConnType. Entries whose BEZ appears in
    ''' XNSystemToCrypt are marked IsCrypted, and their values are passed on exactly as read from
    ''' the table.
    ''' </summary>
    Public Overrides Function LoadXNSystem(Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As ObservableCollection(Of clsXNSystem)
        Dim retVal As New ObservableCollection(Of clsXNSystem)
        Dim Cmd As New SqlCommand
        Dim rdr As SqlDataReader = Nothing
        Try
            Cmd.CommandText = String.Format("SELECT * FROM {0}", getXNSystemNameByConnType(ConnType))
            Cmd.Connection = GetNewSqlConnection(ConnType)
            rdr = Cmd.ExecuteReader
            Do While rdr.Read
                Dim tmpObj As New clsXNSystem
                tmpObj.ID = Convert.ToInt32(rdr("ID"))
                If Not IsDBNull(rdr("BEZ")) Then tmpObj.BEZ = rdr("BEZ").ToString
                If Not IsDBNull(rdr("WERTTEXT")) Then tmpObj.WERTTEXT = rdr("WERTTEXT").ToString
                If Not IsDBNull(rdr("WERTNR")) Then tmpObj.WERTNR = Convert.ToInt64(rdr("WERTNR"))
                If XNSystemToCrypt.Contains(tmpObj.BEZ) Then tmpObj.IsCrypted = True
                retVal.Add(tmpObj)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, rdr)
        End Try
        Return (retVal)
    End Function

    ''' <summary>
    ''' Reads a text setting and creates it on a miss. If no row exists for bez, a row with wertnr 0
    ''' and the default text is inserted and the default is returned. A stored NULL also returns the
    ''' default, but a stored empty string is returned as empty.
    ''' </summary>
    Public Overrides Function ReadTableXNSystemVarTXT(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As String
        Dim Cmd As New SqlCommand
        Dim rdr As SqlDataReader = Nothing
        Dim retVal As String = ""
        retVal = _defaultValue
        Try
            Cmd.Connection = GetNewSqlConnection(ConnType)
            Cmd.CommandText = String.Format("SELECT * from {0} WHERE bez=@bez", getXNSystemNameByConnType(ConnType))
            ' Nothing becomes an empty string, so the parameter always carries a string value.
            Cmd.Parameters.AddWithValue("@bez", If(_bez, ""))
            rdr = Cmd.ExecuteReader
            If Not rdr.HasRows Then
                ' The reader must be closed before the same connection can run the INSERT, since
                ' an open DataReader blocks other commands on that connection.
                ReleaseSQLObject(rdr)
                Cmd.CommandText = String.Format("INSERT INTO {0} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)", getXNSystemNameByConnType(ConnType))
                ' @bez is still in the collection from the SELECT, so only @wertText is added for
                ' the INSERT.
                Cmd.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))

                Cmd.ExecuteNonQuery()
                retVal = _defaultValue
            Else

                If rdr.Read Then

                    If Not IsDBNull(rdr("wertText")) Then
                        retVal = rdr("wertText").ToString
                    End If
                Else
                    ' This case is reached only if HasRows reported rows but Read found none; it
                    ' takes the same insert-the-default path as the no-rows case.
                    ReleaseSQLObject(rdr)
                    Cmd.CommandText = String.Format("INSERT INTO {0} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)", getXNSystemNameByConnType(ConnType))
                    Cmd.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))

                    Cmd.ExecuteNonQuery()
                    retVal = _defaultValue
                End If
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, rdr)
        End Try


        Return (retVal)
    End Function

    ''' <summary>
    ''' Read-only counterpart of ReadTableXNSystemVarTXT: a missing row inserts nothing. A NULL or
    ''' empty stored value falls back to the default; for example, a stored "" with default "x"
    ''' returns "x".
    ''' </summary>
    Public Overrides Function ReadFromXNSystem(_bez As String, Optional _defautlValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As String
        Dim Cmd As New SqlCommand
        Dim rdr As SqlDataReader = Nothing
        Dim retVal As String = _defautlValue
        Try
            Cmd.Connection = GetNewSqlConnection(ConnType)
            Cmd.CommandText = String.Format("SELECT * from {0} WHERE bez=@bez", getXNSystemNameByConnType(ConnType))
            Cmd.Parameters.AddWithValue("@bez", If(_bez, ""))
            rdr = Cmd.ExecuteReader
            If rdr.Read Then
                If Not IsDBNull(rdr("wertText")) Then
                    retVal = rdr("wertText").ToString
                End If
            End If
            If String.IsNullOrEmpty(retVal) Then
                retVal = _defautlValue
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, rdr)
        End Try

        Return (retVal)
    End Function

    ''' <summary>
    ''' Upsert of a setting's text via DoExecuteNonQuery, whose result is treated as the affected
    ''' row count. The INSERT sets only bez and werttext, so wertnr gets whatever the table
    ''' supplies. New parameter objects are built for the insert instead of reusing those of the
    ''' update.
    ''' </summary>
    Public Overrides Sub updatexnsystem(_name As String, _value As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection)
        Try
            If DoExecuteNonQuery(String.Format("UPDATE {0} SET wertText=@wertText WHERE bez=@bez", getXNSystemNameByConnType(ConnType)), ConnType, New List(Of DbParameter) From {New SqlParameter("@wertText", If(_value, "")), New SqlParameter("@bez", If(_name, ""))}) = 0 Then
                DoExecuteNonQuery(String.Format("INSERT INTO {0} (bez,werttext) VALUES (@bez,@wertText)", getXNSystemNameByConnType(ConnType)), ConnType, New List(Of DbParameter) From {New SqlParameter("@bez", If(_name, "")), New SqlParameter("@wertText", If(_value, ""))})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the 'version' row and returns 1 minus the rows updated: one row gives 0, a missing row
    ''' gives 1 (no row is inserted), and an exception gives -999. DBVersion is set and the change
    ''' logged whenever no exception occurs, even if no row matched.
    ''' </summary>
    Public Overrides Function setDBVersion(_newVersion As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Dim retVal As Integer = 1
        Try


            retVal = retVal - DoExecuteNonQuery(String.Format("UPDATE {0} SET wertText=@wertText WHERE bez='version'", getXNSystemNameByConnType(ConnType)), ConnType, New List(Of DbParameter) From {New SqlParameter("@wertText", If(_newVersion, ""))})
            DBVersion = _newVersion
            LogInfo(String.Format("Datenbankversion in dbtype {0} gesetzt: {1}", ConnType, _newVersion), True, True)
        Catch ex As Exception
            LogError(ex, True, False)
            retVal = -999
        End Try
        Return retVal
    End Function

End Class
