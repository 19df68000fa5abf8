' Implements the database layer for SQL Server: it builds connection strings from the config or
' history settings, opens SqlConnections, counts and aggregates history values, and frees ADO.NET
' objects. Each query method opens its own history connection through GetNewSqlConnection and runs
' one parameterised command. In its Finally block it hands the connection, command and reader to
' ReleaseSQLObjects. Errors are logged through LogError and turned into neutral results (0, an
' empty string or Nothing) instead of being thrown. The private type-name fields hold SQL Server
' spellings of common column types once CustomInitBeforeBaseInit has run.
Option Explicit On
Imports System.Data.Common
Imports System.Data.SqlClient
Imports PelnoVia
Imports System.Runtime.InteropServices
Imports SIMON.modLogWrapperDLL

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

    Private autoincText As String = ""

    ''' <summary>
    ''' These type strings start empty and only hold SQL Server syntax after
    ''' CustomInitBeforeBaseInit has assigned them.
    ''' </summary>
    Private varcharMaxFunction As String = ""
    Private varchar255Function As String = ""
    Private BlobFunction As String = ""
    Private BlobTextFunction As String = ""
    Private numeric18_6Function As String = ""
    Private timestampFunction As String = ""
    Private varchar10Function As String = ""

    ''' <summary>
    ''' CallBaseInit is passed on unchanged, so the base constructor decides whether base
    ''' initialisation runs during construction.
    ''' </summary>
    Public Sub New(ByVal initInfo As clsIniOutput, Optional ByVal CallBaseInit As Boolean = True)
        MyBase.New(initInfo, CallBaseInit)
    End Sub

    ''' <summary>
    ''' Eine oder mehrere Variablen so initialisieren, dass sie bei der Initialisierung der Tabellennamen berücksichtigt werden können
    ''' </summary>
    Public Overrides Sub CustomInitBeforeBaseInit()
        Try
            varcharMaxFunction = "VARCHAR(4000)"
            varchar255Function = "VARCHAR(255)"
            varchar10Function = "VARCHAR(10)"
            numeric18_6Function = "NUMERIC(18,2)"
            BlobFunction = "image"
            BlobTextFunction = "ntext"
            ' IDENTITY(1,1) makes SQL Server number new rows 1, 2, 3 and so on, starting at 1 with
            ' step 1.
            autoincText = "int IDENTITY(1,1) NOT NULL"
            timestampFunction = "datetime"
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the history rows whose refid equals dk.ID. It returns -1 when
    ''' GetHistoryValueTableName yields no table name. It returns 0 when connecting or querying
    ''' fails, because the exception is logged and ret keeps its initial value.
    ''' </summary>
    Public Overrides Function GetHistoryValueCount(ByVal dk As clsDataKonfig) As Integer
        Dim ret As Integer = 0
        Dim SQLcommand As New SqlCommand
        Dim tableName As String
        Try
            tableName = GetHistoryValueTableName(dk)
            If String.IsNullOrWhiteSpace(tableName) Then
                ' Returning inside Try still runs Finally. Connection is still Nothing here, so
                ' only the command is disposed.
                Return -1
            End If
            SQLcommand.Connection = GetNewSqlConnection(DBConnectionType.HistoryConnection)
            SQLcommand.CommandText = "SELECT COUNT(*)"
            ' The table name is concatenated rather than passed as a parameter, because SQL
            ' parameters cannot stand for identifiers.
            SQLcommand.CommandText &= " FROM " & tableName
            SQLcommand.CommandText &= " WHERE refid=@refid"

            SQLcommand.Parameters.Clear()
            SQLcommand.Parameters.AddWithValue("@refid", dk.ID)
            ret = Convert.ToInt32(SQLcommand.ExecuteScalar)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Connection is a property passed ByRef, so Visual Basic copies the Nothing set by the
            ' release routine back into it.
            ReleaseSQLObjects(SQLcommand.Connection, SQLcommand, Nothing)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Gives the same count as the other overload, but only for rows whose Datum lies in the
    ''' inclusive range from Von to Bis.
    ''' </summary>
    Public Overrides Function GetHistoryValueCount(dk As clsDataKonfig, Optional Von As DateTime = Nothing, Optional Bis As DateTime = Nothing) As Integer
        Dim ret As Integer = 0
        Dim SQLcommand As New SqlCommand
        Dim tableName As String
        Try
            ' Comparing a DateTime to Nothing tests for its default, DateTime.MinValue. If only
            ' Von is given, Bis becomes DateTime.MaxValue and every row from Von onward is
            ' counted.
            If Von = Nothing Then
                Von = DateTime.MinValue
            End If
            If Bis = Nothing Then
                Bis = DateTime.MaxValue
            End If
            tableName = GetHistoryValueTableName(dk)
            If String.IsNullOrWhiteSpace(tableName) Then
                Return -1
            End If
            SQLcommand.Connection = GetNewSqlConnection(DBConnectionType.HistoryConnection)
            SQLcommand.CommandText = "SELECT COUNT(*)"
            SQLcommand.CommandText &= " FROM " & tableName
            SQLcommand.CommandText &= " WHERE refid=@refid"

            SQLcommand.Parameters.Clear()
            SQLcommand.Parameters.AddWithValue("@refid", dk.ID)
            SQLcommand.CommandText &= " AND (Datum BETWEEN @von AND @bis)"
            ' DateTime2 is used because its range includes DateTime.MinValue, which SQL Server's
            ' datetime type cannot hold.
            SQLcommand.Parameters.Add("@von", SqlDbType.DateTime2).Value = Von
            SQLcommand.Parameters.Add("@bis", SqlDbType.DateTime2).Value = Bis
            ret = Convert.ToInt32(SQLcommand.ExecuteScalar)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(SQLcommand.Connection, SQLcommand, Nothing)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns all history values of ID between Von and Bis as one string built on the server with
    ''' STRING_AGG. Each row becomes timestamp$value, and rows are joined by #. With no matching
    ''' rows STRING_AGG yields NULL and the result stays empty; errors also leave it empty.
    ''' </summary>
    Public Overrides Function GetHistoryValuesSingleString(ID As Long, Von As Date, Bis As Date) As String
        Dim ret As String = ""
        Dim SQLcmd As New SqlCommand
        Dim Reader As SqlDataReader = Nothing
        Try
            ' Style 121 applied to datetime2(4) gives the date, the time and four fractional
            ' second digits, exactly 24 characters, so varchar(24) holds it in full.
            SQLcmd.CommandText = "SELECT STRING_AGG(CONVERT(varchar(24),CAST(datum AS datetime2(4)),121)+'$'+CONVERT(varchar(max),Wert2),'#') AS ResultString FROM (SELECT datum"
            Dim repairStr As String = ""

            ' The value type of ID selects the source table and how Wert becomes Wert2. A type
            ' matching no Case leaves the statement without FROM, so the server rejects it, the
            ' error is logged and an empty string is returned.
            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' Integer values are stored scaled. Dividing by 10 to the power of getDez(ID)
                    ' restores the decimals: Wert 12345 with getDez 2 gives 123.450000 after the
                    ' numeric(18,6) cast.
                    SQLcmd.CommandText &= " " & repairStr & ",CAST(Wert / POWER(CAST(10 AS float), " & getDez(ID) & ") as numeric(18,6)) AS Wert2 FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    ' Casting to numeric(18,6) formats bool values the same way as the other
                    ' numeric types.
                    SQLcmd.CommandText &= " " & repairStr & ",CAST(Wert as numeric(18,6)) AS Wert2 FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    SQLcmd.CommandText &= " " & repairStr & ",Wert as Wert2 FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    SQLcmd.CommandText &= " " & repairStr & ",Wert as Wert2 FROM TDataWerteText"
            End Select
            SQLcmd.CommandText &= " WHERE refID=@ID"
            ' The closing parenthesis ends the derived table t that STRING_AGG reads from.
            SQLcmd.CommandText &= " AND (Datum BETWEEN @von AND @bis)) AS t"

            SQLcmd.Parameters.Clear()
            SQLcmd.Parameters.AddWithValue("@ID", ID)
            SQLcmd.Parameters.Add("@von", SqlDbType.DateTime2).Value = Von
            SQLcmd.Parameters.Add("@bis", SqlDbType.DateTime2).Value = Bis
            SQLcmd.Connection = GetNewSqlConnection(DBConnectionType.HistoryConnection)
            Reader = SQLcmd.ExecuteReader
            getValueTypDataKonfigFromID(ID)
            ' STRING_AGG without GROUP BY returns a single row, so this loop reads at most one
            ' value.
            While Reader.Read
                If Not IsDBNull(Reader("ResultString")) Then
                    ret = Reader("ResultString").ToString
                End If
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(SQLcmd.Connection, SQLcmd, Reader)
        End Try
        Return ret
    End Function

#Region "DB-Objekte freigeben"
    ''' <summary>
    ''' Gibt ein neues, geöffnetes Objekt vom Typ SqlConnection zurück
    ''' </summary>
    Public Overrides Function GetNewConnection(ConnType As DBConnectionType) As DbConnection
        Try
            Return GetNewSqlConnection(ConnType)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The connection is opened before it is returned, so callers can execute commands at once. On
    ''' failure the error is logged and Nothing is returned, so the caller's next command fails and
    ''' lands in its own Catch.
    ''' </summary>
    Public Function GetNewSqlConnection(ConnType As DBConnectionType) As SqlConnection
        Try
            Dim conn As New SqlConnection(GetNewConnectionString(ConnType))
            conn.Open()
            Return conn
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Gibt ein Objekt vom Typ <see cref="DbCommand">SqlCommand</see> frei (auch aus Abwärtskompatibilitätsgründen implementiert)
    ''' </summary>
    ''' <param name="someCommand">Das freizugebende Objekt</param>
    Public Overrides Sub ReleaseDBObject(ByRef someCommand As DbCommand)
        ' The cast sits outside any Try, so a command that is not a SqlCommand throws to the
        ' caller. The cast result is passed ByRef as a temporary, so the caller's variable keeps
        ' its reference.
        ReleaseSQLObject(CType(someCommand, SqlCommand))
    End Sub
    Public Sub ReleaseSQLObject(ByRef someCommand As SqlCommand)
        Try
            If Not IsNothing(someCommand) Then
                someCommand.Dispose()
                someCommand = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Gibt ein oder mehrere Objekte vom Typ <see cref="SqlClient">SqlConnection, SqlCommand und SqlDataReader</see> frei
    ''' </summary>
    ''' <param name="someConnection">Die freizugebende <see cref="SqlClient.SqlConnection">Verbindung</see> (optional)</param>
    ''' <param name="someCommand">Das freizugebende <see cref="SqlClient.SqlCommand">Objekt</see> (optional)</param>
    ''' <param name="someReader">Der frezugebende <see cref="SqlClient.SqlDataReader">Reader</see> (optional)</param>
    Public Sub ReleaseSQLObjects(ByRef someConnection As SqlConnection, ByRef someCommand As SqlCommand, ByRef someReader As SqlDataReader)
        ' Frees the connection, then the command, then the reader. Overload resolution on each
        ' argument's static type picks the matching ReleaseSQLObject, and each ByRef argument is
        ' left as Nothing.
        Try
            If someConnection IsNot Nothing Then
                ReleaseSQLObject(someConnection)
            End If
            If someCommand IsNot Nothing Then
                ReleaseSQLObject(someCommand)
            End If
            If someReader IsNot Nothing Then
                ReleaseSQLObject(someReader)
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Gibt ein Objekt vom Typ Connection frei
    ''' </summary>
    ''' <param name="someConnection">Das freizugebende Objekt</param>
    Public Overrides Sub ReleaseDBObject(ByRef someConnection As DbConnection)
        ReleaseSQLObject(CType(someConnection, SqlConnection))
    End Sub
    Public Sub ReleaseSQLObject(ByRef someConnection As SqlConnection)
        Try
            If Not IsNothing(someConnection) Then
                ' Close is called before Dispose, and the ByRef parameter is cleared afterwards so
                ' the caller's variable no longer points at the disposed connection.
                someConnection.Close()
                someConnection.Dispose()
                someConnection = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Gibt ein Objekt vom Typ DataReader frei (auch für Abwärtskompatibilitätsgründe implementiert)
    ''' </summary>
    ''' <param name="someReader">Das freizugebende Objekt</param>
    Public Overrides Sub ReleaseDBObject(ByRef someReader As DbDataReader)
        Try
            If Not IsNothing(someReader) Then
                ' Unlike the command and connection overloads, this one casts inside its Try, so a
                ' reader of another type is logged instead of thrown.
                CType(someReader, SqlDataReader).Close()
                CType(someReader, SqlDataReader).Dispose()
                someReader = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
    Public Sub ReleaseSQLObject(ByRef someReader As SqlDataReader)
        Try
            If Not IsNothing(someReader) Then
                someReader.Close()
                someReader.Dispose()
                someReader = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Uses the config or the history settings of FullInitInfo, depending on ConnType; any other
    ''' type returns an empty string. Example: DBNameH Hist and DBServerH Srv give Initial
    ''' Catalog=Hist;Data Source=Srv; followed by the user and password entries.
    ''' </summary>
    Public Overrides Function GetNewConnectionString(ConnType As DBConnectionType) As String
        Dim ret As String = ""
        Try
            Dim uid As String = ""
            Dim pass As String = ""
            Dim dbName As String = ""
            Dim dbServer As String = ""
            If ConnType = DBConnectionType.ConfigConnection Then
                dbName = FullInitInfo.DBNameC
                dbServer = FullInitInfo.DBServerC
                uid = FullInitInfo.DBUserC
                pass = FullInitInfo.DBPassC
            ElseIf ConnType = DBConnectionType.HistoryConnection Then
                dbName = FullInitInfo.DBNameH
                dbServer = FullInitInfo.DBServerH
                uid = FullInitInfo.DBUserH
                pass = FullInitInfo.DBPassH
            Else
                Return ret
            End If
            ret = "Initial Catalog=" & dbName & ";Data Source=" & dbServer & ";Uid=" & uid & "; Pwd=" & pass & ";"

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return ret
    End Function

End Class
