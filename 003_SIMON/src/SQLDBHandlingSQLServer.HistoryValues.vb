' Implements the SQL Server side of the database layer: schema upgrade steps, ADO.NET command and
' parameter factories, generic execute helpers, and loaders for stored history values. Statements
' run on connections from GetNewSqlConnection, picked by a DBConnectionType that defaults to the
' configuration connection, and failures are logged through LogError and turned into sentinel
' return values instead of being rethrown. The statement-based helpers create and release their
' own connection and command, while the command-based helpers attach a connection only when the
' command has none and hand only that attached connection to ReleaseSQLObjects. DoSQLExecuteReader
' leaves its reader open, so its callers release the reader and the command's connection
' afterwards. The value loaders choose one of four value tables by the type that
' getValueTypDataKonfigFromID reports for the ID.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Collections.ObjectModel
Imports PelnoVia

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

#Region "SQLFunctionOverridenProperties"

#End Region

    Public Overrides Sub DBUpdate107_108(ByRef output As Integer)
        Try
            ' Output starts at -1 and grows by whatever schreibeXNSystem returns for the new
            ' setting row.
            output = -1

            output += schreibeXNSystem(New clsXNSystem With {.BEZ = "AllowedCrossNetworks", .WERTTEXT = "*"}, DBConnectionType.ConfigConnection)

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Public Overrides Sub DBUpdate108_109(ByRef output As Integer)
        Try
            ' DDL statements report -1 from ExecuteNonQuery, so a successful ALTER turns the start
            ' value 1 into 0; a failed one returns -999 from DoExecuteNonQuery, giving -998.
            output = 1
            'upgrade TConfigNModbusMasterWriteAddr
            output += DoExecuteNonQuery("ALTER TABLE TCONFIGNMODBUSMASTERWRITEADDR ADD cyclesinterval integer default 60")
            ' A nullable column added with a DEFAULT leaves existing rows NULL in SQL Server, so
            ' this UPDATE fills them; its row count is deliberately not added to output.
            DoExecuteNonQuery("UPDATE TCONFIGNMODBUSMASTERWRITEADDR SET cyclesinterval=60")

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Public Overrides Sub DBUpdate109_1010(ByRef output As Integer)
        Try
            ' Two ALTERs each add -1 on success, so 2 ends at 0; if one fails with -999 the result
            ' is 2 - 999 - 1 = -998.
            output = 2
            'upgrade TConfigBACnetProp
            output += DoExecuteNonQuery("ALTER TABLE TCONFIGBACNETPROP ADD rw integer default 0")
            DoExecuteNonQuery("UPDATE TCONFIGBACNETPROP SET rw=0")

            'upgrade TConfigBACnetTransport
            output += DoExecuteNonQuery("ALTER TABLE TConfigBACnetTransport ADD localIP " & varchar255Function & " default ''")
            DoExecuteNonQuery("UPDATE TConfigBACnetTransport SET localIP=''")

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Public Overrides Function GetDBParameter(name As String, value As Object) As DbParameter
        ' Uses the SqlParameter(name, value) constructor, so the SQL type is inferred from the
        ' runtime type of value.
        Return New SqlParameter(name, value)
    End Function

    Public Overrides Function GetDBCommand() As DbCommand
        Try
            ' The Try only guards construction; the command has no connection until one of the
            ' execute helpers attaches it.
            Return New SqlCommand
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        End Try
    End Function

    Public Overrides Sub DeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection)
        Try
            ' Table names cannot be bound as parameters, so the name is concatenated;
            ' DoExecuteNonQuery logs its own errors and returns -999, and that result is discarded
            ' here.
            DoExecuteNonQuery("DELETE FROM " & tablename, ConnType)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Public Overrides Function DoExecuteReader(_statement As String, ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As DbDataReader
        ' CType throws InvalidCastException for a non-SqlCommand, outside any Try; the cast result
        ' is a temporary, so a command created inside DoSQLExecuteReader for a Nothing argument is
        ' not written back to the caller's variable.
        Return DoSQLExecuteReader(_statement, CType(commandobj, SqlCommand), ConnType)
    End Function

    Public Overloads Function DoSQLExecuteReader(_statement As String, ByRef commandobj As SqlCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As SqlDataReader
        Dim result As SqlDataReader = Nothing
        Dim connectionobj As SqlConnection = Nothing

        Try
            ' The statement text is used only when no command is passed; an existing command runs
            ' its own CommandText.
            If commandobj Is Nothing Then
                commandobj = New SqlCommand With {.CommandText = _statement}
            End If

            ' A connection already on the command is reused as is; ExecuteReader needs it open.
            If commandobj.Connection Is Nothing Then
                connectionobj = GetNewSqlConnection(ConnType)

                commandobj.Connection = connectionobj
            End If

            result = commandobj.ExecuteReader()

            Return result
        Catch ex As Exception
            ' After logging, the method returns Nothing, so callers that call Read on the result
            ' fail inside their own Try.
            LogError(ex, True, False)
        Finally
            ' No objects are passed here, because the returned reader still needs the connection;
            ' the caller must release both.
            ReleaseSQLObjects(Nothing, Nothing, Nothing)
        End Try

        Return result
    End Function

    Public Overrides Function DoExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Dim result As Integer = 0
        Dim connectionobj As SqlConnection = Nothing
        Dim command As SqlCommand = Nothing

        Try
            connectionobj = GetNewSqlConnection(ConnType)
            command = New SqlCommand(_statement, connectionobj)

            ' A SqlParameter can belong to only one parameter collection at a time, so the same
            ' list cannot be added to two live commands.
            If Not IsNothing(SQLParameters) Then
                For Each param As DbParameter In SQLParameters
                    command.Parameters.Add(param)
                Next
            End If

            ' Returns rows affected for INSERT, UPDATE and DELETE and -1 for DDL, which the
            ' upgrade steps rely on.
            result = command.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            ' -999 marks failure for this overload, unlike DoSQLExecuteNonQuery, which returns 0.
            result = -999
        Finally
            ReleaseSQLObjects(connectionobj, command, Nothing)
        End Try

        Return result
    End Function

    Public Overrides Function DoExecuteNonQuery(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Return DoSQLExecuteNonQuery(commandobj, ConnType)
    End Function

    Public Overloads Function DoSQLExecuteNonQuery(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Dim result As Integer = 0
        Dim connectionobj As SqlConnection = Nothing

        Try
            ' With a Nothing command the null-conditional makes the test true, the next assignment
            ' throws NullReferenceException, and the method logs it and returns 0.
            If commandobj?.Connection Is Nothing Then
                connectionobj = GetNewSqlConnection(ConnType)

                commandobj.Connection = connectionobj
            End If

            result = commandobj.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            result = 0
        Finally
            ' connectionobj is Nothing when the caller supplied the connection, so only a
            ' connection opened here is handed over for release.
            ReleaseSQLObjects(connectionobj, CType(commandobj, SqlCommand), Nothing)
        End Try

        Return result
    End Function

    Public Overloads Overrides Function DoExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Dim result As Integer = -1
        Dim connectionobj As SqlConnection = Nothing
        Dim command As SqlCommand = Nothing

        Try
            connectionobj = GetNewSqlConnection(ConnType)
            command = New SqlCommand(_statement, connectionobj)

            If Not IsNothing(SQLParameters) Then
                For Each param As DbParameter In SQLParameters
                    command.Parameters.Add(param)
                Next
            End If

            ' Convert.ToInt32 gives 0 when the query returns no rows (Nothing) and throws on
            ' DBNull, which lands in the Catch and yields -1; a float result of 2.5 rounds to 2.
            result = Convert.ToInt32(command.ExecuteScalar())

            Return result
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(connectionobj, command, Nothing)
        End Try

        Return -1
    End Function

    Public Overloads Overrides Function DoExecuteScalar(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Return DoSQLExecuteScalar(commandobj, ConnType)
    End Function

    Public Overloads Function DoSQLExecuteScalar(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Dim result As Integer = -1
        Dim connectionobj As SqlConnection = Nothing

        Try
            ' Same attach rule as DoSQLExecuteNonQuery: only a command without a connection gets a
            ' new one, and a Nothing command ends in the Catch.
            If commandobj?.Connection Is Nothing Then
                connectionobj = GetNewSqlConnection(ConnType)

                commandobj.Connection = connectionobj
            End If

            ' Same conversion rules as the statement overload: no rows gives 0, a NULL scalar
            ' gives -1.
            result = Convert.ToInt32(commandobj.ExecuteScalar())

            Return result
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(connectionobj, CType(commandobj, SqlCommand), Nothing)
        End Try

        Return -1
    End Function

    Public Overrides Function HandleFormattedHistoryValueQuery(ID As Long, query As String, mode As clsLastgang.CalculationMode) As List(Of LastgangHistoryValue)
        Dim result As New List(Of LastgangHistoryValue)

        Dim pCommand As New SqlCommand
        Dim pReader As SqlDataReader = Nothing
        Dim lghistvalue As LastgangHistoryValue


        Try
            pCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            ' CommandText starts empty, so appending leaves exactly the caller's query.
            pCommand.CommandText += query

            pCommand.Parameters.Clear()
            pCommand.Parameters.AddWithValue("@ID", ID)

            pReader = pCommand.ExecuteReader

            While pReader.Read
                lghistvalue = New LastgangHistoryValue

                ' NULL columns leave the corresponding LastgangHistoryValue field at its default.
                If Not IsDBNull(pReader("Wertsumme")) Then
                    lghistvalue.Value = Convert.ToDouble(pReader("Wertsumme"))
                End If

                If Not IsDBNull(pReader("Stunde")) Then
                    lghistvalue.Hour = Convert.ToInt32(pReader("Stunde"))
                End If

                ' AndAlso skips the Wochentag lookup in other modes, so those queries may omit
                ' that column.
                If mode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek AndAlso Not IsDBNull(pReader("Wochentag")) Then
                    lghistvalue.Weekday = Convert.ToInt32(pReader("Wochentag"))
                End If

                result.Add(lghistvalue)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(pCommand.Connection, pCommand, pReader)
        End Try


        Return result
    End Function

    Public Overrides Function LoadAllWerteByDataKonfig(ID As Long, Optional Upload As Boolean = False, Optional TOP As Long = 0) As ObservableCollection(Of clsValueDate)
        Dim result As New ObservableCollection(Of clsValueDate)

        Dim pCommand As New SqlCommand
        Dim pReader As SqlDataReader = Nothing

        Try
            pCommand.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
            pCommand.CommandText = "SELECT"

            ' A TOP of 0 or less means no row limit; a parameterized TOP needs the parentheses.
            If TOP > 0 Then
                pCommand.CommandText += " TOP (@TOPN)"
            End If

            ' If the type matches none of the cases the text becomes "SELECT WHERE refID=@ID",
            ' execution throws, and an empty collection is returned.
            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    pCommand.CommandText += " * FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    pCommand.CommandText += " * FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    pCommand.CommandText += " * FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    pCommand.CommandText += " * FROM TDataWerteText"
            End Select

            pCommand.CommandText += " WHERE refID=@ID"

            pCommand.Parameters.Clear()

            If TOP > 0 Then
                pCommand.Parameters.AddWithValue("@TOPN", TOP)
            End If

            pCommand.Parameters.AddWithValue("@ID", ID)

            pReader = pCommand.ExecuteReader

            Dim newClass As New clsValueDate

            While pReader.Read
                newClass = New clsValueDate

                If Not IsDBNull(pReader("refID")) Then
                    newClass.refID = Convert.ToInt32(pReader("refID"))
                End If

                If Not IsDBNull(pReader("Datum")) Then
                    newClass.Datum = Convert.ToDateTime(pReader("Datum"))
                End If

                ' Convert.ToString turns DBNull into an empty string, so WertAsString is set for
                ' every row, whatever the type.
                newClass.WertAsString = Convert.ToString(pReader("Wert"))

                ' The type is looked up again for each row to decide which typed field receives
                ' Wert.
                Select Case getValueTypDataKonfigFromID(ID)
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        If Not IsDBNull(pReader("Wert")) Then
                            newClass.WertInt = Convert.ToInt32(pReader("Wert"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        If Not IsDBNull(pReader("Wert")) Then
                            ' A bit value converts to 0 or 1 and is stored as an integer in
                            ' WertBool.
                            newClass.WertBool = Convert.ToInt32(pReader("Wert"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        If Not IsDBNull(pReader("Wert")) Then
                            newClass.WertNumeric = Convert.ToDouble(pReader("Wert"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._String
                        If Not IsDBNull(pReader("Wert")) Then
                            newClass.WertText = Convert.ToString(pReader("Wert"))
                        End If
                End Select

                result.Add(newClass)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        ' Cleanup runs after the Try rather than in a Finally, so it still runs after a logged
        ' error; the extra Close and Dispose calls are harmless on objects already released.
        ReleaseSQLObjects(pCommand.Connection, pCommand, pReader)

        If Not IsNothing(pCommand) Then
            pCommand.Dispose()
            pCommand = Nothing
        End If

        If Not IsNothing(pReader) Then
            pReader.Close()
            pReader.Dispose()
            pReader = Nothing
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns rows with Datum between Von and Bis, both ends inclusive, in ascending order, with
    ''' numeric types normalized into WertNumeric.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTime(ID As Long, Von As Date, Bis As Date) As List(Of clsValueDate)
        Dim result As New List(Of clsValueDate)
        Dim pCommand As New SqlCommand
        Dim pReader As SqlDataReader = Nothing
        Dim selectString As String
        Dim enumType As clsDataKonfig.DataKonfigTyp

        Try
            pCommand.CommandText = "SELECT"

            selectString = "refID,Datum"

            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' Integer values are scaled by the decimal count from getDez, spliced into the
                    ' text: Wert 12345 with getDez 2 gives 123.45, cast to numeric(18,6).
                    pCommand.CommandText += " " & selectString & ",CAST(Wert / POWER(CAST(10 AS float), " & getDez(ID) & ") as numeric(18,6)) AS Wert2 FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    ' A bit value becomes 0 or 1 as a numeric.
                    pCommand.CommandText += " " & selectString & ",CAST(Wert as numeric(18,6)) AS Wert2 FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    pCommand.CommandText += " " & selectString & ",Wert as Wert2 FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    pCommand.CommandText += " " & selectString & ",Wert as Wert2 FROM TDataWerteText"
                Case Else
                    ' An unknown type returns an empty list before any query is run.
                    Return result
            End Select

            pCommand.CommandText += " WHERE refID=@ID"

            pCommand.CommandText += " AND (Datum BETWEEN @Von AND @Bis) ORDER BY DATUM ASC"

            pCommand.Parameters.Clear()
            pCommand.Parameters.AddWithValue("@ID", ID)
            pCommand.Parameters.AddWithValue("@Von", Von)
            pCommand.Parameters.AddWithValue("@Bis", Bis)

            ' pCommand has no connection yet, so DoSQLExecuteReader attaches one to this same
            ' object; the cleanup below reaches it through pCommand.Connection.
            pReader = DoSQLExecuteReader(pCommand.CommandText, pCommand, DBConnectionType.ConfigConnection)

            enumType = getValueTypDataKonfigFromID(ID)

            Dim newClass As New clsValueDate

            While pReader.Read
                newClass = New clsValueDate

                If Not IsDBNull(pReader("refID")) Then
                    newClass.refID = Convert.ToInt32(pReader("refID"))
                End If

                If Not IsDBNull(pReader("Datum")) Then
                    newClass.Datum = Convert.ToDateTime(pReader("Datum"))
                End If

                ' Text rows select Wert2 but have no case here, so they carry only refID and
                ' Datum.
                Select Case enumType
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        If Not IsDBNull(pReader("Wert2")) Then
                            newClass.WertNumeric = Convert.ToDouble(pReader("Wert2"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        If Not IsDBNull(pReader("Wert2")) Then
                            newClass.WertNumeric = Convert.ToDouble(pReader("Wert2"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        If Not IsDBNull(pReader("Wert2")) Then
                            newClass.WertNumeric = Convert.ToDouble(pReader("Wert2"))
                        End If
                End Select

                result.Add(newClass)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        End Try


        ReleaseSQLObjects(pCommand.Connection, pCommand, pReader)

        If Not IsNothing(pReader) Then
            pReader.Close()
            pReader.Dispose()
            pReader = Nothing
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns semicolon-separated text, not a DataTable: the header "refID;Datum;Wert", then one
    ''' line per row with the date in style 121 (yyyy-mm-dd hh:mi:ss.mmm) and a comma as the decimal
    ''' mark.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ID As Long, Von As Date, Bis As Date) As String
        Dim result As String = ""
        Dim pCommand As New SqlCommand
        Dim pReader As SqlDataReader = Nothing
        Dim selectString As String


        Try
            pCommand.CommandText = "SELECT"

            selectString = "CAST(refID AS varchar(20))+';'+CONVERT(varchar(23),DATUM,121)+';'+"

            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' After scaling, numeric(18,6) prints six decimals: Wert 12345 with getDez 2
                    ' becomes "123.450000", then "123,450000".
                    pCommand.CommandText += " " & selectString & "(REPLACE(CAST(Wert / POWER(CAST(10 AS float), " & getDez(ID) & ") as numeric(18,6)),'.',',')) as Txt FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    pCommand.CommandText += " " & selectString & "(REPLACE(CAST(Wert as numeric(18,6)),'.',',')) as Txt  FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    pCommand.CommandText += " " & selectString & "REPLACE(Wert,'.',',') as Txt  FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    pCommand.CommandText += " " & selectString & "Wert as Txt FROM TDataWerteText"
            End Select

            pCommand.CommandText += " WHERE refID=@ID"

            pCommand.CommandText += " AND (Datum BETWEEN @Von AND @Bis) ORDER BY DATUM ASC"

            pCommand.Parameters.Clear()
            pCommand.Parameters.AddWithValue("@ID", ID)
            pCommand.Parameters.AddWithValue("@Von", Von)
            pCommand.Parameters.AddWithValue("@Bis", Bis)

            ' The header is set before the query runs, so a failing query returns only the header,
            ' while an error earlier (for example in getDez) returns an empty string.
            result = "refID;Datum;Wert"

            pReader = DoSQLExecuteReader(pCommand.CommandText, pCommand, DBConnectionType.ConfigConnection)

            While pReader.Read
                ' String concatenation with + yields NULL if any part is NULL, so such rows are
                ' skipped entirely.
                If Not IsDBNull(pReader("Txt")) Then
                    result &= Environment.NewLine & Convert.ToString(pReader("Txt"))
                End If
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        ' The reader and the connection attached by DoSQLExecuteReader are released here, whether
        ' the loop succeeded or not.
        ReleaseSQLObjects(pCommand.Connection, pCommand, pReader)

        If Not IsNothing(pReader) Then
            pReader.Close()
            pReader.Dispose()
            pReader = Nothing
        End If

        Return result
    End Function

End Class
