' Reads and writes rows in a Firebird database for this class. The history queries sum numeric
' values per hour and weekday. Other methods trim a history table to its newest rows, load numeric
' and integer values at one timestamp, upsert and read API class and method definitions, and read
' BACnet property configurations that are resolved against a data configuration cache. Each method
' opens its own history or config connection through GetNewFBConnection and hands the command,
' connection and reader to ReleaseFBObjects afterwards. Errors go to LogError and are not
' rethrown, so callers receive an empty or partial result, or zero.
Imports System.Collections.Concurrent
Imports PelnoVia
Imports FirebirdSql.Data.FirebirdClient

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

#Region "CRUD"


    'Neue Funktion ab 3.4.62/3.24.00
    ''' <summary>
    ''' formats historical data based on mode
    ''' </summary>
    ''' <param name="ID">  DatakonfigID</param>
    ''' <param name="Modus">Formatierungsmodus als clsLastgang.Mode</param>
    ''' <param name="Von">Start of timeframeconsidered for data</param>
    ''' <returns>values: List(of lastgangHistoryvalue)</returns>
    ''' <remarks></remarks>
    Public Overrides Function LoadFormattedHistoryByDKIDWithinTimeframe(ID As Long, Modus As clsLastgang.CalculationMode, Von As Date, Bis As Date) As List(Of LastgangHistoryValue)
        ' Result list. It stays empty if the ID is not numeric, the mode is unsupported or the
        ' first query fails, and it keeps rows already added if a later query of the three-day
        ' mode fails.
        Dim werte As New List(Of LastgangHistoryValue)
        Dim rawWerte As New List(Of String)

        Try
            'Daten laden
            If getValueTypDataKonfigFromID(ID) <> clsDataKonfig.DataKonfigTyp._Numeric Then
                Return werte
            End If

            'Usammeln und in einen String verpacken
            Dim strabfrage As String = ""
            ' Groups by Firebird weekday (0 Sunday to 6 Saturday) and hour, giving up to 7 × 24 =
            ' 168 sums ordered weekday first, with the weekday left as the query delivers it.
            If Modus = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then    'Doppelstunden = "Samstag, Sonntag, Werktag"
                strabfrage &= "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                strabfrage &= "FROM TDataWerteNumeric "
                strabfrage &= "WHERE refID=@ID "
                ' Both bounds are written into the text as invariant-culture timestamps with four
                ' fractional digits, matching Firebird's ten-thousandth-of-a-second timestamp
                ' precision. BETWEEN includes both ends, so a value stamped exactly at Bis is
                ' counted.
                strabfrage &= "AND (Datum BETWEEN '" & CStr(Von.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture)) & "' AND '" & CStr(Bis.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture)) & "') "
                strabfrage &= "GROUP BY Wochentag, Stunde "
                strabfrage &= "ORDER BY Wochentag, Stunde "

                ' The text still holds the @ID placeholder; ID and Modus are passed along with it
                ' to HandleFormattedHistoryValueQuery, which returns the resulting values.
                werte = HandleFormattedHistoryValueQuery(ID, strabfrage, Modus)

            ElseIf Modus = clsLastgang.CalculationMode.ThreeDays24HoursPerWeek Then 'Dreierstunden = "Sonntag/Feiertage", "Samstag", Werktag"

                ' Three separate queries fill werte in a fixed order: Sunday hours, then the
                ' combined Monday-to-Friday hours, then Saturday hours. Each result is relabelled
                ' with its group index 0, 1 or 2.
                Dim tmpWerte As New List(Of LastgangHistoryValue)

                strabfrage &= "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                strabfrage &= "FROM TDataWerteNumeric "
                strabfrage &= "WHERE refID=@ID "
                ' Weekday 0 is Sunday in EXTRACT(WEEKDAY), so this query yields at most 24 hourly
                ' sums.
                strabfrage &= "AND EXTRACT(WEEKDAY FROM Datum) = 0 "
                strabfrage &= "AND (Datum BETWEEN '" & CStr(Von.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture)) & "' AND '" & CStr(Bis.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture)) & "') "
                strabfrage &= "GROUP BY Wochentag, Stunde "
                strabfrage &= "ORDER BY Wochentag, Stunde "

                tmpWerte = HandleFormattedHistoryValueQuery(ID, strabfrage, Modus)
                For Each tmpValue As LastgangHistoryValue In tmpWerte
                    ' Overwrites the weekday returned by the query so Sunday rows carry group 0.
                    tmpValue.Weekday = 0
                    werte.Add(tmpValue)
                Next

                strabfrage = ""
                ' The inner query sums per weekday and hour for Monday to Friday, and the outer
                ' query adds those five sums per hour. If hour 8 sums to 10 on each of the five
                ' weekdays, one row with 50 is returned for hour 8.
                strabfrage &= "SELECT SUM(TmpWertsumme) AS Wertsumme, Stunde "
                strabfrage &= "FROM ( "
                strabfrage &= "  SELECT SUM(Wert) as TmpWertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                strabfrage &= "  FROM TDataWerteNumeric "
                strabfrage &= "	WHERE refID=@ID "
                strabfrage &= "	AND ("
                strabfrage &= "	    EXTRACT(WEEKDAY FROM datum) = 1 "
                strabfrage &= "	        OR EXTRACT(WEEKDAY FROM datum) = 2 "
                strabfrage &= "	        OR EXTRACT(WEEKDAY FROM datum) = 3 "
                strabfrage &= "	        OR EXTRACT(WEEKDAY FROM datum) = 4 "
                strabfrage &= "	        OR EXTRACT(WEEKDAY FROM datum) = 5 "
                strabfrage &= "	) "
                strabfrage &= "	AND (Datum BETWEEN '" & CStr(Von.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture)) & "' AND '" & CStr(Bis.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture)) & "') "
                strabfrage &= "  GROUP BY Wochentag, Stunde "
                strabfrage &= "  ORDER BY Wochentag, Stunde "
                strabfrage &= ") "
                strabfrage &= "GROUP BY Stunde "
                strabfrage &= "ORDER BY Stunde "

                tmpWerte = HandleFormattedHistoryValueQuery(ID, strabfrage, Modus)
                For Each tmpValue As LastgangHistoryValue In tmpWerte
                    ' Monday-to-Friday rows are labelled group 1 whatever weekday their values
                    ' came from.
                    tmpValue.Weekday = 1
                    werte.Add(tmpValue)
                Next

                strabfrage = ""
                strabfrage &= "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                strabfrage &= "FROM TDataWerteNumeric "
                strabfrage &= "WHERE refID=@ID "
                ' Weekday 6 is Saturday; its rows become group 2.
                strabfrage &= "AND EXTRACT(WEEKDAY FROM Datum) = 6 "
                strabfrage &= "AND (Datum BETWEEN '" & CStr(Von.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture)) & "' AND '" & CStr(Bis.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture)) & "') "
                strabfrage &= "GROUP BY Wochentag, Stunde "
                strabfrage &= "ORDER BY Wochentag, Stunde "

                tmpWerte = HandleFormattedHistoryValueQuery(ID, strabfrage, Modus)
                For Each tmpValue As LastgangHistoryValue In tmpWerte
                    tmpValue.Weekday = 2
                    werte.Add(tmpValue)
                Next

            ElseIf Modus = clsLastgang.CalculationMode.OneDay24HoursPerWeek Then
                ' Sums every day in the range per hour regardless of weekday, so at most 24 rows
                ' result, all labelled weekday 0.
                Dim tmpWerte As New List(Of LastgangHistoryValue)

                strabfrage &= "Select  SUM(Wert) As Wertsumme, EXTRACT(HOUR FROM Datum) As Stunde "
                strabfrage &= "From TDataWerteNumeric "
                strabfrage &= "WHERE refID=@ID "
                strabfrage &= "AND (Datum BETWEEN '" & CStr(Von.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture)) & "' AND '" & CStr(Bis.ToString("yyyy-MM-dd HH:mm:ss.ffff", System.Globalization.CultureInfo.InvariantCulture)) & "') "
                strabfrage &= "Group By Stunde "
                strabfrage &= "Order By Stunde "

                tmpWerte = HandleFormattedHistoryValueQuery(ID, strabfrage, Modus)
                For Each tmpValue As LastgangHistoryValue In tmpWerte
                    tmpValue.Weekday = 0
                    werte.Add(tmpValue)
                Next
            Else
                ' Thrown inside the Try, so an unknown mode is only logged and the caller receives
                ' the empty list.
                Throw New Exception($"Mode {Modus} not supported")
            End If


        Catch ex As Exception
            ' Exceptions are logged, not rethrown; the returned list holds whatever was collected
            ' before the failure.
            LogError(ex, True, False)
        End Try

        Return werte
    End Function

    ''' <summary>
    ''' Trims one history table to the newest valuesToKeep rows of a data configuration. Returns the
    ''' number of deleted rows, or 0 when nothing matched or an error was logged.
    ''' </summary>
    Public Overrides Function DeleteHistoryValuesForDBCleaner(ID As Long, valueTable As String, valuesToKeep As Long) As Integer
        Dim erg As Integer = 0

        ' Despite its name this variable is the command; its Connection property holds the history
        ' connection that ReleaseFBObjects closes at the end.
        Dim Connection As FbCommand = New FbCommand

        Try
            Connection.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)
            ' A table name cannot be bound as a parameter, so valueTable is concatenated into the
            ' SQL. It is first checked to be a plain identifier: a letter or underscore, then
            ' letters, digits, underscores or dollar signs. A null or other name throws and is
            ' logged, and nothing is deleted.
            If valueTable Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(valueTable, "^[A-Za-z_][A-Za-z0-9_$]*$") Then
                Throw New ArgumentException("Invalid table name: " & valueTable)
            End If
            ' The subquery sorts this refid's rows newest first, skips valuesToKeep rows and takes
            ' the next DATUM as cutoff; every row at or before it is deleted. Five rows d1<…<d5
            ' with valuesToKeep 3 give cutoff d2, so d1 and d2 go and d3 to d5 stay. With no more
            ' than valuesToKeep rows the subquery yields NULL and nothing is deleted. Rows sharing
            ' the cutoff timestamp are all removed.
            Connection.CommandText &= "DELETE FROM " & valueTable & " WHERE DATUM <= ( SELECT FIRST 1 SKIP @valuesToKeep DATUM FROM " & valueTable & " WHERE refid=@ID ORDER BY DATUM DESC ) AND refid=@ID"   'String zusammensetzen

            Connection.Parameters.Clear()
            Connection.Parameters.AddWithValue("@ID", ID)
            Connection.Parameters.AddWithValue("@valuesToKeep", valuesToKeep)

            ' The affected row count reported by the provider becomes the return value.
            erg = Connection.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        ' Sits after the Try rather than in a Finally, and still runs because every exception is
        ' caught above.
        ReleaseFBObjects(Connection.Connection, Connection, Nothing)

        Return erg
    End Function

    ''' <summary>
    ''' Diese Funktion ladet alle numerischen Messstellen und setzt die Messwerte, die an einem Datum vorliegen.
    ''' </summary>
    ''' <param name="_datum">Datum, zu dem die Messwerte geladen werden</param>
    ''' <returns>Messstellen mit den Messwerten zum Datum</returns>
    ''' <remarks></remarks>
    Public Overrides Function LoadDataKonfigByDatum(_datum As DateTime) As BlockingCollection(Of clsDataKonfig)
        ' This empty collection is what the caller gets if loading the configurations fails.
        Dim _DataKonfig As New BlockingCollection(Of clsDataKonfig)
        Dim comm As New FbCommand

        Dim ReadFBDB As FbDataReader = Nothing          'Reader for database

        Try

            Dim tmp As ICollection(Of clsDataKonfig) = LoadDataKonfig.Values
            ' Keeps only integer and numeric data configurations, held in a BlockingCollection
            ' backed by a ConcurrentQueue.
            _DataKonfig = New BlockingCollection(Of clsDataKonfig)(New ConcurrentQueue(Of clsDataKonfig)(tmp.Where(Function(x) x.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Or x.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric)))

            comm.Connection = GetNewFBConnection(DBConnectionType.HistoryConnection)
            ' The IDs are joined into a literal IN list, so IDs 4, 7 and 9 give "refid in
            ' (4,7,9)".
            Dim idList As String = String.Join(",", _DataKonfig.Select(Function(x) x.ID))
            ' With no matching configurations the list would read "in ()", which is invalid SQL;
            ' "in (NULL)" is valid and matches no row.
            If idList = "" Then idList = "NULL"
            ' Datum is compared for equality, so only values stored at exactly _datum are found.
            comm.CommandText = "SELECT * FROM TDATAWERTENUMERIC WHERE Datum=@Datum AND refid in (" & idList & ")"
            comm.Parameters.Clear()
            comm.Parameters.AddWithValue("@Datum", _datum)

            ReadFBDB = comm.ExecuteReader()

            While ReadFBDB.Read

                'ID,  Datum, Wert
                If Not PortingFromFramework.IsDBNull(ReadFBDB("Wert")) Then
                    ' For each row read, the configuration is found by a linear search over the
                    ' collection.
                    Dim value As clsDataKonfig = _DataKonfig.FirstOrDefault(Function(x) x.ID = ReadFBDB("refID"))
                    value.lastvaluenumeric(True, 1) = Convert.ToDouble(ReadFBDB("Wert"))
                    value.lastvalueupdate(True, 1) = _datum
                End If
            End While

            ' The command, its @Datum parameter and the ID list are reused for the integer table.
            ' Both tables write into the same lastvaluenumeric, so an ID with rows in both ends
            ' with the integer value.
            ReadFBDB.Close()
            comm.CommandText = "SELECT * FROM TDataWerteInt WHERE Datum=@Datum AND refid in (" & idList & ")"
            ReadFBDB = comm.ExecuteReader()

            While ReadFBDB.Read

                'ID,  Datum, Wert
                If Not PortingFromFramework.IsDBNull(ReadFBDB("Wert")) Then
                    Dim value As clsDataKonfig = _DataKonfig.FirstOrDefault(Function(x) x.ID = ReadFBDB("refID"))
                    value.lastvaluenumeric(True, 1) = Convert.ToDouble(ReadFBDB("Wert"))
                    value.lastvalueupdate(True, 1) = _datum
                End If
            End While

        Catch ex As Exception
            ' After a failure is logged, configurations updated before it keep their new values
            ' and the collection is still returned.
            LogError(ex, True, False)

        Finally
            'Release all objects
            ReleaseFBObjects(comm.Connection, comm, ReadFBDB)
        End Try

        Return _DataKonfig

    End Function

#End Region

#Region "Api"

    ''' <summary>
    ''' Upserts one API class row: UPDATE OR INSERT … MATCHING (id) updates the row with the same id
    ''' or inserts a new one. Returns 1 on success and 0 when an error was logged.
    ''' </summary>
    Public Overrides Function schreibeConfigApiClass(Config As clsConfigApiClass) As Integer
        Dim Connection As FbCommand = New FbCommand

        Try
            Connection.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            Connection.CommandText = "UPDATE Or INSERT INTO TCONFIGAPICLASS (id, sname, class_body) VALUES (@id,@sname,@class_body) MATCHING (id)"
            Connection.Parameters.Clear()
            Connection.Parameters.AddWithValue("@id", Config.ID)
            ' Parameters are bound by name, so their order need not follow the column list.
            Connection.Parameters.AddWithValue("@class_body", Config.ClassBody)
            Connection.Parameters.AddWithValue("@sname", Config.ClassName)
            Connection.ExecuteNonQuery()
            ' The Finally block still releases the command and connection before this value
            ' reaches the caller.
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(Connection.Connection, Connection, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Same upsert pattern as schreibeConfigApiClass, for API method rows. It writes the name,
    ''' body, return type, active flag and version bounds; 1 means written, 0 means the error was
    ''' logged.
    ''' </summary>
    Public Overrides Function schreibeConfigApiMethod(Config As clsConfigApiMethod) As Integer
        Dim Connection As FbCommand = New FbCommand

        Try
            Connection.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            Connection.CommandText = "UPDATE Or INSERT INTO TCONFIGAPIMETHOD (id, sname, method_body, returnvaluetype, is_active, minversion, maxversion) VALUES (@id, @sname, @method_body, @returnvaluetype, @is_active, @minversion, @maxversion) MATCHING (id)"
            Connection.Parameters.Clear()
            Connection.Parameters.AddWithValue("@id", Config.ID)
            Connection.Parameters.AddWithValue("@method_body", Config.MethodBody)
            Connection.Parameters.AddWithValue("@returnvaluetype", Config.ReturnValueType)
            Connection.Parameters.AddWithValue("@is_active", Config.IsActive)
            Connection.Parameters.AddWithValue("@sname", Config.MethodName)
            Connection.Parameters.AddWithValue("@minversion", Config.MinVersion)
            Connection.Parameters.AddWithValue("@maxversion", Config.MaxVersion)
            Connection.ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(Connection.Connection, Connection, Nothing)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Loads every API class row into a new ObservableCollection. A null column leaves the property
    ''' as a new clsConfigApiClass has it.
    ''' </summary>
    Public Overrides Function readConfigApiClassFromDB() As ObjectModel.ObservableCollection(Of clsConfigApiClass)
        Dim tmpList As New ObjectModel.ObservableCollection(Of clsConfigApiClass)

        Dim comm As New FbCommand
        Dim ReadFBDB As FbDataReader = Nothing          'Reader for database

        Try
            comm.CommandText = "SELECT * FROM TConfigApiClass"
            comm.Parameters.Clear()
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ReadFBDB = comm.ExecuteReader()
            Dim tmpConvert As clsConfigApiClass

            'Daten in die Liste aufnehmen
            While ReadFBDB.Read
                tmpConvert = New clsConfigApiClass

                If Not PortingFromFramework.IsDBNull(ReadFBDB("id")) Then tmpConvert.ID = CLng(ReadFBDB("id"))
                If Not PortingFromFramework.IsDBNull(ReadFBDB("sname")) Then tmpConvert.ClassName = ReadFBDB("sname").ToString()
                If Not PortingFromFramework.IsDBNull(ReadFBDB("class_body")) Then tmpConvert.ClassBody = ReadFBDB("class_body").ToString()

                tmpList.Add(tmpConvert)
            End While

        Catch ex As Exception
            ' On error the rows read so far are still returned, so the list can be partial.
            LogError(ex, True, False)

        Finally
            'Release all objects
            ReleaseFBObjects(comm.Connection, comm, ReadFBDB)
        End Try

        Return tmpList
    End Function

    ''' <summary>
    ''' Same reading pattern as readConfigApiClassFromDB, for method rows; is_active and the version
    ''' columns are converted with CInt.
    ''' </summary>
    Public Overrides Function readConfigApiMethodFromDB() As ObjectModel.ObservableCollection(Of clsConfigApiMethod)
        Dim tmpList As New ObjectModel.ObservableCollection(Of clsConfigApiMethod)

        Dim comm As New FbCommand
        Dim ReadFBDB As FbDataReader = Nothing          'Reader for database

        Try
            comm.CommandText = "SELECT * FROM TConfigApiMethod"
            comm.Parameters.Clear()
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ReadFBDB = comm.ExecuteReader()
            Dim tmpConvert As clsConfigApiMethod

            'Daten in die Liste aufnehmen
            While ReadFBDB.Read
                tmpConvert = New clsConfigApiMethod

                If Not PortingFromFramework.IsDBNull(ReadFBDB("id")) Then tmpConvert.ID = CLng(ReadFBDB("id"))
                If Not PortingFromFramework.IsDBNull(ReadFBDB("sname")) Then tmpConvert.MethodName = ReadFBDB("sname").ToString()
                If Not PortingFromFramework.IsDBNull(ReadFBDB("method_body")) Then tmpConvert.MethodBody = ReadFBDB("method_body").ToString()
                If Not PortingFromFramework.IsDBNull(ReadFBDB("returnvaluetype")) Then tmpConvert.ReturnValueType = ReadFBDB("returnvaluetype").ToString()
                If Not PortingFromFramework.IsDBNull(ReadFBDB("is_active")) Then tmpConvert.IsActive = CInt(ReadFBDB("is_active"))
                If Not PortingFromFramework.IsDBNull(ReadFBDB("minversion")) Then tmpConvert.MinVersion = CInt(ReadFBDB("minversion"))
                If Not PortingFromFramework.IsDBNull(ReadFBDB("maxversion")) Then tmpConvert.MaxVersion = CInt(ReadFBDB("maxversion"))

                tmpList.Add(tmpConvert)
            End While

        Catch ex As Exception
            LogError(ex, True, False)

        Finally
            'Release all objects
            ReleaseFBObjects(comm.Connection, comm, ReadFBDB)
        End Try

        Return tmpList
    End Function

#End Region

#Region "BACnet"
    ''' <summary>
    ''' Loads BACnet property rows and links each to its data configuration by refDK. With
    ''' _onlyActive set, rows whose refDK found no configuration are left out.
    ''' </summary>
    Public Overrides Function readConfigBACnetPropfromDB(Optional _onlyActive As Boolean = False) As ObjectModel.ObservableCollection(Of clsBACnetProperty)
        Dim tmpList As New ObjectModel.ObservableCollection(Of clsBACnetProperty)
        Dim comm As New FbCommand
        Dim ReadFBDB As FbDataReader = Nothing          'Reader for database

        Try
            comm.CommandText = "SELECT * FROM TConfigBACnetProp"
            comm.Parameters.Clear()
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ReadFBDB = comm.ExecuteReader()
            Dim tmpConvert As clsBACnetProperty

            'Daten in die Liste aufnehmen
            While ReadFBDB.Read
                tmpConvert = New clsBACnetProperty

                If Not PortingFromFramework.IsDBNull(ReadFBDB("ip")) Then tmpConvert.ip = ReadFBDB("ip").ToString()
                If Not PortingFromFramework.IsDBNull(ReadFBDB("refDK")) Then tmpConvert.refDK = ReadFBDB("refDK").ToString()
                If Not PortingFromFramework.IsDBNull(ReadFBDB("device")) Then tmpConvert.device = ReadFBDB("device").ToString()
                If Not PortingFromFramework.IsDBNull(ReadFBDB("instance")) Then tmpConvert.instance = ReadFBDB("instance").ToString()
                If Not PortingFromFramework.IsDBNull(ReadFBDB("interval")) Then tmpConvert.interval = CInt(ReadFBDB("interval"))
                If Not PortingFromFramework.IsDBNull(ReadFBDB("rw")) Then tmpConvert.rw = CInt(ReadFBDB("rw"))

                Try
                    ' myDK is a property passed ByRef, so Visual Basic copies the looked-up value
                    ' back into it after the call returns. A lookup that throws is ignored,
                    ' leaving myDK unchanged for that row without ending the read.
                    Me._newDataConfigCache.TryGetValue(tmpConvert.refDK, tmpConvert.myDK)
                Catch ex As Exception
                End Try

                ' With _onlyActive False every row is added; otherwise only rows with a resolved
                ' myDK.
                If _onlyActive = False Or Not tmpConvert.myDK Is Nothing Then tmpList.Add(tmpConvert)

            End While

        Catch ex As Exception
            LogError(ex, True, False)

        Finally
            'Release all objects
            ReleaseFBObjects(comm.Connection, comm, ReadFBDB)
        End Try

        Return tmpList

    End Function

    ''' <summary>
    ''' Loads BACnet server properties ordered by BACnetKey. Unlike readConfigBACnetPropfromDB, rows
    ''' whose refDK does not resolve in _newDataConfigCache are always dropped.
    ''' </summary>
    Public Overrides Function readConfigBACnetServerPropfromDB() As ObjectModel.ObservableCollection(Of clsBACnetServerProperty)
        Dim tmpList As New ObjectModel.ObservableCollection(Of clsBACnetServerProperty)
        Dim comm As New FbCommand
        Dim ReadFBDB As FbDataReader = Nothing          'Reader for database

        Try
            comm.CommandText = "SELECT * FROM TConfigBACnetServerProp order by BACnetKey"
            comm.Parameters.Clear()
            comm.Connection = GetNewFBConnection(DBConnectionType.ConfigConnection)
            ReadFBDB = comm.ExecuteReader()
            Dim tmpConvert As clsBACnetServerProperty

            'Daten in die Liste aufnehmen
            While ReadFBDB.Read
                tmpConvert = New clsBACnetServerProperty

                If Not PortingFromFramework.IsDBNull(ReadFBDB("refDK")) Then tmpConvert.refDK = ReadFBDB("refDK").ToString()
                If Not PortingFromFramework.IsDBNull(ReadFBDB("BACnetKey")) Then tmpConvert.Key = ReadFBDB("BACnetKey").ToString()
                If Not PortingFromFramework.IsDBNull(ReadFBDB("BACnetType")) Then tmpConvert.ObjectType = CInt(ReadFBDB("BACnetType"))

                Try
                    Me._newDataConfigCache.TryGetValue(tmpConvert.refDK, tmpConvert.myDK)
                Catch ex As Exception
                End Try

                ' Dropping rows leaves the remaining entries in the BACnetKey order of the query.
                If Not tmpConvert.myDK Is Nothing Then tmpList.Add(tmpConvert)

            End While

        Catch ex As Exception
            LogError(ex, True, False)

        Finally
            'Release all objects
            ReleaseFBObjects(comm.Connection, comm, ReadFBDB)
        End Try

        Return tmpList

    End Function

#End Region

End Class
