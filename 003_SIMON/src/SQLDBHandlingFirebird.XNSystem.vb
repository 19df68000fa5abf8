' Reads and writes a Firebird configuration database: user records with their rights and password
' hashes, HTML schemata stored by sName, and a key/value system table whose name depends on the
' connection type. Most methods open a fresh connection through GetNewFBConnection, run
' parameterized SQL and map reader columns onto model objects, checking each optional column for
' DBNull first. Exceptions are logged through LogError rather than thrown, so callers get empty
' objects, partial collections, defaults or 0 instead. Writes follow an update-then-insert
' pattern: an UPDATE runs first, and an INSERT follows only when no row was affected. Connection,
' command and reader are handed back through ReleaseFBObjects in Finally blocks.
Option Strict On
Imports System.Data
Imports FirebirdSql.Data.FirebirdClient
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

#Region "UserRights"
    ''' <summary>
    ''' Returns every user row ordered by benutzername, one new clsUser per row; a NULL in an
    ''' optional column leaves that property at its clsUser default. If an exception occurs
    ''' mid-read, the users collected so far are still returned.
    ''' </summary>
    Public Overrides Function LoadUser(Optional Upload As Boolean = False) As ObjectModel.ObservableCollection(Of clsUser)
        Dim MyCollection = New ObjectModel.ObservableCollection(Of clsUser)
        Dim cmd As New FbCommand
        Dim dtrReader As FbDataReader = Nothing
        Try

            cmd.CommandText = "SELECT * FROM TUser"
            cmd.CommandText &= " ORDER BY benutzername"
            cmd.Parameters.Clear()
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            dtrReader = cmd.ExecuteReader
            Dim neueRecord As New clsUser
            While dtrReader.Read
                neueRecord = New clsUser
                ' ID is converted without a DBNull check, so a NULL ID throws, ends the loop and
                ' leaves only the earlier rows in the result.
                neueRecord.ID = Convert.ToInt32(dtrReader("ID"))
                If Not IsDBNull(dtrReader("Benutzername")) Then
                    neueRecord.Benutzername = dtrReader("Benutzername").ToString
                End If
                If Not IsDBNull(dtrReader("startupSchema")) Then
                    neueRecord.startupSchema = dtrReader("startupSchema").ToString
                End If
                If Not IsDBNull(dtrReader("rightCalc")) Then
                    neueRecord.rightCalcView = CInt(Convert.ToInt32(dtrReader("rightCalc")))
                End If
                If Not IsDBNull(dtrReader("rightConfig")) Then
                    ' Unlike the other right columns, rightConfig is cast straight to the
                    ' clsUser.UserTyp enum instead of being converted to an integer.
                    neueRecord.rightConfigView = DirectCast(dtrReader("rightConfig"), clsUser.UserTyp)
                End If
                If Not IsDBNull(dtrReader("rightDK")) Then
                    neueRecord.rightDKView = CInt(Convert.ToInt32(dtrReader("rightDK")))
                End If
                If Not IsDBNull(dtrReader("rightRegeln")) Then
                    neueRecord.rightRegelView = CInt(Convert.ToInt32(dtrReader("rightRegeln")))
                End If
                If Not IsDBNull(dtrReader("rightUser")) Then
                    neueRecord.rightUserView = CInt(Convert.ToInt32(dtrReader("rightUser")))
                End If
                If Not IsDBNull(dtrReader("rightXAML")) Then
                    neueRecord.rightXAMLView = CInt(Convert.ToInt32(dtrReader("rightXAML")))
                End If
                If Not IsDBNull(dtrReader("UserXamlTag")) Then
                    neueRecord.UserXamlTag = dtrReader("UserXamlTag").ToString()
                End If
                ' Hash and salt are copied as raw byte arrays, and the iteration count comes from
                ' its own column, so verifying a password needs all three values from the same
                ' row.
                If Not IsDBNull(dtrReader("PasswortHash")) Then
                    neueRecord.PasswortHash = CType(dtrReader("PasswortHash"), Byte())
                End If

                If Not IsDBNull(dtrReader("HashSalt")) Then
                    neueRecord.HashSalt = CType(dtrReader("HashSalt"), Byte())
                End If
                If Not IsDBNull(dtrReader("HashIterations")) Then
                    neueRecord.HashIterations = Convert.ToInt32(dtrReader("HashIterations"))
                End If
                MyCollection.Add(neueRecord)
            End While
        Catch ex As Exception

            LogError(ex)
        Finally
            ' If GetNewFBConnection threw, cmd.Connection and dtrReader may still be Nothing when
            ' they reach ReleaseFBObjects.
            ReleaseFBObjects(cmd.Connection, cmd, dtrReader)
        End Try
        Return MyCollection
    End Function

#End Region

#Region "wwwSchema"
    ''' <summary>
    ''' The affected-row count is ignored, so True means only that the DELETE ran without an
    ''' exception; deleting an sName that does not exist also returns True. False comes only from
    ''' the Catch path.
    ''' </summary>
    Public Overrides Function DeleteWWWSchemaBySName(sName As String) As Boolean

        Dim cmd As New FbCommand

        Try

            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "DELETE FROM TWWWSchema WHERE sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception

            LogError(ex)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Every matching row overwrites the same object, so with duplicate sName values the last row
    ''' read wins. When nothing matches, or on error, a fresh clsWWWSchema is returned rather than
    ''' Nothing, so callers must inspect its fields to tell whether a schema was found.
    ''' </summary>
    Public Overrides Function LoadWWWSchemataBySName(sName As String) As clsWWWSchema
        Dim NewWWWSchema As New clsWWWSchema
        Dim cmd As New FbCommand
        Dim dtrReader As FbDataReader = Nothing

        Try

            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "Select * FROM TWWWSchema where sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            dtrReader = cmd.ExecuteReader
            While dtrReader.Read

                If Not IsDBNull(dtrReader("ID")) Then
                    NewWWWSchema.ID = Convert.ToInt64(dtrReader("ID"))
                End If
                If Not IsDBNull(dtrReader("Bez")) Then
                    NewWWWSchema.bez = dtrReader("Bez").ToString
                End If
                If Not IsDBNull(dtrReader("sName")) Then
                    NewWWWSchema.sName = dtrReader("sName").ToString
                End If
                If Not IsDBNull(dtrReader("bHTML")) Then
                    NewWWWSchema.bHTML = dtrReader("bHTML").ToString
                End If
            End While

        Catch ex As Exception

            LogError(ex)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, dtrReader)
        End Try
        Return NewWWWSchema
    End Function

    ''' <summary>
    ''' Returns all schemata sorted by Bez; ID is read without a DBNull check, so a NULL ID stops
    ''' the loop and returns the rows read so far.
    ''' </summary>
    Public Overrides Function LoadWWWSchemata(Optional isOnline As Boolean = False) As ObjectModel.ObservableCollection(Of clsWWWSchema)
        Dim MyCollection = New ObjectModel.ObservableCollection(Of clsWWWSchema)
        Dim cmd As New FbCommand
        Dim dtrReader As FbDataReader = Nothing
        Try

            cmd.CommandText = "Select * FROM TWWWSchema"
            cmd.CommandText &= " ORDER BY Bez"
            cmd.Parameters.Clear()
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            dtrReader = cmd.ExecuteReader
            Dim NewWWWSchema As New clsWWWSchema
            While dtrReader.Read
                NewWWWSchema = New clsWWWSchema
                NewWWWSchema.ID = Convert.ToInt32(dtrReader("ID"))
                If Not IsDBNull(dtrReader("Bez")) Then
                    NewWWWSchema.bez = dtrReader("Bez").ToString
                End If
                If Not IsDBNull(dtrReader("sName")) Then
                    NewWWWSchema.sName = dtrReader("sName").ToString
                End If
                If Not IsDBNull(dtrReader("bHTML")) Then
                    NewWWWSchema.bHTML = dtrReader("bHTML").ToString
                End If
                MyCollection.Add(NewWWWSchema)
            End While
        Catch ex As Exception

            LogError(ex)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, dtrReader)
        End Try
        Return MyCollection
    End Function
    ''' <summary>
    ''' Upserts a schema keyed by sName, updating only bez and bHTML of an existing row. Returns 1
    ''' when either statement succeeds and 0 when an exception was logged.
    ''' </summary>
    Public Overrides Function schreibeWWWSchema(Schema As clsWWWSchema) As Integer

        Dim cmd As New FbCommand
        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            cmd.CommandText = "UPDATE TWWWSchema SET bez=@bez, bHTML=@bHTML  where sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@bez", Schema.bez)
            cmd.Parameters.AddWithValue("@bHTML", Schema.bHTML)
            cmd.Parameters.AddWithValue("@sName", Schema.sName)

            ' Zero affected rows means no row has this sName. The INSERT reuses the three
            ' parameters already on the command, so for example a new sName "start" is inserted
            ' with the same bez and bHTML values that the UPDATE tried to write.
            If cmd.ExecuteNonQuery = 0 Then
                cmd.CommandText = "INSERT INTO TWWWSchema (bez,bHTML,sName) VALUES (@bez,@bHTML,@sName)"
                cmd.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception

            LogError(ex)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function

#End Region

#Region "XNSYSTEM"
    ''' <summary>
    ''' Upserts one system entry keyed by bez into the table chosen by getXNSystemNameByConnType.
    ''' The table name is placed into the SQL with String.Format because identifiers cannot be
    ''' passed as parameters, while all values stay parameterized.
    ''' </summary>
    Public Overrides Function schreibeXNSystem(xnSys As clsXNSystem, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Dim cmd As New FbCommand
        Try

            cmd.Connection = GetNewFBConnection(ConnType)
            cmd.CommandText = String.Format("UPDATE {0} SET werttext=@werttext, wertnr=@wertnr where bez=@bez", getXNSystemNameByConnType(ConnType))
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@werttext", xnSys.WERTTEXT)
            cmd.Parameters.AddWithValue("@wertnr", xnSys.WERTNR)
            cmd.Parameters.AddWithValue("@bez", xnSys.BEZ)
            ' The INSERT reuses the same @werttext, @wertnr and @bez parameters, so a new bez gets
            ' exactly the values the UPDATE would have written.
            If cmd.ExecuteNonQuery = 0 Then
                cmd.CommandText = String.Format("INSERT INTO {0} (werttext,wertnr,bez) VALUES (@werttext,@wertnr,@bez)", getXNSystemNameByConnType(ConnType))
                cmd.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception

            LogError(ex)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Loads every row of the system table for the given connection type, with no ORDER BY, so row
    ''' order is whatever the database returns.
    ''' </summary>
    Public Overrides Function LoadXNSystem(Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As ObjectModel.ObservableCollection(Of clsXNSystem)
        Dim MyCollection = New ObjectModel.ObservableCollection(Of clsXNSystem)
        Dim cmd As New FbCommand
        Dim dtrReader As FbDataReader = Nothing
        Try

            cmd.CommandText = String.Format("SELECT * FROM {0}", getXNSystemNameByConnType(ConnType))
            cmd.Connection = GetNewFBConnection(ConnType)
            dtrReader = cmd.ExecuteReader
            While dtrReader.Read
                Dim NewXNSysten As New clsXNSystem
                NewXNSysten.ID = Convert.ToInt32(dtrReader("ID"))
                If Not IsDBNull(dtrReader("BEZ")) Then
                    NewXNSysten.BEZ = dtrReader("BEZ").ToString
                End If
                If Not IsDBNull(dtrReader("WERTTEXT")) Then
                    NewXNSysten.WERTTEXT = dtrReader("WERTTEXT").ToString
                End If
                If Not IsDBNull(dtrReader("WERTNR")) Then
                    NewXNSysten.WERTNR = Convert.ToInt64(dtrReader("WERTNR"))
                End If
                ' Entries whose BEZ is listed in XNSystemToCrypt are only flagged here; the stored
                ' WERTTEXT is passed on unchanged.
                If XNSystemToCrypt.Contains(NewXNSysten.BEZ) Then
                    NewXNSysten.IsCrypted = True
                End If
                MyCollection.Add(NewXNSysten)
            End While
        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, dtrReader)
        End Try
        Return MyCollection
    End Function


    ''' <summary>
    ''' Reads the wertText for a key and seeds the table on first use: a missing key is inserted
    ''' with wertnr 0 and the default text, and the default is returned. A NULL wertText also yields
    ''' the default, and a Nothing key or default is stored as an empty string.
    ''' </summary>
    Public Overrides Function ReadTableXNSystemVarTXT(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As String
        Dim cmd As New FbCommand
        Dim dtrReader As FbDataReader = Nothing
        Dim retVal As String = ""

        Dim defaultValue As String = _defaultValue
        retVal = defaultValue
        Try

            cmd.Connection = GetNewFBConnection(ConnType)
            cmd.CommandText = String.Format("SELECT * from {0} WHERE bez=@bez", getXNSystemNameByConnType(ConnType))
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@bez", If(_bez, ""))
            dtrReader = cmd.ExecuteReader
            ' The reader is released before the same command runs the INSERT. The @bez parameter
            ' is still attached, so only @wertText has to be added.
            If Not dtrReader.HasRows Then
                ReleaseFBObject(dtrReader)
                cmd.CommandText = String.Format("INSERT INTO {0} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)", getXNSystemNameByConnType(ConnType))
                cmd.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))
                cmd.ExecuteNonQuery()
                retVal = defaultValue
            Else
                ' This branch covers HasRows being true while Read returns no row; it seeds the
                ' key exactly like the branch above.
                If dtrReader.Read Then
                    If Not IsDBNull(dtrReader("wertText")) Then
                        retVal = dtrReader("wertText").ToString
                    End If
                Else
                    ReleaseFBObject(dtrReader)
                    cmd.CommandText = String.Format("INSERT INTO {0} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)", getXNSystemNameByConnType(ConnType))
                    cmd.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))
                    cmd.ExecuteNonQuery()
                    retVal = defaultValue
                End If
            End If
        Catch ex As Exception

            LogError(ex)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, dtrReader)
        End Try
        Return retVal
    End Function


    ''' <summary>
    ''' Read-only counterpart of ReadTableXNSystemVarTXT: a missing key is not inserted. A stored
    ''' empty or NULL text also falls back to the default, so a stored "" with default "x" returns
    ''' "x".
    ''' </summary>
    Public Overrides Function ReadFromXNSystem(_bez As String, Optional _defautlValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As String
        Dim cmd As New FbCommand
        Dim dtrReader As FbDataReader = Nothing
        Dim retVal As String = _defautlValue
        Dim defaultValue As String = _defautlValue

        Try
            cmd.Connection = GetNewFBConnection(ConnType)
            cmd.CommandText = String.Format("SELECT * from {0} WHERE bez=@bez", getXNSystemNameByConnType(ConnType))
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@bez", If(_bez, ""))
            dtrReader = cmd.ExecuteReader
            If dtrReader.Read Then

                If Not IsDBNull(dtrReader("wertText")) Then
                    retVal = dtrReader("wertText").ToString
                End If
            End If
            If String.IsNullOrEmpty(retVal) Then
                retVal = _defautlValue
            End If
        Catch ex As Exception

            LogError(ex)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, dtrReader)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Sets wertText for a key, inserting the key when the UPDATE matched nothing. The insert fills
    ''' only bez and werttext, so wertnr is left to the table's default. Nothing arguments become
    ''' empty strings, and errors are only logged because the Sub returns nothing.
    ''' </summary>
    Public Overrides Sub updatexnsystem(_name As String, _value As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection)
        Try
            Dim erg As Integer
            Dim myCMD As String = String.Format("UPDATE {0} SET wertText=@value WHERE bez=@name", getXNSystemNameByConnType(ConnType))

            erg = DoExecuteNonQuery(myCMD, ConnType, New List(Of System.Data.Common.DbParameter) From {New FbParameter("@value", If(_value, "")), New FbParameter("@name", If(_name, ""))})
            If erg = 0 Then
                DoExecuteNonQuery(String.Format("INSERT INTO {0} (bez,werttext) VALUES (@name,@value)", getXNSystemNameByConnType(ConnType)), ConnType, New List(Of System.Data.Common.DbParameter) From {New FbParameter("@name", If(_name, "")), New FbParameter("@value", If(_value, ""))})
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Updates the 'version' row and computes ret as 1 minus the affected rows: one updated row
    ''' gives 1 - 1 = 0, a missing row gives 1 - 0 = 1, and an exception gives -999. No row is
    ''' inserted when 'version' is absent.
    ''' </summary>
    Public Overrides Function setDBVersion(_newVersion As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        'Return Integer <0 = Error. 0= no entry, >0 = entry

        Dim ret As Integer = 1
        Try

            ret = ret - DoExecuteNonQuery(String.Format("UPDATE {0} SET wertText=@version WHERE bez='version'", getXNSystemNameByConnType(ConnType)), ConnType, New List(Of System.Data.Common.DbParameter) From {New FbParameter("@version", If(_newVersion, ""))})
            ' DBVersion is assigned whenever the UPDATE did not throw, including when no 'version'
            ' row existed to update.
            DBVersion = _newVersion
            LogInfo(String.Format("Datenbankversion in dbtype {0} gesetzt: {1}", ConnType, _newVersion), True, True)
        Catch ex As Exception
            LogError(ex, True, True)
            ret = -999
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Returns the 'version' row of the system table chosen by ConnType as a clsXNSystem. If that
    ''' row is missing or the query fails, an empty clsXNSystem is returned, so callers should check
    ''' BEZ or WERTTEXT before trusting it.
    ''' </summary>
    Public Overrides Function getDBVersion(Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As clsXNSystem
        Dim cmd As New FbCommand
        Dim dtrReader As FbDataReader = Nothing
        Dim retVal As New clsXNSystem
        Try
            cmd.Connection = GetNewFBConnection(ConnType)
            cmd.CommandText = String.Format("SELECT * from {0} WHERE bez='version'", getXNSystemNameByConnType(ConnType))
            dtrReader = cmd.ExecuteReader
            If dtrReader.Read Then

                retVal.ID = Convert.ToInt32(dtrReader("ID"))
                If Not IsDBNull(dtrReader("BEZ")) Then
                    retVal.BEZ = dtrReader("BEZ").ToString
                End If
                If Not IsDBNull(dtrReader("WERTTEXT")) Then
                    retVal.WERTTEXT = dtrReader("WERTTEXT").ToString
                End If
                If Not IsDBNull(dtrReader("WERTNR")) Then
                    retVal.WERTNR = Convert.ToInt64(dtrReader("WERTNR"))
                End If
            End If
        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, dtrReader)
        End Try
        Return retVal
    End Function

#End Region

End Class
