' Writes queued value changes into the SQL Server config and history databases, and holds the
' schema upgrade steps for config versions 100 to 107. ExecuteDBStackItem dispatches one stack
' item by its type. XAML-typed items go to TDataKonfig and TDataKonfigBlob, and other items go to
' a typed column of TDataKonfig and a per-type history table. Each write updates first and inserts
' only when nothing matched, so replaying an item does not duplicate rows. The last-value writer
' picks its column from the type held in _newDataConfigCache, so a name absent from that cache is
' never written. Each DBUpdate step sets its ByRef output to the count of schema calls it runs,
' then adds each call's result.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports SiMon.ModBase64
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports PelnoVia

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Returns 0 when the chosen branch finishes, -1 for unknown or unhandled item types, and -99
    ''' after an exception, which is logged only when GenerateExOutput is set. The config connection
    ''' serves TDataKonfig and TDataKonfigBlob, and the history connection serves the per-type
    ''' history tables. The command is created before the outer Try so that the outer Finally can
    ''' release it on every path, including the early returns.
    ''' </summary>
    Public Overrides Function ExecuteDBStackItem(myItem As DBStackStructNew, connConfig As Common.DbConnection, connHistory As Common.DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Dim myCmd As New SqlCommand
        Try
            myCmd.Parameters.Clear()
            Select Case myItem.myType
                Case DBStackStructType.unknown
                    Return -1
                Case DBStackStructType.doLastValue
                    ' The called sub logs its own exceptions and rethrows them, so a failed
                    ' write reaches the outer handler and returns -99.
                    schreibeDataKonfigLastValueBySName(myItem.sName, myItem.Wert, myItem.Datum, connConfig, GenerateExOutput)
                ' Unconditional write. The current value and its timestamp overwrite what is
                ' stored, whatever time is already recorded, and a history row for the same refID
                ' and Datum is overwritten instead of added.
                Case DBStackStructType.pwritewerte
                    Dim SQLConnC As SqlConnection
                    Dim SQLConnH As SqlConnection
                    ' XAML values are written by sName into the blob table, and TDataKonfig only
                    ' receives the timestamp. All other types are addressed by ID.
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        SQLConnC = connConfig
                        Try
                            myCmd.Connection = SQLConnC
                            myCmd.CommandText = "UPDATE TDataKonfig set lastvalueupdate=@Datum WHERE sname=@refsname"
                            myCmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            myCmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            myCmd.ExecuteNonQuery()
                            ' Clearing the collection lets the blob statement start with only its
                            ' own two parameters instead of also carrying @Datum from the previous
                            ' statement.
                            myCmd.Parameters.Clear()
                            myCmd.Connection = SQLConnC
                            myCmd.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@wert where sname=@refsname"
                            myCmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            myCmd.Parameters.AddWithValue("@wert", myItem.Wert)
                            ' Update-then-insert: a zero row count means no blob row exists yet
                            ' for this sName. The INSERT reuses the @refsname and @wert parameters
                            ' already in the collection.
                            If myCmd.ExecuteNonQuery() = 0 Then
                                myCmd.CommandText = "INSERT INTO TDataKonfigBlob (sname, lastvalue) values (@refsname,@wert)"
                                myCmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            If GenerateExOutput Then
                                LogExOutputFromDBStackExecute(ex, myItem.sName, myItem.Wert, myItem.Datum, myItem.myType)
                            End If
                            Return -99
                        Finally
                            ReleaseSQLObjects(Nothing, myCmd, Nothing)
                        End Try
                    Else
                        SQLConnH = connHistory
                        SQLConnC = connConfig
                        Try
                            myCmd.Connection = SQLConnC
                            ' Column names cannot be passed as SQL parameters, so the typed
                            ' last-value column chosen by GetDKDBFieldNameByType is formatted into
                            ' the text. The value itself stays parameterised.
                            myCmd.CommandText = String.Format("UPDATE TDataKonfig set {0}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID", GetDKDBFieldNameByType(myItem.DKType))
                            myCmd.Parameters.AddWithValue("@refID", myItem.ID)
                            myCmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            myCmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            myCmd.ExecuteNonQuery()
                            myCmd.Parameters.Clear()
                            ' The same command object is moved to the history connection after its
                            ' parameters are cleared. The history row is keyed by refID plus
                            ' Datum, so one row exists per item and timestamp.
                            myCmd.Connection = SQLConnH
                            myCmd.CommandText = String.Format("UPDATE {0} set Wert=@Wert where refID=@refID and Datum=@Datum", GetHistroyDBNameByType(myItem.DKType))
                            myCmd.Parameters.AddWithValue("@refID", myItem.ID)
                            myCmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            myCmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            ' When no history row has this exact refID and Datum, the INSERT
                            ' reuses the three parameters just added.
                            If myCmd.ExecuteNonQuery = 0 Then
                                myCmd.CommandText = String.Format("INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)", GetHistroyDBNameByType(myItem.DKType))
                                myCmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            If GenerateExOutput Then
                                LogExOutputFromDBStackExecute(ex, myItem.sName, myItem.Wert, myItem.Datum, myItem.myType)
                            End If
                            Return -99
                        Finally
                            ReleaseSQLObject(myCmd)
                        End Try
                    End If
                ' Writes only the value without touching lastvalueupdate in TDataKonfig. XAML
                ' items go to the blob table and all others only to the history table. There is no
                ' inner Try here, so failures reach the outer handler, which also returns -99.
                Case DBStackStructType.pwritewerteWOL
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        myCmd.Connection = connConfig
                        myCmd.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@Wert where sname=@refsname"
                        myCmd.Parameters.AddWithValue("@refsname", myItem.sName)
                        myCmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                        If myCmd.ExecuteNonQuery() = 0 Then
                            myCmd.CommandText = "INSERT INTO TDataKonfigBlob (sname, lastvalue) VALUES (@refsname, @Wert)"
                            myCmd.ExecuteNonQuery()
                        End If
                    Else
                        myCmd.Connection = connHistory
                        myCmd.CommandText = String.Format("UPDATE {0} set Wert=@Wert where refID=@refID and Datum=@Datum", GetHistroyDBNameByType(myItem.DKType))
                        myCmd.Parameters.AddWithValue("@refID", myItem.ID)
                        myCmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                        myCmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                        If myCmd.ExecuteNonQuery = 0 Then
                            myCmd.CommandText = String.Format("INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)", GetHistroyDBNameByType(myItem.DKType))
                            myCmd.ExecuteNonQuery()
                        End If
                    End If
                ' Used when loading older revisions. The stored last value is replaced only if
                ' this item is not older than what is recorded.
                Case DBStackStructType.revisionsave
                    'Revision vorhanden-> nur aktuellsten Wert (Datum = lastupdate) einsortieren
                    Dim SQLConnC As SqlConnection
                    Dim SQLConnH As SqlConnection
                    If myItem.DKType = clsDataKonfig.DataKonfigTyp._XAML Then
                        SQLConnC = connConfig
                        Try
                            myCmd.Connection = SQLConnC
                            ' The lastvalueupdate<=@Datum condition is the guard. For example,
                            ' with 10:00 stored and an item dated 09:00, zero rows match and the
                            ' blob stays untouched. An item dated 10:00 or later matches one row.
                            myCmd.CommandText = "UPDATE TDataKonfig set lastvalueupdate=@Datum WHERE sname=@refsname AND lastvalueupdate<=@Datum"
                            myCmd.Parameters.AddWithValue("@refsname", myItem.sName)
                            myCmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            ' Only exactly one matched config row lets the blob be written. @Datum
                            ' stays in the collection but is not referenced by the blob
                            ' statements.
                            If myCmd.ExecuteNonQuery() = 1 Then
                                myCmd.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@wert where sname=@refsname"
                                myCmd.Parameters.AddWithValue("@wert", myItem.Wert)
                                If myCmd.ExecuteNonQuery() = 0 Then
                                    myCmd.CommandText = "INSERT INTO TDataKonfigBlob (sname, lastvalue) values (@refsname, @wert)"
                                    myCmd.ExecuteNonQuery()
                                End If
                            End If
                        Catch ex As Exception
                            If GenerateExOutput Then
                                LogExOutputFromDBStackExecute(ex, myItem.sName, myItem.Wert, myItem.Datum, myItem.myType)
                            End If
                            Return -99
                        Finally
                            ReleaseSQLObjects(Nothing, myCmd, Nothing)
                        End Try
                    Else
                        SQLConnC = connConfig
                        SQLConnH = connHistory
                        Try
                            myCmd.Connection = SQLConnC
                            ' The same age guard applies to the typed column. Its row count is
                            ' ignored, so the history step below runs even when the config value
                            ' was newer.
                            myCmd.CommandText = String.Format("UPDATE TDataKonfig set {0}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID AND lastvalueupdate<=@Datum", GetDKDBFieldNameByType(myItem.DKType))
                            myCmd.Parameters.AddWithValue("@refID", myItem.ID)
                            myCmd.Parameters.AddWithValue("@Datum", myItem.Datum)
                            myCmd.Parameters.AddWithValue("@Wert", myItem.Wert)
                            myCmd.ExecuteNonQuery()
                            ' Parameters are deliberately not cleared here: the history statements
                            ' use the same @refID, @Wert and @Datum names added above.
                            myCmd.Connection = SQLConnH
                            myCmd.CommandText = String.Format("SELECT Count(*) from {0} where refID=@refID and Datum=@Datum", GetHistroyDBNameByType(myItem.DKType))
                            ' Unlike pwritewerte, an existing history row at this timestamp is
                            ' left unchanged. Only a missing one is inserted, so older revisions
                            ' never overwrite recorded history.
                            If Convert.ToInt32(myCmd.ExecuteScalar) = 0 Then
                                myCmd.CommandText = String.Format("INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)", GetHistroyDBNameByType(myItem.DKType))
                                myCmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            If GenerateExOutput Then
                                LogExOutputFromDBStackExecute(ex, myItem.sName, myItem.Wert, myItem.Datum, myItem.myType)
                            End If
                            Return -99
                        Finally
                            ReleaseSQLObjects(Nothing, myCmd, Nothing)
                        End Try
                    End If
                Case Else
                    Return -1
            End Select
            '///##################### ab hier kein SQL mehr!!!!!!!!!!!!!!!
        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If
            Return -99
        Finally
            ReleaseSQLObjects(Nothing, myCmd, Nothing)
        End Try
        ' Reached for doLastValue and for every branch that completed without an exception.
        Return 0
    End Function

    ''' <summary>
    ''' The error flag on the attribute makes any direct call fail to compile. Unlike the Object
    ''' overload, this body logs exceptions and swallows them instead of rethrowing.
    ''' </summary>
    <Obsolete("Should not be used, use schreibeDataKonfigLastValueBySName(sName As String, wert As Object, datum As DateTime, conn As DbConnection, ByRef GenerateExOutput As Boolean)", True)>
    Public Overrides Sub schreibeDataKonfigLastValueBySName(sName As String, wert As String, datum As Date, conn As Common.DbConnection, ByRef GenerateExOutput As Boolean)
        Dim mycmd As New SqlCommand
        Try
            mycmd.Connection = conn
            Dim myDKx As New clsDataKonfig
            ' A name missing from _newDataConfigCache is skipped silently and nothing is written.
            If Not _newDataConfigCache.TryGetValue(sName, myDKx) Then
                myDKx = Nothing
                If Not PortingFromFramework.IsNothing(mycmd) Then
                    mycmd.Dispose()
                    mycmd = Nothing
                End If
                Return
            End If
            Select Case myDKx.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    mycmd.CommandText = "UPDATE TDataKonfig SET lastvaluebool=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Integer
                    mycmd.CommandText = "UPDATE TDataKonfig SET lastvalueint=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    mycmd.CommandText = "UPDATE TDataKonfig SET lastvaluenumeric=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' The string form is normalised to a dot decimal separator, so "3,14" is sent
                    ' as "3.14".
                    wert = wert.Replace(",", ".")
                Case clsDataKonfig.DataKonfigTyp._String
                    mycmd.CommandText = "UPDATE TDataKonfig SET lastvaluetext=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Text values are cut to 4000 characters. A 4500-character string keeps its
                    ' first 4000 characters and drops the remaining 500.
                    If wert.Length > 4000 Then
                        wert = wert.Substring(0, 4000)
                    End If
                ' XAML values are handed to the blob writer, which runs without this connection.
                ' TDataKonfig is not updated on this path.
                Case clsDataKonfig.DataKonfigTyp._XAML
                    schreibeDataKonfigBlobLastValueBySName(sName, wert, datum)
                    If Not PortingFromFramework.IsNothing(mycmd) Then
                        mycmd.Dispose()
                        mycmd = Nothing
                    End If
                    Return
                ' Items typed _nix are ignored and write nothing.
                Case clsDataKonfig.DataKonfigTyp._nix
                    If Not PortingFromFramework.IsNothing(mycmd) Then
                        mycmd.Dispose()
                        mycmd = Nothing
                    End If
                    Return
            End Select
            ' The parameter names are the same for every typed statement, so one set of parameters
            ' serves whichever CommandText the Select chose.
            mycmd.Parameters.Clear()
            mycmd.Parameters.AddWithValue("@Value", wert)
            mycmd.Parameters.AddWithValue("@Date", datum)
            mycmd.Parameters.AddWithValue("@sName", sName)
            mycmd.ExecuteNonQuery()
            myDKx = Nothing
            Return
        Catch ex As Exception
            LogError(ex, True, False)
            Return
        Finally
            ReleaseSQLObjects(Nothing, mycmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the item's value type in _newDataConfigCache and writes wert and datum into the
    ''' matching last-value column of TDataKonfig, matched by sName. This is the overload
    ''' ExecuteDBStackItem calls for doLastValue items, and its rethrow is what lets that caller
    ''' return -99.
    ''' </summary>
    Public Overrides Sub schreibeDataKonfigLastValueBySName(sName As String, wert As Object, datum As Date, conn As Common.DbConnection, ByRef GenerateExOutput As Boolean)
        Dim mycmd As New SqlCommand
        Try
            mycmd.Connection = conn
            Dim myDKx As New clsDataKonfig
            If Not _newDataConfigCache.TryGetValue(sName, myDKx) Then
                myDKx = Nothing
                If Not PortingFromFramework.IsNothing(mycmd) Then
                    mycmd.Dispose()
                    mycmd = Nothing
                End If
                Return
            End If
            Select Case myDKx.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    mycmd.CommandText = "UPDATE TDataKonfig SET lastvaluebool=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Integer
                    mycmd.CommandText = "UPDATE TDataKonfig SET lastvalueint=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    mycmd.CommandText = "UPDATE TDataKonfig SET lastvaluenumeric=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' wert arrives as Object, so it is converted to text before the comma is
                    ' replaced. A numeric value therefore reaches SQL as a dot-separated string,
                    ' for example 2,5 becomes "2.5".
                    wert = wert.ToString.Replace(",", ".")
                Case clsDataKonfig.DataKonfigTyp._String
                    mycmd.CommandText = "UPDATE TDataKonfig SET lastvaluetext=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Only string-typed values are limited to 4000 characters. Booleans and
                    ' integers are passed through as their original objects.
                    If wert.ToString.Length > 4000 Then
                        wert = wert.ToString.Substring(0, 4000)
                    End If
                Case clsDataKonfig.DataKonfigTyp._XAML
                    ' CStr converts the object for the string-based blob writer. No TDataKonfig
                    ' row is updated for XAML items here.
                    schreibeDataKonfigBlobLastValueBySName(sName, CStr(wert), datum)
                    If Not PortingFromFramework.IsNothing(mycmd) Then
                        mycmd.Dispose()
                        mycmd = Nothing
                    End If
                    Return
                Case clsDataKonfig.DataKonfigTyp._nix
                    If Not PortingFromFramework.IsNothing(mycmd) Then
                        mycmd.Dispose()
                        mycmd = Nothing
                    End If
                    Return
            End Select
            mycmd.Parameters.Clear()
            mycmd.Parameters.AddWithValue("@Value", wert)
            mycmd.Parameters.AddWithValue("@Date", datum)
            mycmd.Parameters.AddWithValue("@sName", sName)
            mycmd.ExecuteNonQuery()
            myDKx = Nothing
            Return
        Catch ex As Exception
            ' Errors are always logged and then rethrown, whatever GenerateExOutput holds.
            LogError(ex, True, False)
            Throw
        Finally
            ReleaseSQLObjects(Nothing, mycmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The result of each DropColumn call is added to the starting value of 2. If an exception
    ''' occurs, output keeps whatever had been summed before the failure.
    ''' </summary>
    Public Overrides Sub DBUpdate100_101(ByRef output As Integer)
        Try
            output = 2
            output += DropColumn("TBilder", "hoehe", DBConnectionType.ConfigConnection)
            output += DropColumn("TBilder", "breite", DBConnectionType.ConfigConnection)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Public Overrides Sub DBUpdate101_102(ByRef output As Integer)
        Try
            ' The start value equals the number of ALTER statements below. For example, if each
            ' call returned 0, output would stay 4.
            output = 4
            output += DoExecuteNonQuery("ALTER TABLE TConfigApiClass ADD minversion int", DBConnectionType.ConfigConnection, Nothing)
            output += DoExecuteNonQuery("ALTER TABLE TConfigApiClass ADD maxversion int", DBConnectionType.ConfigConnection, Nothing)
            output += DoExecuteNonQuery("ALTER TABLE TConfigApiMethod ADD minversion int", DBConnectionType.ConfigConnection, Nothing)
            output += DoExecuteNonQuery("ALTER TABLE TConfigApiMethod ADD maxversion int", DBConnectionType.ConfigConnection, Nothing)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Public Overrides Sub DBUpdate102_103(ByRef output As Integer)
        Try
            output = 2
            output += DropColumn("TConfigApiClass", "minversion", DBConnectionType.ConfigConnection)
            output += DropColumn("TConfigApiClass", "maxversion", DBConnectionType.ConfigConnection)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Public Overrides Sub DBUpdate104_105(ByRef output As Integer)
        Dim cmd As SqlCommand = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim cmd2 As SqlCommand = Nothing
        Dim dr2 As SqlDataReader = Nothing
        Dim cmd3 As SqlCommand = Nothing
        Dim dr3 As SqlDataReader = Nothing
        Try
            ' Adds hash columns to TUser, then moves stored passwords into salted hashes. Next it
            ' encrypts the passwords in TMailing and the mail and SMS passwords in the system
            ' table, using FullInitInfo.CryptPW. On any exception output is reset to 1.
            output = 3
            output += DoExecuteNonQuery("ALTER TABLE TUser ADD PasswortHash varbinary(256)", DBConnectionType.ConfigConnection, Nothing)
            output += DoExecuteNonQuery("ALTER TABLE TUser ADD HashSalt varbinary(256)", DBConnectionType.ConfigConnection, Nothing)
            output += DoExecuteNonQuery("ALTER TABLE TUser ADD HashIterations int", DBConnectionType.ConfigConnection, Nothing)
            ' Rows with a null or zero ID are skipped in each of the three loops below.
            dr = DoSQLExecuteReader("SELECT ID, PASSWORT FROM TUser", cmd, DBConnectionType.ConfigConnection)
            While dr.Read
                If PortingFromFramework.IsDBNull(dr.Item("id")) Then
                    Continue While
                End If
                Dim userID As Integer = dr.Item("id")
                If userID = 0 Then
                    Continue While
                End If
                Dim basicPW As String = dr.Item("passwort").ToString
                ' Each user gets a fresh salt of clsUser.BasicSaltLength bytes. The hash is
                ' derived from the UTF-8 bytes of the stored password with clsUser.BasicIterations
                ' rounds, and the iteration count is stored next to it.
                Dim mySalt() As Byte = SiMonUserCrypt.GenerateSalt(clsUser.BasicSaltLength)
                Dim myHash() As Byte = SiMonUserCrypt.GenerateHash(System.Text.Encoding.UTF8.GetBytes(basicPW), mySalt, clsUser.BasicIterations, clsUser.BasicHashLength)
                Dim dbParameters As New List(Of DbParameter)
                dbParameters.Add(New SqlParameter("@PasswortHash", myHash))
                dbParameters.Add(New SqlParameter("@HashSalt", mySalt))
                dbParameters.Add(New SqlParameter("@HashIterations", clsUser.BasicIterations))
                dbParameters.Add(New SqlParameter("@ID", userID))
                ' The plain password is cleared only when exactly one row received the hash. A
                ' user whose hash update did not apply keeps its original password text.
                If DoExecuteNonQuery("UPDATE TUser SET PasswortHash=@PasswortHash, HashSalt=@HashSalt, HashIterations=@HashIterations where ID=@ID", DBConnectionType.ConfigConnection, dbParameters) = 1 Then
                    Dim clearParameters As New List(Of DbParameter)
                    clearParameters.Add(New SqlParameter("@ID", userID))
                    DoExecuteNonQuery("UPDATE TUser SET Passwort='' where ID=@ID", DBConnectionType.ConfigConnection, clearParameters)
                End If
                dbParameters.Clear()
                dbParameters = Nothing
            End While

            dr2 = DoSQLExecuteReader("SELECT ID, PASSWORT FROM TMailing", cmd2, DBConnectionType.ConfigConnection)
            While dr2.Read
                If PortingFromFramework.IsDBNull(dr2.Item("id")) Then
                    Continue While
                End If
                Dim mailID As Integer = dr2.Item("id")
                If mailID = 0 Then
                    Continue While
                End If
                ' The stored mail password is encrypted with no blank check, so empty or null
                ' values are encrypted too, null arriving as an empty string via ToString.
                Dim cryptedPW As String = BasicSiMonCrypt.EncryptWithParameters(dr2.Item("passwort").ToString, FullInitInfo.CryptPW, Nothing)
                Dim dbParameters As New List(Of DbParameter)
                dbParameters.Add(New SqlParameter("@Passwort", cryptedPW))
                dbParameters.Add(New SqlParameter("@ID", mailID))
                DoExecuteNonQuery("UPDATE TMailing SET Passwort=@Passwort where ID=@ID", DBConnectionType.ConfigConnection, dbParameters)
                dbParameters.Clear()
                dbParameters = Nothing
            End While

            Dim bezListing As New List(Of String)
            ' Each name carries its own quotes, so the join produces the list 'email_pass',
            ' 'sms_pwd' inside the IN clause.
            bezListing.Add("'email_pass'")
            bezListing.Add("'sms_pwd'")
            ' The system table name depends on the connection type and is formatted into the text.
            ' Rows with a null name or a null or whitespace-only value are skipped below.
            dr3 = DoSQLExecuteReader($"SELECT BEZ, WERTTEXT FROM {getXNSystemNameByConnType(DBConnectionType.ConfigConnection)} where bez in ({String.Join(", ", bezListing)})", cmd3, DBConnectionType.ConfigConnection)
            While dr3.Read
                If PortingFromFramework.IsDBNull(dr3.Item("BEZ")) Then
                    Continue While
                End If
                Dim mybez As String = dr3.Item("BEZ").ToString
                If PortingFromFramework.IsDBNull(dr3.Item("WERTTEXT")) Then
                    Continue While
                End If
                Dim mywerttext As String = dr3.Item("WERTTEXT").ToString
                If String.IsNullOrWhiteSpace(mywerttext) Then
                    Continue While
                End If
                Dim cryptedWerttext As String = BasicSiMonCrypt.EncryptWithParameters(mywerttext, FullInitInfo.CryptPW, Nothing)
                Dim dbParameters As New List(Of DbParameter)
                dbParameters.Add(New SqlParameter("@WERTTEXT", cryptedWerttext))
                dbParameters.Add(New SqlParameter("@BEZ", mybez))
                DoExecuteNonQuery($"UPDATE {getXNSystemNameByConnType(DBConnectionType.ConfigConnection)} SET WERTTEXT=@WERTTEXT where BEZ=@BEZ", DBConnectionType.ConfigConnection, dbParameters)
                dbParameters.Clear()
                dbParameters = Nothing
            End While

        Catch ex As Exception
            LogError(ex, True, False)
            output = 1
        Finally
            ' Each command may still be Nothing if the exception came before its reader was
            ' opened, hence the null-conditional access to its connection.
            ReleaseSQLObjects(cmd?.Connection, cmd, dr)
            ReleaseSQLObjects(cmd2?.Connection, cmd2, dr2)
            ReleaseSQLObjects(cmd3?.Connection, cmd3, dr3)
        End Try
    End Sub

    Public Overrides Sub DBUpdate103_104(ByRef output As Integer)
        Try
            ' The start value of 1 matches the single CREATE TABLE below, whose result is added to
            ' it.
            output = 1
            'REFDK, BACnetType
            '13.10.2017
            output += DoExecuteNonQuery($"CREATE TABLE TConfigBACnetServerProp (REFDK {varchar255Function}, BACnetKey {varchar255Function}, BACnetType integer default 0)", DBConnectionType.ConfigConnection, Nothing)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Public Overrides Sub DBUpdate105_106(ByRef output As Integer)
        Try
            ' The two old Beckhoff tables are dropped and replaced by an instance table and
            ' separate read and write block tables. The start value of 5 matches these five
            ' statements. Unlike the earlier steps, output is reset to 1 on failure.
            output = 5
            output += DoExecuteNonQuery("DROP TABLE TConfigBeckhoffR", DBConnectionType.ConfigConnection, Nothing)
            output += DoExecuteNonQuery("DROP TABLE TConfigBeckhoffW", DBConnectionType.ConfigConnection, Nothing)
            output += DoExecuteNonQuery($"CREATE TABLE TConfigBeckhoffInstances (sname {varchar255Function}, AMSID {varchar255Function},interval integer default 0,readcycle integer default 1, readgrp {varchar255Function} default '',readofs {varchar255Function} default '',readport integer default 301, writecycle integer default 1, writegrp {varchar255Function} default '', writeofs {varchar255Function} default '', writeport integer default 301)", DBConnectionType.ConfigConnection, Nothing)
            output += DoExecuteNonQuery($"CREATE TABLE TConfigBeckhoffRBlocks (refsname {varchar255Function}, offset {varchar10Function},refDK {varchar255Function} default '',BType {varchar255Function} default '',BDevice integer default 0)", DBConnectionType.ConfigConnection, Nothing)
            output += DoExecuteNonQuery($"CREATE TABLE TConfigBeckhoffWBlocks (refsname {varchar255Function}, offset {varchar10Function},refDK {varchar255Function} default '',BType {varchar255Function} default '',BDevice integer default 0)", DBConnectionType.ConfigConnection, Nothing)
        Catch ex As Exception
            LogError(ex, True, False)
            output = 1
        End Try
    End Sub

    Public Overrides Sub DBUpdate106_107(ByRef output As Integer)
        Try
            ' Adds the ViewerVariable integer column to TDataKonfig. On failure the exception is
            ' only logged and output keeps its start value of 1.
            output = 1
            output += DoExecuteNonQuery("ALTER TABLE TDataKonfig ADD ViewerVariable int", DBConnectionType.ConfigConnection, Nothing)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
End Class
