' Provides the Firebird version of the base database handler: it builds connection strings for the
' config or history database, opens FbConnection objects and runs history-value queries against
' per-type value tables. Each query method creates its own FbCommand and opens a fresh connection
' through GetNewFBConnection. Its Finally block hands connection, command and reader to
' ReleaseFBObjects. Errors are logged instead of thrown, so callers get a default result (0, -1,
' an empty string or Nothing). Pooling is off in the connection string, so every opened connection
' is a real server connection that is closed again on release.
Imports PelnoVia.DBQuerryString
Imports PelnoVia

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Firebird SQL fragments for the current time and for column types; the same values are
    ''' assigned again in CustomInitBeforeBaseInit.
    ''' </summary>
    Dim getDateFunction As String = "current_timestamp"
    Dim varcharMaxFunction As String = "VARCHAR(4000)"
    Dim varchar255Function As String = "VARCHAR(255)"
    Dim varchar10Function As String = "VARCHAR(10)"
    Dim numeric18_6Function As String = "NUMERIC(18,6)"

    Public Sub New(initInfo As clsIniOutput, Optional CallBaseInit As Boolean = True)
        MyBase.New(initInfo, CallBaseInit)
    End Sub

    ''' <summary>
    ''' VB runs field initializers only after the base constructor returns, so these assignments
    ''' give the fields their values even if this override runs during base construction.
    ''' </summary>
    Public Overrides Sub CustomInitBeforeBaseInit()
        Try
            getDateFunction = "current_timestamp"
            varcharMaxFunction = "VARCHAR(4000)"
            varchar255Function = "VARCHAR(255)"
            varchar10Function = "VARCHAR(10)"
            numeric18_6Function = "NUMERIC(18,6)"
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the stored history rows whose refid equals dk.ID. It returns -1 when no value table
    ''' name can be found. It returns 0 when the query fails, for example when no connection could
    ''' be opened, and the error is logged.
    ''' </summary>
    Public Overrides Function GetHistoryValueCount(dk As clsDataKonfig) As Integer
        Dim Ergebnis As Integer = 0
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim ValueTable As String

        Try
            ValueTable = GetHistoryValueTableName(dk)
            If String.IsNullOrWhiteSpace(ValueTable) Then
                Return -1
            End If
            cmd.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)
            cmd.CommandText = "SELECT COUNT(*)"
            cmd.CommandText &= " FROM " & ValueTable
            cmd.CommandText &= " WHERE refid=@refid"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@refid", dk.ID)
            ' COUNT(*) comes back as a 64-bit value and is narrowed with Convert.ToInt32.
            Ergebnis = Convert.ToInt32(cmd.ExecuteScalar)
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, False)
        Finally
            ' Also runs after the early Return -1; cmd.Connection is still Nothing there, so only
            ' the command is disposed.
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return Ergebnis
    End Function

    ''' <summary>
    ''' Same count as above, but limited to rows whose Datum lies in the inclusive range Von..Bis.
    ''' </summary>
    Public Overrides Function GetHistoryValueCount(dk As clsDataKonfig, Optional Von As Date = Nothing, Optional Bis As Date = Nothing) As Integer
        Dim Ergebnis As Integer = 0
        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim ValueTable As String

        Try
            ' An omitted Date is Date.MinValue, so missing bounds widen the range: with only Bis
            ' given, every row up to and including Bis is counted.
            If Von = Nothing Then Von = Date.MinValue
            If Bis = Nothing Then Bis = Date.MaxValue
            ValueTable = GetHistoryValueTableName(dk)
            If String.IsNullOrWhiteSpace(ValueTable) Then
                Return -1
            End If
            cmd.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)
            cmd.CommandText = "SELECT COUNT(*)"
            cmd.CommandText &= " FROM " & ValueTable
            cmd.CommandText &= " WHERE refid=@refid"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@refid", dk.ID)
            ' Appended after the refid condition, so the two conditions are joined by AND.
            cmd.CommandText &= " AND (Datum BETWEEN @von AND @bis)"
            cmd.Parameters.AddWithValue("@von", Von)
            cmd.Parameters.AddWithValue("@bis", Bis)
            Ergebnis = Convert.ToInt32(cmd.ExecuteScalar)
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return Ergebnis
    End Function

    ''' <summary>
    ''' Returns all values of one data item in the range as a single string. Firebird's LIST
    ''' aggregate joins "datum$value" pairs with '#', so two rows give "d1$v1#d2$v2", with the
    ''' timestamp rendered as text by Firebird.
    ''' </summary>
    Public Overrides Function GetHistoryValuesSingleString(ID As Long, Von As Date, Bis As Date) As String
        Dim Ergebnis As String = ""

        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim dbReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing

        Try
            cmd.CommandText = "SELECT List(datum||'$'||Wert2, '#') AS ResultString FROM (SELECT datum"
            ' Left empty, so the inner select list is just datum followed by the comma-prefixed
            ' value column added below.
            Dim idColumnSelectText As String = ""
            ' The data item's type selects the value table. If the type matches no case, no value
            ' column or FROM clause is added, the statement fails, the error is logged and an
            ' empty string is returned.
            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' Integer values are scaled by the item's decimal places: with getDez(ID) = 2,
                    ' a stored 1234 becomes 12.34 as NUMERIC(18,6).
                    cmd.CommandText &= " " & idColumnSelectText & ",CAST(Wert / POWER(10, " & getDez(ID) & ") as numeric(18,6)) AS Wert2 FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    cmd.CommandText &= " " & idColumnSelectText & ",CAST(Wert as numeric(18,6)) AS Wert2 FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    cmd.CommandText &= " " & idColumnSelectText & ",Wert as Wert2 FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    cmd.CommandText &= " " & idColumnSelectText & ",Wert as Wert2 FROM TDataWerteText"
            End Select

            ' Closes the derived table t; LIST aggregates over its rows, so the outer query yields
            ' exactly one row.
            cmd.CommandText &= " WHERE refID=@ID AND (Datum BETWEEN @von AND @bis)) AS t"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            cmd.Parameters.AddWithValue("@von", Von)
            cmd.Parameters.AddWithValue("@bis", Bis)

            cmd.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)
            dbReader = cmd.ExecuteReader()
            Dim ValueTyp As clsDataKonfig.DataKonfigTyp = getValueTypDataKonfigFromID(ID)
            ' When no rows match, LIST returns NULL; the DBNull check then leaves the result as an
            ' empty string.
            While dbReader.Read
                If Not PelnoVia.PortingFromFramework.IsDBNull(dbReader.Item("ResultString")) Then
                    Ergebnis = dbReader.Item("ResultString").ToString
                End If
            End While
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, dbReader)
        End Try

        Return Ergebnis
    End Function

    ''' <summary>
    ''' Hands out an already opened FbConnection typed as DbConnection. The caller owns it and
    ''' should return it through ReleaseDBObject.
    ''' </summary>
    Overrides Function GetNewConnection(ConnType As PelnoVia.DBConnectionType) As System.Data.Common.DbConnection
        Try
            Return GetNewFBConnection(ConnType)
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the connection before returning it. If opening fails, the error is logged and Nothing
    ''' is returned, so the caller's later command execution raises an error instead.
    ''' </summary>
    Function GetNewFBConnection(ConnType As PelnoVia.DBConnectionType) As FirebirdSql.Data.FirebirdClient.FbConnection
        Try
            Dim RetVal As New FirebirdSql.Data.FirebirdClient.FbConnection(GetNewConnectionString(ConnType))
            RetVal.Open()
            Return RetVal
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The CType result is a temporary value, so clearing it inside ReleaseFBObject leaves the
    ''' caller's own variable unchanged; only the object is disposed.
    ''' </summary>
    Public Overrides Sub ReleaseDBObject(ByRef someCommand As Data.Common.DbCommand)
        ReleaseFBObject(CType(someCommand, FirebirdSql.Data.FirebirdClient.FbCommand))
    End Sub

    Public Sub ReleaseFBObject(ByRef someCommand As FirebirdSql.Data.FirebirdClient.FbCommand)
        Try
            If Not PelnoVia.PortingFromFramework.IsNothing(someCommand) Then
                someCommand.Dispose()
                someCommand = Nothing
            End If
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Releases in the order connection, command, reader and skips any that are Nothing. Overload
    ''' resolution picks the matching ReleaseFBObject for each argument's type.
    ''' </summary>
    Public Sub ReleaseFBObjects(ByRef someConnection As FirebirdSql.Data.FirebirdClient.FbConnection,
                                 ByRef someCommand As FirebirdSql.Data.FirebirdClient.FbCommand,
                                 ByRef someReader As FirebirdSql.Data.FirebirdClient.FbDataReader)
        Try
            If someConnection IsNot Nothing Then
                ReleaseFBObject(someConnection)
            End If
            If someCommand IsNot Nothing Then
                ReleaseFBObject(someCommand)
            End If
            If someReader IsNot Nothing Then
                ReleaseFBObject(someReader)
            End If
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, False)
        End Try
    End Sub

    Public Overrides Sub ReleaseDBObject(ByRef someConnection As Data.Common.DbConnection)
        ReleaseFBObject(CType(someConnection, FirebirdSql.Data.FirebirdClient.FbConnection))
    End Sub
    ''' <summary>
    ''' Closes before disposing, then clears the caller's variable through ByRef so it cannot be
    ''' reused.
    ''' </summary>
    Public Sub ReleaseFBObject(ByRef someConnection As FirebirdSql.Data.FirebirdClient.FbConnection)
        Try
            If Not PelnoVia.PortingFromFramework.IsNothing(someConnection) Then
                someConnection.Close()
                someConnection.Dispose()
                someConnection = Nothing
            End If
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the command and connection overloads, this casts to a local copy and clears the ByRef
    ''' parameter itself, so the caller's reference does become Nothing.
    ''' </summary>
    Public Overrides Sub ReleaseDBObject(ByRef someReader As Data.Common.DbDataReader)
        Try
            If Not PelnoVia.PortingFromFramework.IsNothing(someReader) Then
                Dim dbR As FirebirdSql.Data.FirebirdClient.FbDataReader = CType(someReader, FirebirdSql.Data.FirebirdClient.FbDataReader)
                dbR.Close()
                dbR.Dispose()
                someReader = Nothing
            End If
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, False)
        End Try
    End Sub

    Public Sub ReleaseFBObject(ByRef someReader As FirebirdSql.Data.FirebirdClient.FbDataReader)
        Try
            If Not PelnoVia.PortingFromFramework.IsNothing(someReader) Then
                someReader.Close()
                someReader.Dispose()
                someReader = Nothing
            End If
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the FirebirdClient connection string for the config or history database from the
    ''' matching FullInitInfo fields. Any other connection type returns an empty string, and so does
    ''' an exception during building.
    ''' </summary>
    Public Overrides Function GetNewConnectionString(ConnType As PelnoVia.DBConnectionType) As String
        Dim sReturn As String = ""
        Try
            Dim DBUser As String = ""
            Dim DBPass As String = ""
            Dim DBName As String = ""
            Dim DBServer As String = ""
            ' Starts at 3050, the usual Firebird port, before ServerPortSplit may replace it from
            ' the server text.
            Dim DBPort As Integer = 3050
            Dim DBPortText As String = ""

            Select Case ConnType
                Case DBConnectionType.ConfigConnection
                    DBName = FullInitInfo.DBNameC
                    ' When the server entry can be split into host and port, the host part is used
                    ' as DataSource; otherwise the whole entry is used.
                    If PelnoVia.RegExHelper.ServerPortSplit(FullInitInfo.DBServerC, DBPortText, DBPort) Then
                        DBServer = DBPortText
                    Else
                        DBServer = FullInitInfo.DBServerC
                    End If
                    DBUser = FullInitInfo.DBUserC
                    DBPass = FullInitInfo.DBPassC
                Case DBConnectionType.HistoryConnection
                    DBName = FullInitInfo.DBNameH
                    If PelnoVia.RegExHelper.ServerPortSplit(FullInitInfo.DBServerH, DBPortText, DBPort) Then
                        DBServer = DBPortText
                    Else
                        DBServer = FullInitInfo.DBServerH
                    End If
                    DBUser = FullInitInfo.DBUserH
                    DBPass = FullInitInfo.DBPassH
                Case Else
                    Return sReturn
            End Select
            ' Pooling=false makes each Close end the server session. ServerType=0 selects a normal
            ' client/server connection rather than embedded. NoWait=false lets transactions wait
            ' on locks, and LockTimeoutWaitTransactions limits that wait.
            sReturn = "User=" & DBUser & ";Password=" & DBPass & ";Database=" & DBName & ";DataSource=" & DBServer & ";Port=" & DBPort.ToString & ";Connection lifetime=15;Pooling=false;" &
                      "Packet Size=8192;ServerType=0;Fetch Size=10000 ;NoWait=false ;LockTimeoutWaitTransactions=10 ;"
        Catch ex As Exception
            modLogWrapperDLL.LogError(ex, True, False)
        End Try
        Return sReturn
    End Function

End Class
