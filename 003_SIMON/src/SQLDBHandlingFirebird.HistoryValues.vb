' Reads stored history values for configured data points from a Firebird database and returns them
' as value objects, plain lists or semicolon-separated text. Most methods follow the same path:
' obtain a connection (usually of the history type), pick the value table by the ID's value type
' from getValueTypDataKonfigFromID, bind the ID as @ID, read the rows, and hand connection,
' command and reader to ReleaseFBObjects. The four value tables are read through the columns
' refID, Datum and Wert. Errors are passed to LogError and not rethrown, so a method returns
' whatever it had built when the error occurred (0 for the scalar calls).
#Region "imports"

Imports FirebirdSql.Data.FirebirdClient
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Collections.ObjectModel
Imports PelnoVia
Imports PelnoVia.PortingFromFramework
Imports Newtonsoft.Json

#End Region ' imports

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Runs a statement on a new connection of ConnType and returns its single result as an
    ''' Integer. Any exception is logged and turns the result into 0, so a failed statement and a
    ''' genuine 0 look the same to the caller. Connection and command are released in Finally on
    ''' both paths.
    ''' </summary>
    Public Overrides Function DoExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Dim InRecCnt As Integer
        Dim objFBCommand As FbCommand
        Dim objFBConnection As FbConnection = Nothing

        objFBCommand = Nothing
        Try
            objFBConnection = GetNewFBConnection(ConnType)
            objFBCommand = New FbCommand(_statement, objFBConnection)
            If Not IsNothing(SQLParameters) Then
                ' Parameters are attached in list order; their names must match the placeholders
                ' used in the statement.
                For Each p As DbParameter In SQLParameters
                    objFBCommand.Parameters.Add(p)
                Next
            End If
            ' ExecuteScalar yields the first column of the first row. With no rows it returns
            ' Nothing, which Convert.ToInt32 maps to 0. A DBNull or non-numeric value throws and
            ' ends up in the Catch.
            InRecCnt = Convert.ToInt32(objFBCommand.ExecuteScalar())

        Catch ex As Exception
            LogError(ex, True, False)
            InRecCnt = 0
        Finally
            ReleaseFBObjects(objFBConnection, objFBCommand, Nothing)
        End Try
        Return InRecCnt
    End Function

    ''' <summary>
    ''' Overload for a prepared command; it delegates to the Firebird-specific version.
    ''' </summary>
    Public Overrides Function DoExecuteScalar(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Return DoFBExecuteScalar(commandobj, ConnType)
    End Function


    ''' <summary>
    ''' Executes a caller-built command, reusing its connection when it has one and otherwise
    ''' attaching a new one of ConnType. The command must be an FbCommand, because Finally casts it
    ''' to that type for release.
    ''' </summary>
    Public Function DoFBExecuteScalar(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.ConfigConnection) As Integer
        Dim InRecCnt As Integer
        Dim objFBConnection As FbConnection = Nothing

        Try
            ' The null-conditional makes this true when commandobj itself is Nothing; the
            ' assignment below then throws, and the Catch logs it and returns 0.
            If commandobj?.Connection Is Nothing Then
                objFBConnection = GetNewFBConnection(ConnType)
                commandobj.Connection = objFBConnection
            End If

            InRecCnt = Convert.ToInt32(commandobj.ExecuteScalar())

        Catch ex As Exception
            LogError(ex, True, False)
            InRecCnt = 0
        Finally
            ' objFBConnection is still Nothing when the caller supplied the connection, so only a
            ' connection opened here is passed for release.
            ReleaseFBObjects(objFBConnection, CType(commandobj, FbCommand), Nothing)
        End Try
        Return InRecCnt
    End Function

    Public Overrides Function HandleFormattedHistoryValueQuery(ID As Long, query As String, mode As clsLastgang.CalculationMode) As List(Of LastgangHistoryValue)

        Dim ret As New List(Of LastgangHistoryValue)
        Dim objFBCommand As New FbCommand
        Dim objFBreader As FbDataReader = Nothing

        Try
            objFBCommand.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)
            ' A new FbCommand has empty text, so appending here amounts to setting the query.
            objFBCommand.CommandText += query

            objFBCommand.Parameters.Clear()
            objFBCommand.Parameters.AddWithValue("@ID", ID)

            objFBreader = objFBCommand.ExecuteReader()

            Dim tmp As LastgangHistoryValue

            While objFBreader.Read()
                tmp = New LastgangHistoryValue
                If Not IsDBNull(objFBreader.Item("Wertsumme")) Then
                    tmp.Value = Convert.ToDouble(objFBreader.Item("Wertsumme"))
                End If
                If Not IsDBNull(objFBreader.Item("Stunde")) Then
                    tmp.Hour = Convert.ToInt32(objFBreader.Item("Stunde"))
                End If
                ' Wochentag is read only in SevenDays24HoursPerWeek mode, so queries for other
                ' modes need not select it.
                If mode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek AndAlso Not IsDBNull(objFBreader.Item("Wochentag")) Then
                    tmp.Weekday = Convert.ToInt32(objFBreader.Item("Wochentag"))
                End If
                ret.Add(tmp)
            End While


        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(objFBCommand.Connection, objFBCommand, objFBreader)
        End Try
        Return ret
    End Function

    Public Overrides Function LoadAllWerteByDataKonfig(ID As Long, Optional Upload As Boolean = False, Optional TOP As Long = 0L) As ObservableCollection(Of clsValueDate)
        Dim dtAll As New ObservableCollection(Of clsValueDate)
        Dim objFBCommand As New FbCommand
        Dim objFBreader As FbDataReader = Nothing

        Try
            objFBCommand.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)
            objFBCommand.CommandText = "SELECT"
            If TOP > 0 Then
                objFBCommand.CommandText += " FIRST @TOPN"
            End If
            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    objFBCommand.CommandText += " * FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    objFBCommand.CommandText += " * FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    objFBCommand.CommandText += " * FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    objFBCommand.CommandText += " * FROM TDataWerteText"
            End Select
            objFBCommand.CommandText += " WHERE refID=@ID"

            objFBCommand.Parameters.Clear()
            If TOP > 0 Then
                objFBCommand.Parameters.AddWithValue("@TOPN", TOP)
            End If
            objFBCommand.Parameters.AddWithValue("@ID", ID)

            objFBreader = objFBCommand.ExecuteReader()

            Dim tmp As New clsValueDate
            While objFBreader.Read()
                ' A fresh object per row keeps each collection entry distinct; reusing one
                ' instance would fill the list with references to the last row.
                tmp = New clsValueDate

                If Not IsDBNull(objFBreader.Item("refID")) Then tmp.refID = Convert.ToInt32(objFBreader.Item("refID"))
                If Not IsDBNull(objFBreader.Item("Datum")) Then tmp.Datum = Convert.ToDateTime(objFBreader.Item("Datum"))
                ' WertAsString is filled for every type. A DBNull converts to an empty string,
                ' while the typed field below stays unset.
                tmp.WertAsString = Convert.ToString(objFBreader.Item("Wert"))
                ' The type is looked up again for every row, always for the same ID.
                Select Case getValueTypDataKonfigFromID(ID)
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        If Not IsDBNull(objFBreader.Item("Wert")) Then tmp.WertInt = Convert.ToInt32(objFBreader.Item("Wert"))
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        If Not IsDBNull(objFBreader.Item("Wert")) Then tmp.WertBool = Convert.ToInt32(objFBreader.Item("Wert"))
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        If Not IsDBNull(objFBreader.Item("Wert")) Then tmp.WertNumeric = Convert.ToDouble(objFBreader.Item("Wert"))
                    Case clsDataKonfig.DataKonfigTyp._String
                        If Not IsDBNull(objFBreader.Item("Wert")) Then tmp.WertText = Convert.ToString(objFBreader.Item("Wert"))
                End Select
                dtAll.Add(tmp)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        ' Release runs after the Try block rather than in Finally, so it also runs after a caught
        ' error.
        ReleaseFBObjects(objFBCommand.Connection, objFBCommand, objFBreader)
        Return dtAll
    End Function

    ''' <summary>
    ''' Returns the rows for one ID whose Datum lies between Von and Bis, both ends included, in
    ''' ascending date order, with the value in WertNumeric. Integer values are scaled in SQL by
    ''' 10^getDez(ID); for example, a stored 12345 with getDez 2 comes back as 123.45. String values
    ''' have no case in the row loop, so only refID and Datum are filled for them.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTime(ID As Long, Von As DateTime, Bis As DateTime) As List(Of clsValueDate)
        Dim dtAll As New List(Of clsValueDate)
        Dim objFBCommand As New FbCommand
        Dim objFBreader As FbDataReader = Nothing

        Try
            objFBCommand.CommandText = "SELECT"
            Dim ls As String = "refID,Datum"

            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    objFBCommand.CommandText += " " & ls & ",CAST(Wert / POWER(10, " & getDez(ID) & ") as numeric(18,6)) AS Wert2 FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    objFBCommand.CommandText += " " & ls & ",CAST(Wert as numeric(18,6)) AS Wert2 FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    objFBCommand.CommandText += " " & ls & ",Wert as Wert2 FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    objFBCommand.CommandText += " " & ls & ",Wert as Wert2 FROM TDataWerteText"
                Case Else
                    ' For an unknown type the empty list is returned before any query is built.
                    Return dtAll
            End Select
            objFBCommand.CommandText += " WHERE refID=@ID"
            ' The bounds are inserted as text in an invariant format, so the current culture does
            ' not change how they are read.
            objFBCommand.CommandText += " AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & Bis.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture) & "') ORDER BY DATUM ASC"

            objFBCommand.Parameters.Clear()
            objFBCommand.Parameters.AddWithValue("@ID", ID)

            ' No connection is assigned to this command here. DoFBExecuteReader receives the text,
            ' the command carrying the @ID parameter, and the history connection type.
            objFBreader = DoFBExecuteReader(objFBCommand.CommandText, objFBCommand, DBConnectionType.HistoryConnection)
            ' The type is fetched once here and reused for every row.
            Dim kTyp As clsDataKonfig.DataKonfigTyp = getValueTypDataKonfigFromID(ID)
            Dim tmp As New clsValueDate
            While objFBreader.Read()
                tmp = New clsValueDate
                If Not IsDBNull(objFBreader.Item("refID")) Then tmp.refID = Convert.ToInt32(objFBreader.Item("refID"))
                If Not IsDBNull(objFBreader.Item("Datum")) Then tmp.Datum = Convert.ToDateTime(objFBreader.Item("Datum"))
                Select Case kTyp
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        If Not IsDBNull(objFBreader.Item("Wert2")) Then tmp.WertNumeric = Convert.ToDouble(objFBreader.Item("Wert2"))
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        If Not IsDBNull(objFBreader.Item("Wert2")) Then tmp.WertNumeric = Convert.ToDouble(objFBreader.Item("Wert2"))
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        If Not IsDBNull(objFBreader.Item("Wert2")) Then tmp.WertNumeric = Convert.ToDouble(objFBreader.Item("Wert2"))
                End Select
                dtAll.Add(tmp)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ReleaseFBObjects(objFBCommand.Connection, objFBCommand, objFBreader)

        ' The reader is closed and disposed here as well. The Nothing check covers the case where
        ' the query never ran.
        If Not IsNothing(objFBreader) Then
            objFBreader.Close()
            objFBreader.Dispose()
            objFBreader = Nothing
        End If
        Return dtAll
    End Function

    ''' <summary>
    ''' Produces CSV-like text: the header "refID;Datum;Wert", then one line per row, concatenated
    ''' inside SQL as refID;DATUM;value, within Von..Bis in ascending date order. Decimal points in
    ''' the value are replaced by commas, so 123.450000 becomes 123,450000.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ID As Long, Von As DateTime, Bis As DateTime) As String
        Dim ret = ""
        Dim objFBcommand As New FbCommand
        Dim objFBreader As FbDataReader = Nothing

        Try
            objFBcommand.CommandText = "SELECT"
            Dim lppre As String = "refID||';'||DATUM||';'||"
            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    objFBcommand.CommandText += " " & lppre & "(REPLACE(CAST(Wert / POWER(10, " & getDez(ID) & ") as numeric(18,6)),'.',',')) as Txt FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    objFBcommand.CommandText += " " & lppre & "(REPLACE(CAST(Wert as numeric(18,6)),'.',',')) as Txt  FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    objFBcommand.CommandText += " " & lppre & "REPLACE(Wert,'.',',') as Txt  FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    objFBcommand.CommandText += " " & lppre & "Wert as Txt FROM TDataWerteText"
            End Select
            objFBcommand.CommandText += " WHERE refID=@ID"
            ' BETWEEN includes both bounds, and the dates are written in the same invariant format
            ' as in the single-ID list query.
            objFBcommand.CommandText += " AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & Bis.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture) & "') ORDER BY DATUM ASC"

            objFBcommand.Parameters.Clear()
            objFBcommand.Parameters.AddWithValue("@ID", ID)
            ' The header is set only once the command text is complete. An error before this point
            ' returns "". An error during execution, including the invalid SQL produced by an
            ' unknown type, returns the header alone.
            ret = "refID;Datum;Wert"


            objFBreader = DoFBExecuteReader(objFBcommand.CommandText, objFBcommand, DBConnectionType.HistoryConnection)

            While objFBreader.Read()
                ' In SQL, concatenating with NULL gives NULL, so a row whose value is NULL yields
                ' a NULL Txt and is left out.
                If Not IsDBNull(objFBreader.Item("Txt")) Then
                    ret &= Environment.NewLine & Convert.ToString(objFBreader.Item("Txt"))
                End If
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ReleaseFBObjects(objFBcommand.Connection, objFBcommand, objFBreader)

        If Not IsNothing(objFBreader) Then
            objFBreader.Close()
            objFBreader.Dispose()
            objFBreader = Nothing
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the newest values first, because of ORDER BY Datum desc, so TOP &gt; 0 limits the
    ''' result to the TOP most recent rows. Wert receives an Integer, Double or String depending on
    ''' the ID's type.
    ''' </summary>
    Public Overrides Function LoadWerteByDataKonfigAndTop(ID As Long, Optional TOP As Long = 0L) As ObservableCollection(Of clsWertMig)
        Dim dtAll As New ObservableCollection(Of clsWertMig)
        Dim objFBCommand As New FbCommand
        Dim objFBreader As FbDataReader = Nothing

        Try
            Dim kTyp As clsDataKonfig.DataKonfigTyp = getValueTypDataKonfigFromID(ID)
            objFBCommand.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)
            objFBCommand.CommandText = "SELECT"
            If TOP > 0 Then
                objFBCommand.CommandText += " FIRST @TOPN"
            End If
            Select Case kTyp
                Case clsDataKonfig.DataKonfigTyp._Integer
                    objFBCommand.CommandText += " * FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    objFBCommand.CommandText += " * FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    objFBCommand.CommandText += " * FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    objFBCommand.CommandText += " * FROM TDataWerteText"
            End Select
            objFBCommand.CommandText += " WHERE refID=@ID"
            objFBCommand.CommandText += " ORDER BY Datum desc"

            objFBCommand.Parameters.Clear()
            If TOP > 0 Then
                objFBCommand.Parameters.AddWithValue("@TOPN", TOP)
            End If
            objFBCommand.Parameters.AddWithValue("@ID", ID)

            objFBreader = objFBCommand.ExecuteReader()

            Dim tmp As New clsWertMig
            While objFBreader.Read()
                tmp = New clsWertMig

                If Not IsDBNull(objFBreader.Item("Datum")) Then tmp.Datum = Convert.ToDateTime(objFBreader.Item("Datum"))
                Select Case kTyp
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        If Not IsDBNull(objFBreader.Item("Wert")) Then tmp.Wert = Convert.ToInt32(objFBreader.Item("Wert"))
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        If Not IsDBNull(objFBreader.Item("Wert")) Then tmp.Wert = Convert.ToInt32(objFBreader.Item("Wert"))
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        If Not IsDBNull(objFBreader.Item("Wert")) Then tmp.Wert = Convert.ToDouble(objFBreader.Item("Wert"))
                    Case clsDataKonfig.DataKonfigTyp._String
                        If Not IsDBNull(objFBreader.Item("Wert")) Then tmp.Wert = Convert.ToString(objFBreader.Item("Wert"))
                End Select
                dtAll.Add(tmp)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ReleaseFBObjects(objFBCommand.Connection, objFBCommand, objFBreader)

        Return dtAll
    End Function

    ''' <summary>
    ''' Builds one semicolon-separated table covering several IDs, with one value column per ID and
    ''' rows aligned by equal Datum. Each ID gets a subquery restricted to Von..Bis, aliased T0, T1
    ''' and so on, and every later subquery is FULL OUTER JOINed ON T0.Datum. A later ID's row
    ''' therefore matches only dates present in T0, never dates found only in another later table.
    ''' The header "Datum;name0;name1…" comes from the sName of the matching _newDataConfigCache
    ''' entry. Integer values are not scaled by getDez here.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(IDs() As Long, Von As DateTime, Bis As DateTime) As String
        Dim ret = ""
        Dim objFBcommand As New FbCommand
        Dim objFBreader As FbDataReader = Nothing

        Try
            objFBcommand.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)
            objFBcommand.CommandText = ""

            Dim lppre As String = "SELECT "
            Dim lpfcte As String = "SELECT "
            Dim lpfctefrom As String = ""
            Dim lpfctewhere As String = ""
            Dim lpfcteend As String = ""

            'collect column names for joins
            Dim lsConvDatum As String = ""
            ' j is the zero-based position of the ID in IDs. It names the aliases T0, T1… and the
            ' columns Datum0/Wert0, Datum1/Wert1…
            Dim j As Integer = -1
            For Each id In IDs
                j += 1
                If lsConvDatum = "" Then
                    lsConvDatum = "COALESCE(Datum" & j & ""
                Else
                    lsConvDatum &= ",Datum" & j & ""
                End If
            Next
            ' For IDs {5, 9} this gives "COALESCE(Datum0,Datum1,' ')": the first non-null date, so
            ' rows found only in a later table still get a date, and ' ' when none has one. With
            ' an empty array it becomes ",' ')", the SQL is invalid, and "" is returned.
            lsConvDatum &= ",' ')"

            j = -1
            For Each id In IDs
                j += 1

                Dim lptable As String = ""

                Select Case getValueTypDataKonfigFromID(id)
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        lptable = "TDATAWERTEINT"
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        lptable = "TDATAWERTEBOOL"
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        lptable = "TDATAWERTENUMERIC"
                    Case clsDataKonfig.DataKonfigTyp._String
                        lptable = "TDATAWERTETEXT"
                End Select

                ' The first ID opens the FROM clause with its bare subquery and starts the header;
                ' each later ID adds a joined subquery, a value column and a header name.
                If j <> 0 Then
                    lppre &= "||';'||REPLACE(COALESCE(Wert" & j & ",' '),'.',',')"
                    lpfcte &= ", T" & j & ".Datum as Datum" & j & ", T" & j & ".Wert as Wert" & j & ""
                    lpfctefrom &= " FULL OUTER JOIN (SELECT * FROM " & lptable & " WHERE refID=" & id & " AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & Bis.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture) & "') ORDER BY Datum asc) T" & j & ""
                    lpfctefrom &= " ON T0.Datum=T" & j & ".Datum"
                    ' First throws when no cached entry has this ID. The error is caught and
                    ' logged, and the header built so far is returned without data.
                    ret &= ";" & _newDataConfigCache.Values.First(Function(x) x.ID = id).sName
                Else
                    ' Only the first column expression carries the date, so each line reads
                    ' date;value0;value1…, with empty values shown as a space.
                    lppre &= lsConvDatum & "||';'||REPLACE(COALESCE(Wert" & j & ",' '),'.',',')"
                    lpfcte &= "T" & j & ".Datum as Datum" & j & ", T" & j & ".Wert as Wert" & j & ""
                    lpfctefrom &= "(SELECT * FROM " & lptable & " WHERE refID=" & id & " AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & Bis.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture) & "') ORDER BY Datum asc) T" & j
                    ' Plain assignment starts the header. Here too, First throws when the cache
                    ' lacks the ID, and "" is returned.
                    ret = "Datum;" & _newDataConfigCache.Values.First(Function(x) x.ID = id).sName
                End If

            Next

            ' "FROM (" opens a derived table holding the joined columns; lpfcteend closes it with
            ' ")" after the joins.
            lppre &= " as Txt FROM ("
            lpfcte &= " FROM "
            lpfcteend &= ")"

            ' For IDs {5, 9} the final text is: SELECT COALESCE(Datum0,Datum1,'
            ' ')||';'||REPLACE(COALESCE(Wert0,' '),'.',',')||';'||REPLACE(COALESCE(Wert1,'
            ' '),'.',',') as Txt FROM (SELECT T0.Datum as Datum0, T0.Wert as Wert0, T1.Datum as
            ' Datum1, T1.Wert as Wert1 FROM (…refID=5…) T0 FULL OUTER JOIN (…refID=9…) T1 ON
            ' T0.Datum=T1.Datum).
            objFBcommand.CommandText = lppre & lpfcte & lpfctefrom & lpfctewhere & lpfcteend
            objFBreader = objFBcommand.ExecuteReader()
            While objFBreader.Read()
                If Not IsDBNull(objFBreader.Item("Txt")) Then
                    ret &= Environment.NewLine & Convert.ToString(objFBreader.Item("Txt"))
                End If
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ' Release runs after the Catch, so the partly built text is returned together with any
        ' lines read before an error.
        ReleaseFBObjects(objFBcommand.Connection, objFBcommand, objFBreader)
        Return ret
    End Function


End Class
