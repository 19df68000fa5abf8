' Database-update and low-level command helpers for the Firebird back end of the SQL handling
' class. Each DBUpdate routine runs one schema step through DoExecuteNonQuery and reports a
' running count in its ByRef output. The last-value writers pick a TDataKonfig column from the
' type held in _newDataConfigCache for the given sName. Readers come from DoFBExecuteReader, which
' opens a connection only when the command has none. The caller then owns that command, connection
' and reader and must release them, as DBUpdate104_105 does in its Finally block.
Imports FirebirdSql.Data.FirebirdClient
Imports System.Data.Common
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

#Region "Customized CONFIG or DataConfig ADO.NET functions"
    ''' <summary>
    ''' Marked Obsolete with the error flag set, so any call to this String overload fails at
    ''' compile time. Unlike the Object overload, it logs exceptions but does not rethrow them.
    ''' </summary>
    <Obsolete("Should not be used, use schreibeDataKonfigLastValueBySName(sName As String, wert As Object, datum As DateTime, conn As DbConnection, ByRef GenerateExOutput As Boolean)", True)> Overrides Sub schreibeDataKonfigLastValueBySName(ByVal sName As String, ByVal wert As String, ByVal datum As DateTime, ByVal conn As Common.DbConnection, ByRef GenerateExOutput As Boolean)

        Dim readConfig As New FbCommand

        Try
            readConfig.Connection = conn
            Dim cpKonfig As New clsDataKonfig

            ' A name that is not in the cache writes nothing and returns silently, so only names
            ' loaded into the cache are updated.
            If Not _newDataConfigCache.TryGetValue(sName, cpKonfig) Then
                cpKonfig = Nothing
                If Not PortingFromFramework.IsNothing(readConfig) Then
                    readConfig.Dispose()
                    readConfig = Nothing
                End If
                Exit Sub
            End If

            Select Case cpKonfig.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    readConfig.CommandText = "UPDATE TDataKonfig SET lastvaluebool=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Integer
                    readConfig.CommandText = "UPDATE TDataKonfig SET lastvalueint=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    readConfig.CommandText = "UPDATE TDataKonfig SET lastvaluenumeric=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' The numeric value is passed as text, so a comma decimal separator is turned
                    ' into a dot, for example "3,14" becomes "3.14".
                    wert = wert.Replace(",", ".")
                Case clsDataKonfig.DataKonfigTyp._String
                    readConfig.CommandText = "UPDATE TDataKonfig SET lastvaluetext=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Text longer than 4000 characters is cut to its first 4000 before it is
                    ' stored.
                    If wert.Length > 4000 Then wert = wert.Substring(0, 4000)
                Case clsDataKonfig.DataKonfigTyp._XAML
                    ' XAML values go to the separate blob writer instead of the shared UPDATE
                    ' below, so the command is disposed here.
                    schreibeDataKonfigBlobLastValueBySName(sName, wert, datum)
                    If Not PortingFromFramework.IsNothing(readConfig) Then
                        readConfig.Dispose()
                        readConfig = Nothing
                    End If
                    Exit Sub
                ' The _nix type has no value column, so nothing is written.
                Case clsDataKonfig.DataKonfigTyp._nix
                    If Not PortingFromFramework.IsNothing(readConfig) Then
                        readConfig.Dispose()
                        readConfig = Nothing
                    End If
                    Exit Sub
            End Select

            ' Parameters are cleared and re-added in the order @Value, @Date, @sName, matching the
            ' placeholders of whichever UPDATE was chosen above.
            readConfig.Parameters.Clear()
            readConfig.Parameters.AddWithValue("@Value", wert)
            readConfig.Parameters.AddWithValue("@Date", datum)
            readConfig.Parameters.AddWithValue("@sName", sName)

            readConfig.ExecuteNonQuery()

            cpKonfig = Nothing
        Catch ex As Exception
            If GenerateExOutput Then

                LogExOutputFromDBStackExecute(ex, sName, wert, datum, DBStackStructType.doLastValue)
            End If
        Finally
            ' Only the command is handed to ReleaseFBObjects; the connection slot is Nothing, so
            ' the caller's conn is not passed on for release.
            Dim fbconn As FbConnection = Nothing
            Dim readcommand As FbCommand = Nothing, readreader As FbDataReader = Nothing
            ReleaseFBObjects(fbconn, readConfig, readreader)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the last value and its timestamp for one data-config entry into the TDataKonfig
    ''' column that matches its cached type. It uses the caller's connection. Errors are logged only
    ''' when GenerateExOutput is set, and they are always rethrown to the caller.
    ''' </summary>
    Overrides Sub schreibeDataKonfigLastValueBySName(ByVal sName As String, ByVal wert As Object, ByVal datum As DateTime, ByVal conn As System.Data.Common.DbConnection, ByRef GenerateExOutput As Boolean)

        Dim readConfig As New FbCommand

        Try
            readConfig.Connection = conn
            Dim cpKonfig As New clsDataKonfig

            If Not _newDataConfigCache.TryGetValue(sName, cpKonfig) Then
                cpKonfig = Nothing
                If Not PortingFromFramework.IsNothing(readConfig) Then
                    readConfig.Dispose()
                    readConfig = Nothing
                End If
                Exit Sub
            End If

            Select Case cpKonfig.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    readConfig.CommandText = "UPDATE TDataKonfig SET lastvaluebool=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Integer
                    readConfig.CommandText = "UPDATE TDataKonfig SET lastvalueint=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    readConfig.CommandText = "UPDATE TDataKonfig SET lastvaluenumeric=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Object input is converted to text first, so a number whose string form is
                    ' "12,5" is stored as "12.5".
                    wert = wert.ToString.Replace(",", ".")
                Case clsDataKonfig.DataKonfigTyp._String
                    readConfig.CommandText = "UPDATE TDataKonfig SET lastvaluetext=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Uses the same 4000-character limit as the string overload, applied to the
                    ' ToString form of the value.
                    If wert.ToString.Length > 4000 Then wert = wert.ToString.Substring(0, 4000)
                Case clsDataKonfig.DataKonfigTyp._XAML
                    schreibeDataKonfigBlobLastValueBySName(sName, wert, datum)
                    If Not PortingFromFramework.IsNothing(readConfig) Then
                        readConfig.Dispose()
                        readConfig = Nothing
                    End If
                    Exit Sub
                Case clsDataKonfig.DataKonfigTyp._nix
                    If Not PortingFromFramework.IsNothing(readConfig) Then
                        readConfig.Dispose()
                        readConfig = Nothing
                    End If
                    Exit Sub
            End Select

            readConfig.Parameters.Clear()
            readConfig.Parameters.AddWithValue("@Value", wert)
            readConfig.Parameters.AddWithValue("@Date", datum)
            readConfig.Parameters.AddWithValue("@sName", sName)

            readConfig.ExecuteNonQuery()

            cpKonfig = Nothing
        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, sName, wert, datum, DBStackStructType.doLastValue)
            End If
            ' Rethrowing lets the caller react to a failed write after the optional log entry is
            ' made.
            Throw
        Finally
            ' Only readConfig reaches ReleaseFBObjects here; the connection belongs to the caller
            ' and stays out of the release.
            Dim fbconn As FbConnection = Nothing
            Dim readcommand As FbCommand = Nothing, readreader As FbDataReader = Nothing
            ReleaseFBObjects(fbconn, readConfig, readreader)
        End Try
    End Sub
#End Region

#Region "DB UPDATE"
    Public Overrides Sub DBUpdate100_101(ByRef output As Integer)
        Try
            ' output starts at the number of statements run. Each DoExecuteNonQuery result is
            ' added to it, and a failed statement adds -999. If each DDL statement reports -1, two
            ' drops end at 2 - 1 - 1 = 0.
            output = 2

            output += DoExecuteNonQuery("ALTER TABLE TBILDER DROP hoehe")
            output += DoExecuteNonQuery("ALTER TABLE TBILDER DROP breite")

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
    Public Overrides Sub DBUpdate101_102(ByRef output As Integer)
        Try
            output = 4

            ' Four ALTER statements match the starting value of 4 set just above.
            output += DoExecuteNonQuery("ALTER TABLE TConfigApiClass ADD minversion int")
            output += DoExecuteNonQuery("ALTER TABLE TConfigApiClass ADD maxversion int")

            output += DoExecuteNonQuery("ALTER TABLE TConfigApiMethod ADD minversion int")
            output += DoExecuteNonQuery("ALTER TABLE TConfigApiMethod ADD maxversion int")

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the version columns from TConfigApiClass that the previous step added;
    ''' TConfigApiMethod keeps its own.
    ''' </summary>
    Public Overrides Sub DBUpdate102_103(ByRef output As Integer)
        Try
            output = 2

            output += DoExecuteNonQuery("ALTER TABLE TConfigApiClass DROP minversion")
            output += DoExecuteNonQuery("ALTER TABLE TConfigApiClass DROP maxversion")

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Public Overrides Sub DBUpdate103_104(ByRef output As Integer)
        Try
            output = 1

            ' varchar255Function supplies the provider-specific type text inserted into both
            ' string columns.
            output += DoExecuteNonQuery(String.Format("CREATE TABLE TConfigBACnetServerProp (REFDK {0}, BACnetKey {1}, BACnetType integer default 0)", varchar255Function, varchar255Function))

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds hash columns to TUser and hashes each user's stored password into them. It then
    ''' encrypts the passwords kept in TMailing and the email and SMS passwords in the config system
    ''' table. Each reader stays open while its updates run through DoExecuteNonQuery, which opens a
    ''' separate connection for every statement.
    ''' </summary>
    Public Overrides Sub DBUpdate104_105(ByRef output As Integer)
        Dim readCommand As FbCommand = Nothing, readReader As FbDataReader = Nothing
        Dim updateCommand As FbCommand = Nothing, updateReader As FbDataReader = Nothing
        Dim encryptCommand As FbCommand = Nothing, encryptReader As FbDataReader = Nothing
        Try
            ' Only the three ALTER statements count toward output. An exception sets output to 1
            ' instead of the running sum.
            output = 3

            output += DoExecuteNonQuery("ALTER TABLE TUser ADD PasswortHash BLOB")
            output += DoExecuteNonQuery("ALTER TABLE TUser ADD HashSalt BLOB")
            output += DoExecuteNonQuery("ALTER TABLE TUser ADD HashIterations int")

            readReader = DoFBExecuteReader("SELECT ID, PASSWORT FROM TUser", readCommand)

            Do While readReader.Read
                ' Rows with a NULL or zero ID are skipped and keep their plain password.
                If PortingFromFramework.IsDBNull(readReader.Item("id")) Then
                    Continue Do
                End If

                Dim dbID As Integer = readReader.Item("id")

                If dbID = 0 Then
                    Continue Do
                End If

                '######## existing password store in field passwort
                Dim existingPW As String = readReader.Item("passwort").ToString

                '##################
                '######## PASSWORD
                '####################

                Dim saltpw As Byte() = SiMonUserCrypt.GenerateSalt(clsUser.BasicSaltLength)
                ' A fresh salt per user is hashed together with the UTF-8 bytes of the old
                ' password, using the iteration count and length from clsUser. The same iteration
                ' count is stored alongside the hash.
                Dim hashpw As Byte() = SiMonUserCrypt.GenerateHash(System.Text.Encoding.UTF8.GetBytes(existingPW), saltpw, clsUser.BasicIterations, clsUser.BasicHashLength)

                Dim updateparams As New List(Of DbParameter)
                updateparams.Add(New FbParameter("@PasswortHash", hashpw))
                updateparams.Add(New FbParameter("@HashSalt", saltpw))
                updateparams.Add(New FbParameter("@HashIterations", clsUser.BasicIterations))
                updateparams.Add(New FbParameter("@ID", dbID))

                ' The plain password is cleared only when the hash update reports exactly one
                ' affected row, so a failed update (-999) or a duplicate ID keeps the original
                ' value.
                If DoExecuteNonQuery("UPDATE TUser SET PasswortHash=@PasswortHash, HashSalt=@HashSalt, HashIterations=@HashIterations where ID=@ID", , updateparams) = 1 Then
                    'Passwort Field clear
                    DoExecuteNonQuery($"UPDATE TUser SET Passwort='' where ID={dbID}")
                End If

                updateparams.Clear()
                updateparams = Nothing

            Loop

            'mailing password encrypt

            updateReader = DoFBExecuteReader("SELECT ID, PASSWORT FROM TMailing", updateCommand)

            Do While updateReader.Read
                If PortingFromFramework.IsDBNull(updateReader.Item("id")) Then
                    Continue Do
                End If

                Dim mailingID As Integer = updateReader.Item("id")

                If mailingID = 0 Then
                    Continue Do
                End If

                ' The plain mailing password is replaced by its encrypted form, keyed with
                ' FullInitInfo.CryptPW; NULL becomes an empty string before encryption.
                Dim encryptedPW As String = BasicSiMonCrypt.EncryptWithParameters(updateReader.Item("passwort").ToString, FullInitInfo.CryptPW, Nothing)

                Dim mailingparams As New List(Of DbParameter)
                mailingparams.Add(New FbParameter("@Passwort", encryptedPW))
                mailingparams.Add(New FbParameter("@ID", mailingID))

                DoExecuteNonQuery("UPDATE TMailing SET Passwort=@Passwort where ID=@ID", , mailingparams)

                mailingparams.Clear()
                mailingparams = Nothing

            Loop

            ' The names carry their own single quotes, so String.Join yields the SQL list
            ' 'email_pass', 'sms_pwd' for the IN clause.
            Dim SMandMailPassforEncrypt As New List(Of String) From {"'email_pass'", "'sms_pwd'"}

            'email Password encrypt

            encryptReader = DoFBExecuteReader(String.Format("SELECT BEZ, WERTTEXT FROM {0} where bez in ({1})", getXNSystemNameByConnType(DBConnectionType.ConfigConnection), String.Join(", ", SMandMailPassforEncrypt)), encryptCommand, DBConnectionType.ConfigConnection)

            Do While encryptReader.Read
                If PortingFromFramework.IsDBNull(encryptReader.Item("BEZ")) Then
                    Continue Do
                End If
                Dim key As String = encryptReader.Item("BEZ").ToString

                If PortingFromFramework.IsDBNull(encryptReader.Item("WERTTEXT")) Then
                    Continue Do
                End If

                Dim value As String = encryptReader.Item("WERTTEXT").ToString

                ' Missing or blank values are left untouched instead of being encrypted.
                If String.IsNullOrWhiteSpace(value) Then Continue Do

                value = BasicSiMonCrypt.EncryptWithParameters(value, FullInitInfo.CryptPW, Nothing)

                Dim storeparams As New List(Of DbParameter)
                storeparams.Add(New FbParameter("@WERTTEXT", value))
                storeparams.Add(New FbParameter("@BEZ", key))

                'update password
                DoExecuteNonQuery(String.Format("UPDATE {0} SET WERTTEXT=@WERTTEXT where BEZ=@BEZ", getXNSystemNameByConnType(DBConnectionType.ConfigConnection)), DBConnectionType.ConfigConnection, storeparams)

                storeparams.Clear()
                storeparams = Nothing

            Loop


        Catch ex As Exception
            LogError(ex, True, False)

            output = 1
        Finally
            ' Each reader's command carries the connection that DoFBExecuteReader opened for it,
            ' so all three are released together; the null-conditional access covers readers that
            ' were never created.
            Dim fbconn As FbConnection = readCommand?.Connection
            ReleaseFBObjects(fbconn, readCommand, readReader)
            fbconn = updateCommand?.Connection
            ReleaseFBObjects(fbconn, updateCommand, updateReader)
            fbconn = encryptCommand?.Connection
            ReleaseFBObjects(fbconn, encryptCommand, encryptReader)
        End Try
    End Sub

    Overrides Sub DBUpdate105_106(ByRef output As Integer)
        Try
            ' Five statements: two drops and three creates. An exception sets output to 1.
            output = 5
            output += DoExecuteNonQuery("DROP TABLE TConfigBeckhoffR")
            output += DoExecuteNonQuery("DROP TABLE TConfigBeckhoffW")
            output += DoExecuteNonQuery(String.Format("CREATE TABLE TConfigBeckhoffInstances (sname {0}, AMSID {1},interval integer default 0,readcycle integer default 1, readgrp {2} default '',readofs {3} default '',readport integer default 301, writecycle integer default 1, writegrp {4} default '', writeofs {5} default '', writeport integer default 301)", varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function))
            output += DoExecuteNonQuery(String.Format("CREATE TABLE TConfigBeckhoffRBlocks (refsname {0}, ofs {1} default '',refDK {2} default '',BType {3} default '',BDevice integer default 0)", varchar255Function, varchar10Function, varchar255Function, varchar255Function))
            output += DoExecuteNonQuery(String.Format("CREATE TABLE TConfigBeckhoffWBlocks (refsname {0}, ofs {1} default '',refDK {2} default '',BType {3} default '',BDevice integer default 0)", varchar255Function, varchar10Function, varchar255Function, varchar255Function))
        Catch ex As Exception
            LogError(ex, True, False)

            output = 1
        End Try
    End Sub

    Overrides Sub DBUpdate106_107(ByRef output As Integer)
        Try
            output = 1
            output += DoExecuteNonQuery("ALTER TABLE TDataKonfig ADD ViewerVariable int")
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Overrides Sub DBUpdate107_108(ByRef output As Integer)
        Try
            output = -1
            ' Starts at -1 and adds the result of writing the AllowedCrossNetworks entry with
            ' value "*", so a return of 1 gives 0.
            output += schreibeXNSystem(New clsXNSystem With {.BEZ = "AllowedCrossNetworks", .WERTTEXT = "*"}, DBConnectionType.ConfigConnection)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub

    Overrides Sub DBUpdate108_109(ByRef output As Integer)
        Try
            output = 1
            'add cyclesinterval to note when cycles to write got full interval time, to determine that they are just fragments of a bigger loop cycle
            output += DoExecuteNonQuery("ALTER TABLE TCONFIGNMODBUSMASTERWRITEADDR ADD cyclesinterval integer default 60")
            ' This UPDATE is not added to output. It writes 60 explicitly into every row already
            ' in the table.
            DoExecuteNonQuery("UPDATE TCONFIGNMODBUSMASTERWRITEADDR SET cyclesinterval=60")
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Overrides Sub DBUpdate109_1010(ByRef output As Integer)
        Try
            output = 2

            output += DoExecuteNonQuery("ALTER TABLE TCONFIGBACNETPROP ADD rw integer default 0")
            ' The follow-up UPDATEs store explicit values in existing rows and are left out of the
            ' output count, which only covers the two ALTERs.
            DoExecuteNonQuery("UPDATE TCONFIGBACNETPROP SET rw=0")

            output += DoExecuteNonQuery(String.Format("ALTER TABLE TConfigBACnetTransport ADD localIP {0} default ''", varchar255Function))
            DoExecuteNonQuery("UPDATE TConfigBACnetTransport SET localIP=''")
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Wraps a name and value in a Firebird parameter so shared base-class code can build
    ''' provider-neutral parameter lists.
    ''' </summary>
    Overrides Function GetDBParameter(name As String, value As Object) As DbParameter
        Return New FirebirdSql.Data.FirebirdClient.FbParameter(name, value)
    End Function
    ''' <summary>
    ''' Returns a new unconnected Firebird command, or Nothing after logging if construction throws.
    ''' </summary>
    Overrides Function GetDBCommand() As DbCommand
        Dim _command As FirebirdSql.Data.FirebirdClient.FbCommand

        Try
            _command = New FbCommand
        Catch ex As Exception
            LogError(ex, True, False)
            _command = Nothing
        End Try
        Return _command
    End Function

    ''' <summary>
    ''' Removes every row from the named table on the chosen connection. DoExecuteNonQuery already
    ''' logs failures and returns -999, and that result is discarded here.
    ''' </summary>
    Public Overrides Sub DeleteAllFromTable(ByVal tablename As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.ConfigConnection)
        Try
            DoExecuteNonQuery("DELETE FROM " & tablename, ConnType)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Provider-neutral entry point; it passes the DbCommand ByRef so that a command created inside
    ''' DoFBExecuteReader is handed back to the caller.
    ''' </summary>
    Overrides Function DoExecuteReader(_statement As String, ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As DbDataReader
        Dim dataReader As FbDataReader = DoFBExecuteReader(_statement, commandobj, ConnType)

        Return dataReader
    End Function

    ''' <summary>
    ''' Runs a query and returns an open reader, or Nothing after logging if anything fails. A
    ''' command passed in by the caller keeps its own text, so _statement is used only when
    ''' commandobj is Nothing. A new connection is attached only when the command has none. The
    ''' command, connection and reader are all left open for the caller to release.
    ''' </summary>
    Function DoFBExecuteReader(_statement As String, ByRef commandobj As FbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As FbDataReader
        Dim dataReader As FbDataReader = Nothing
        Dim objConn As FbConnection = Nothing
        Try

            If commandobj Is Nothing Then
                commandobj = New FbCommand With {.CommandText = _statement}
            End If

            If commandobj.Connection Is Nothing Then
                objConn = GetNewFBConnection(ConnType)
                commandobj.Connection = objConn
            End If


            dataReader = commandobj.ExecuteReader

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' All three values handed to ReleaseFBObjects are Nothing, so the returned reader and
            ' its command and connection stay open.
            Dim fbconn As FbConnection = Nothing
            Dim Command As FbCommand = Nothing, Reader As FbDataReader = Nothing
            ReleaseFBObjects(fbconn, Command, Reader)
        End Try

        Return dataReader
    End Function

    ''' <summary>
    ''' Opens a fresh connection for every call, runs one statement with the optional parameters,
    ''' and releases the command and connection in Finally. The result is the affected-row count
    ''' from ExecuteNonQuery, or -999 after an error is logged.
    ''' </summary>
    Overloads Overrides Function DoExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Dim nonQueryResult As Integer

        Dim objconn As FbConnection = Nothing
        Dim nonQueryCommand As FbCommand = Nothing
        Try
            objconn = GetNewFBConnection(ConnType)
            nonQueryCommand = New FbCommand(_statement, objconn)

            ' A Nothing parameter list runs the statement without parameters.
            If Not PortingFromFramework.IsNothing(SQLParameters) Then
                For Each param As DbParameter In SQLParameters
                    nonQueryCommand.Parameters.Add(param)
                Next
            End If

            nonQueryResult = nonQueryCommand.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)

            nonQueryResult = -999
        Finally
            Dim objReader As FbDataReader = Nothing
            ReleaseFBObjects(objconn, nonQueryCommand, objReader)
        End Try

        Return nonQueryResult
    End Function

    ''' <summary>
    ''' Provider-neutral wrapper that forwards the caller's command, and any connection attached to
    ''' it, to the Firebird implementation.
    ''' </summary>
    Overloads Overrides Function DoExecuteNonQuery(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Return DoFBExecuteNonQuery(commandobj, ConnType)
    End Function

    ''' <summary>
    ''' Executes a caller-built command and returns its ExecuteNonQuery result, or 0 after logging
    ''' an error. It differs from the string overload, which returns -999. A connection is opened
    ''' from ConnType only when the command has none.
    ''' </summary>
    Function DoFBExecuteNonQuery(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Dim nonQueryResult As Integer

        Dim objConn As FbConnection = Nothing
        Dim Command As FbCommand = Nothing, Reader As FbDataReader = Nothing
        Try

            If commandobj Is Nothing OrElse commandobj.Connection Is Nothing Then
                objConn = GetNewFBConnection(ConnType)
                commandobj.Connection = objConn
            End If

            nonQueryResult = commandobj.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            nonQueryResult = 0
        Finally
            ' The command is always passed for release. The connection slot holds only a
            ' connection opened in this method, so a connection supplied by the caller is not
            ' passed.
            Command = commandobj

            ReleaseFBObjects(objConn, Command, Reader)
        End Try

        Return nonQueryResult
    End Function

End Class
