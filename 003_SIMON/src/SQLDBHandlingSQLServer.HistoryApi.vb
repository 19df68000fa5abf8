' Reads and writes history and configuration rows in SQL Server. Each method opens its own
' connection with GetNewSqlConnection, using the history or the config connection, and hands that
' connection, its command and any reader to ReleaseSQLObjects when it is done. Value history is
' stored in four tables, one per value type, so the history readers first call
' getValueTypDataKonfigFromID to choose the table and how the Wert column is converted. Each
' method catches its own errors and passes them to LogError, then returns what it had built so
' far: an empty or partly filled collection, a partial string, or 0. The two config writers try an
' UPDATE by ID and fall back to an INSERT when no row was changed.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports PelnoVia

Partial Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

	''' <summary>
	''' Returns the history rows of one data point, newest first. A TOP above 0 limits the number of
	''' rows; 0 or less returns every row.
	''' </summary>
	Public Overrides Function LoadWerteByDataKonfigAndTop(ByVal ID As Long, Optional ByVal TOP As Long = 0) As ObservableCollection(Of clsWertMig)
		LoadWerteByDataKonfigAndTop = New ObservableCollection(Of clsWertMig)

		'SQL Abfrage zusammenbauen - entweder für numeric oder für bool
		Dim SQLcmd As New SqlCommand
		Dim _DataReader As SqlDataReader = Nothing

		Dim TypeOfvalue As clsDataKonfig.DataKonfigTyp

		Try
			TypeOfvalue = getValueTypDataKonfigFromID(ID)

			SQLcmd.Connection = GetNewSqlConnection(DBConnectionType.HistoryConnection)
			SQLcmd.CommandText = "SELECT"

			' The TOP clause and the @TOPN parameter are added under the same condition, so the
			' command never has one without the other.
			If TOP > 0 Then
				SQLcmd.CommandText &= " TOP (@TOPN)"
			End If

			' If the type matches none of the four cases, no FROM clause is added and the query
			' fails when it runs. The error is logged and the collection stays empty.
			Select Case TypeOfvalue
				Case clsDataKonfig.DataKonfigTyp._Integer
					SQLcmd.CommandText &= " * FROM TDataWerteInt"
				Case clsDataKonfig.DataKonfigTyp._Bool
					SQLcmd.CommandText &= " * FROM TDataWerteBool"
				Case clsDataKonfig.DataKonfigTyp._Numeric
					SQLcmd.CommandText &= " * FROM TDataWerteNumeric"
				Case clsDataKonfig.DataKonfigTyp._String
					SQLcmd.CommandText &= " * FROM TDataWerteText"
			End Select

			SQLcmd.CommandText &= " WHERE refID=@ID"

			' Example: ID 17, TOP 10 on a numeric point gives "SELECT TOP (@TOPN) * FROM
			' TDataWerteNumeric WHERE refID=@ID ORDER BY Datum desc".
			SQLcmd.CommandText &= " ORDER BY Datum desc"

			SQLcmd.Parameters.Clear()
			If TOP > 0 Then
				SQLcmd.Parameters.AddWithValue("@TOPN", TOP)
			End If
			SQLcmd.Parameters.AddWithValue("@ID", ID)

			_DataReader = SQLcmd.ExecuteReader

			Dim tmpWert As New clsWertMig

			Do While _DataReader.Read
				' A new object is created for each row so every list entry is its own instance.
				' Reusing one object would add the same instance again and again.
				tmpWert = New clsWertMig

				' A NULL Datum or Wert leaves that property at its default instead of failing.
				If Not IsDBNull(_DataReader.Item("Datum")) Then tmpWert.Datum = Convert.ToDateTime(_DataReader.Item("Datum"))

				Select Case TypeOfvalue
					Case clsDataKonfig.DataKonfigTyp._Integer
						If Not IsDBNull(_DataReader.Item("Wert")) Then tmpWert.Wert = Convert.ToInt32(_DataReader.Item("Wert"))
					Case clsDataKonfig.DataKonfigTyp._Bool
						' Bool values are read through Convert.ToInt32, so true and false come
						' back in Wert as 1 and 0.
						If Not IsDBNull(_DataReader.Item("Wert")) Then tmpWert.Wert = Convert.ToInt32(_DataReader.Item("Wert"))
					Case clsDataKonfig.DataKonfigTyp._Numeric
						If Not IsDBNull(_DataReader.Item("Wert")) Then tmpWert.Wert = Convert.ToDouble(_DataReader.Item("Wert"))
					Case clsDataKonfig.DataKonfigTyp._String
						If Not IsDBNull(_DataReader.Item("Wert")) Then tmpWert.Wert = Convert.ToString(_DataReader.Item("Wert"))
				End Select

				LoadWerteByDataKonfigAndTop.Add(tmpWert)
			Loop

		Catch ex As Exception
			LogError(ex, True, False)
		End Try

		' This runs after the Try whether or not the query failed, because the Catch swallows the
		' exception.
		ReleaseSQLObjects(SQLcmd.Connection, SQLcmd, _DataReader)
	End Function

	''' <summary>
	''' Builds a semicolon-separated text table. The first line is "Datum;" followed by one name per
	''' ID; each later line holds one joined time with the value of each ID in the order of IDs.
	''' </summary>
	Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ByVal IDs() As Long, ByVal Von As Date, ByVal Bis As Date) As String
		LoadAllWerteByDataKonfigAndREALTimeIntoDataTable = ""

		'SQL Abfrage zusammenbauen - entweder für numeric oder für bool
		Dim SQLcmd As New SqlCommand
		Dim _DataReader As SqlDataReader = Nothing

		Try
			SQLcmd.Connection = GetNewSqlConnection(DBConnectionType.HistoryConnection)
			SQLcmd.CommandText = ""

			Dim selectString As String = "SELECT "
			Dim joinString As String = "SELECT "
			Dim joinStringEnd As String = ""
			Dim onString As String = ""
			Dim orderStringEnd As String = ""

			' index counts the position of each ID, so the aliases T0.., Datum0.. and Wert0.. in
			' both loops line up.
			Dim index As Integer = -1

			Dim timestring As String = ""

			' Builds COALESCE(Datum0,Datum1,...,' '), each Datum converted to text (style 121). This
			' gives a row a date even when only a joined table has a value at that time.
			For Each ID As Long In IDs
				index += 1
				If timestring = "" Then
					timestring = "COALESCE(CONVERT(varchar(23),Datum" & index & ",121)"
				Else
					timestring &= ",CONVERT(varchar(23),Datum" & index & ",121)"
				End If
			Next

			' The trailing ' ' makes the COALESCE give a blank when every Datum is NULL. With
			' three IDs the result is
			' COALESCE(CONVERT(varchar(23),Datum0,121),CONVERT(varchar(23),Datum1,121),CONVERT(varchar(23),Datum2,121),'
			' ').
			timestring &= ",' ')"

			index = -1
			For Each ID As Long In IDs
				index += 1

				Dim tableName As String = ""
				Select Case getValueTypDataKonfigFromID(ID)
					Case clsDataKonfig.DataKonfigTyp._Integer
						tableName = "TDATAWERTEINT"
					Case clsDataKonfig.DataKonfigTyp._Bool
						tableName = "TDATAWERTEBOOL"
					Case clsDataKonfig.DataKonfigTyp._Numeric
						tableName = "TDATAWERTENUMERIC"
					Case clsDataKonfig.DataKonfigTyp._String
						tableName = "TDATAWERTETEXT"
				End Select

				' The first ID (index 0) opens the FROM list and starts the header. Every later ID
				' is added with a FULL OUTER JOIN on T0.Datum, so times missing on one side still
				' produce a row.
				If index <> 0 Then
					' COALESCE turns a missing value into a single space, and REPLACE changes
					' decimal points to commas; for example 12.5 becomes "12,5".
					selectString &= "+';'+REPLACE(COALESCE(Wert" & index & ",' '),'.',',')"
					joinString &= ", T" & index & ".Datum as Datum" & index & ", T" & index & ".Wert as Wert" & index & ""
					joinStringEnd &= " FULL OUTER JOIN (SELECT * FROM " & tableName & " WHERE refID=" & ID & " AND (Datum BETWEEN @Von AND @Bis) ORDER BY Datum asc) T" & index & ""
					joinStringEnd &= " ON T0.Datum=T" & index & ".Datum"
					' The column name is the sName of the cached config with this ID. First throws
					' if the cache holds no such ID, which ends the method through the Catch.
					LoadAllWerteByDataKonfigAndREALTimeIntoDataTable &= ";" & _newDataConfigCache.Values.First(Function(x) x.ID = ID).sName & ""
				Else
					selectString &= timestring & "+';'+REPLACE(COALESCE(Wert" & index & ",' '),'.',',')"
					joinString &= "T" & index & ".Datum as Datum" & index & ", T" & index & ".Wert as Wert" & index & ""
					joinStringEnd &= "(SELECT * FROM " & tableName & " WHERE refID=" & ID & " AND (Datum BETWEEN @Von AND @Bis) ORDER BY Datum asc) T" & index
					' The header is assigned here, not appended, so it always begins with
					' "Datum;".
					LoadAllWerteByDataKonfigAndREALTimeIntoDataTable = "Datum;" & _newDataConfigCache.Values.First(Function(x) x.ID = ID).sName & ""
				End If
			Next

			selectString &= " as Txt FROM ("
			joinString &= " FROM "
			orderStringEnd &= ")"

			' With IDs 5 and 8 the text reads SELECT <date>+';'+<Wert0>+';'+<Wert1> as Txt FROM
			' (SELECT T0.Datum as Datum0, T0.Wert as Wert0, T1.Datum as Datum1, T1.Wert as Wert1
			' FROM (...refID=5...) T0 FULL OUTER JOIN (...refID=8...) T1 ON T0.Datum=T1.Datum).
			' orderStringEnd supplies the closing parenthesis.
			SQLcmd.CommandText = selectString & joinString & joinStringEnd & onString & orderStringEnd
			' Every subquery shares these two DateTime2 parameters, and BETWEEN includes both ends
			' of the range.
			SQLcmd.Parameters.Add("@Von", SqlDbType.DateTime2).Value = Von
			SQLcmd.Parameters.Add("@Bis", SqlDbType.DateTime2).Value = Bis

			_DataReader = SQLcmd.ExecuteReader

			Do While _DataReader.Read
				' Each row is added on its own line below the header, and rows with a NULL Txt are
				' skipped. No outer ORDER BY is sent, so the line order is whatever the server
				' returns.
				If Not IsDBNull(_DataReader.Item("Txt")) Then LoadAllWerteByDataKonfigAndREALTimeIntoDataTable &= Environment.NewLine & Convert.ToString(_DataReader.Item("Txt"))

			Loop

		Catch ex As Exception
			LogError(ex, True, False)
		End Try

		ReleaseSQLObjects(SQLcmd.Connection, SQLcmd, _DataReader)
	End Function

	''' <summary>
	''' Builds an hourly profile of summed numeric values for one data point, grouped according to
	''' Modus. A point that is not numeric returns an empty list.
	''' </summary>
	Public Overrides Function LoadFormattedHistoryByDKIDWithinTimeframe(ByVal ID As Long, ByVal Modus As clsLastgang.CalculationMode, ByVal Von As Date, ByVal Bis As Date) As Generic.List(Of LastgangHistoryValue)
		LoadFormattedHistoryByDKIDWithinTimeframe = New List(Of LastgangHistoryValue)
		'Stunden

		Dim lineNames As New List(Of String)

		Try
			If Not getValueTypDataKonfigFromID(ID) = clsDataKonfig.DataKonfigTyp._Numeric Then Return LoadFormattedHistoryByDKIDWithinTimeframe

			Dim sqlCmd As String = ""
			' One query groups by weekday and hour, which gives up to 7×24 sums. Von and Bis are
			' written into the text as invariant ISO literals with milliseconds, so their digits
			' and separators do not depend on the machine's culture. ID is passed with the text,
			' which still holds the @ID placeholder.
			If Modus = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then
				sqlCmd &= "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
				sqlCmd &= "FROM TDataWerteNumeric "
				sqlCmd &= "WHERE refID=@ID "
				sqlCmd &= "AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & Bis.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "') "
				sqlCmd &= "GROUP BY Wochentag, Stunde "
				sqlCmd &= "ORDER BY Wochentag, Stunde "

				LoadFormattedHistoryByDKIDWithinTimeframe = HandleFormattedHistoryValueQuery(ID, sqlCmd, Modus)

			ElseIf Modus = clsLastgang.CalculationMode.ThreeDays24HoursPerWeek Then
				'Sonntag
				Dim localResults As New List(Of LastgangHistoryValue)
				' Three separate queries follow: weekday 0, weekdays 1 to 5, and weekday 6. Their
				' results are relabelled with slot numbers 0, 1 and 2.
				sqlCmd &= "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
				sqlCmd &= "FROM TDataWerteNumeric "
				sqlCmd &= "WHERE refID=@ID "
				sqlCmd &= "AND EXTRACT(WEEKDAY FROM Datum) = 0 "
				sqlCmd &= "AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & Bis.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "') "
				sqlCmd &= "GROUP BY Wochentag, Stunde "
				sqlCmd &= "ORDER BY Wochentag, Stunde "

				localResults = HandleFormattedHistoryValueQuery(ID, sqlCmd, Modus)

				For Each singleResult As LastgangHistoryValue In localResults
					singleResult.Weekday = 0
					LoadFormattedHistoryByDKIDWithinTimeframe.Add(singleResult)
				Next

				'Werktag - Durchschnitt über Wochentage
				sqlCmd = ""
				' The inner query sums each weekday and hour, and the outer query adds those daily
				' sums for each hour. Example: hour 8 with 10, 12, 11, 9 and 13 on days 1 to 5
				' gives 55.
				sqlCmd &= "SELECT SUM(TmpWertsumme) AS Wertsumme, Stunde "
				sqlCmd &= "FROM ( "
				sqlCmd &= "  SELECT SUM(Wert) as TmpWertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
				sqlCmd &= "  FROM TDataWerteNumeric "
				sqlCmd &= "	WHERE refID=@ID "
				sqlCmd &= "	AND ("
				sqlCmd &= "	    EXTRACT(WEEKDAY FROM datum) = 1 "
				sqlCmd &= "	        OR EXTRACT(WEEKDAY FROM datum) = 2 "
				sqlCmd &= "	        OR EXTRACT(WEEKDAY FROM datum) = 3 "
				sqlCmd &= "	        OR EXTRACT(WEEKDAY FROM datum) = 4 "
				sqlCmd &= "	        OR EXTRACT(WEEKDAY FROM datum) = 5 "
				sqlCmd &= "	) "
				sqlCmd &= "	AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & Bis.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "') "
				sqlCmd &= "  GROUP BY Wochentag, Stunde "
				sqlCmd &= "  ORDER BY Wochentag, Stunde "
				sqlCmd &= ") "
				sqlCmd &= "GROUP BY Stunde "
				sqlCmd &= "ORDER BY Stunde "

				localResults = HandleFormattedHistoryValueQuery(ID, sqlCmd, Modus)

				For Each singleResult As LastgangHistoryValue In localResults
					' Weekday is overwritten with the slot number, not the real weekday.
					singleResult.Weekday = 1
					LoadFormattedHistoryByDKIDWithinTimeframe.Add(singleResult)
				Next

				'Samstag
				sqlCmd = ""
				sqlCmd &= "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
				sqlCmd &= "FROM TDataWerteNumeric "
				sqlCmd &= "WHERE refID=@ID "
				sqlCmd &= "AND EXTRACT(WEEKDAY FROM Datum) = 6 "
				sqlCmd &= "AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & Bis.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "') "
				sqlCmd &= "GROUP BY Wochentag, Stunde "
				sqlCmd &= "ORDER BY Wochentag, Stunde "

				localResults = HandleFormattedHistoryValueQuery(ID, sqlCmd, Modus)

				For Each singleResult As LastgangHistoryValue In localResults
					singleResult.Weekday = 2
					LoadFormattedHistoryByDKIDWithinTimeframe.Add(singleResult)
				Next

			ElseIf Modus = clsLastgang.CalculationMode.OneDay24HoursPerWeek Then

				' A single query groups by hour only, so every day in the range is merged into up
				' to 24 sums, all labelled 0.
				Dim localResults As New List(Of LastgangHistoryValue)
				sqlCmd = ""
				sqlCmd &= "Select  SUM(Wert) As Wertsumme, EXTRACT(HOUR FROM Datum) As Stunde "
				sqlCmd &= "From TDataWerteNumeric "
				sqlCmd &= "WHERE refID=@ID "
				sqlCmd &= "AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & Bis.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "') "
				sqlCmd &= "Group By Stunde "
				sqlCmd &= "Order By Stunde "

				localResults = HandleFormattedHistoryValueQuery(ID, sqlCmd, Modus)

				For Each singleResult As LastgangHistoryValue In localResults
					singleResult.Weekday = 0
					LoadFormattedHistoryByDKIDWithinTimeframe.Add(singleResult)
				Next
			Else
				' The Catch below logs this, and the list is returned empty because nothing has
				' been added yet.
				Throw New Exception(String.Format("Mode {0} not supported", Modus))
			End If
		Catch ex As Exception
			' If a later ThreeDays query fails, the slots that were already added stay in the
			' returned list.
			LogError(ex, True, False)
		End Try
	End Function

	''' <summary>
	''' Deletes the older rows of one ID from the named table and keeps the newest valuesToKeep.
	''' Returns the number of rows deleted, or 0 on error.
	''' </summary>
	Public Overrides Function DeleteHistoryValuesForDBCleaner(ByVal ID As Long, ByVal valueTable As String, ByVal valuesToKeep As Long) As Integer
		DeleteHistoryValuesForDBCleaner = 0

		Dim SQLcmd As New SqlCommand

		Try
			SQLcmd.Connection = GetNewSqlConnection(DBConnectionType.HistoryConnection)
			' A table name cannot be bound as a parameter, so it is limited to letters, digits and
			' underscores before it is concatenated. Anything else raises ArgumentException, which
			' is logged, and 0 is returned.
			If String.IsNullOrEmpty(valueTable) OrElse Not valueTable.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c) Then Throw New ArgumentException("Invalid table name", "valueTable")
			' The subquery finds the date of the first row after the newest valuesToKeep; that row
			' and every older one are deleted. Example: 3 kept, dates d5 to d1 newest first:
			' skipping 3 reaches d2, so d2 and d1 are deleted. With too few rows the subquery is
			' empty and nothing is deleted.
			SQLcmd.CommandText &= "DELETE FROM " & valueTable & " WHERE DATUM <= ( SELECT FIRST 1 SKIP @valuesToKeep DATUM FROM " & valueTable & " WHERE refid=@ID ORDER BY DATUM DESC ) AND refid=@ID"
			SQLcmd.Parameters.Clear()
			SQLcmd.Parameters.AddWithValue("@ID", ID)
			SQLcmd.Parameters.AddWithValue("@valuesToKeep", valuesToKeep)
			DeleteHistoryValuesForDBCleaner = SQLcmd.ExecuteNonQuery()

		Catch ex As Exception
			LogError(ex, True, False)
		End Try

		ReleaseSQLObjects(SQLcmd.Connection, SQLcmd, Nothing)
	End Function

	''' <summary>
	''' Collects the integer and numeric configs, then sets the value and time of each one from any
	''' history row at exactly _datum, reading the numeric table first and then the integer table.
	''' </summary>
	Public Overrides Function LoadDataKonfigByDatum(_datum As Date) As Concurrent.BlockingCollection(Of clsDataKonfig)
		LoadDataKonfigByDatum = New Concurrent.BlockingCollection(Of clsDataKonfig)
		'SQL Abfrage zusammenbauen
		Dim SQLcmd As New SqlCommand
		Dim _DataReader1 As SqlDataReader = Nothing

		Try
			' The collection is rebuilt from the filtered LoadDataKonfig result and backed by a
			' ConcurrentQueue. If that call fails, the empty collection created above is returned.
			LoadDataKonfigByDatum = New Concurrent.BlockingCollection(Of clsDataKonfig)(New Concurrent.ConcurrentQueue(Of clsDataKonfig)(From x In LoadDataKonfig().Values Where x.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Or x.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric))

			SQLcmd.Connection = GetNewSqlConnection(DBConnectionType.HistoryConnection)
			' The IDs are written into the SQL as numbers. An empty list becomes "NULL", so "refid
			' in (NULL)" stays valid SQL and matches no row.
			Dim idList As String = String.Join(",", LoadDataKonfigByDatum.Select(Function(x) x.ID))
			If idList = "" Then idList = "NULL"
			' Datum must equal _datum exactly; no range is used.
			SQLcmd.CommandText = "SELECT * FROM TDATAWERTENUMERIC WHERE Datum=@Datum AND refid in (" & idList & ")"
			SQLcmd.Parameters.Clear()
			SQLcmd.Parameters.AddWithValue("@Datum", _datum)

			_DataReader1 = SQLcmd.ExecuteReader

			Do While _DataReader1.Read
				If Not IsDBNull(_DataReader1.Item("Wert")) Then
					With LoadDataKonfigByDatum.FirstOrDefault(Function(x) x.ID = CLng(_DataReader1.Item("refID")))
						.LastValueNumeric(True, 1) = Convert.ToDouble(_DataReader1.Item("Wert"))
						.LastValueUpdate(True, 1) = _datum
					End With
				End If
			Loop

			' The command, its @Datum parameter and the ID list are reused; only the table changes.
			_DataReader1.Close()
			' The reader is closed just before because SqlClient allows only one open reader per
			' connection unless MARS is on. An integer row for the same ID and time overwrites the
			' value set from the numeric table.
			SQLcmd.CommandText = "SELECT * FROM TDataWerteInt WHERE Datum=@Datum AND refid in (" & idList & ")"

			_DataReader1 = SQLcmd.ExecuteReader

			Do While _DataReader1.Read
				If Not IsDBNull(_DataReader1.Item("Wert")) Then
					With LoadDataKonfigByDatum.FirstOrDefault(Function(x) x.ID = CLng(_DataReader1.Item("refID")))
						.LastValueNumeric(True, 1) = Convert.ToDouble(_DataReader1.Item("Wert"))
						.LastValueUpdate(True, 1) = _datum
					End With
				End If
			Loop

		Catch ex As Exception
			LogError(ex, True, False)
		End Try

		ReleaseSQLObjects(SQLcmd.Connection, SQLcmd, _DataReader1)
	End Function

	''' <summary>
	''' Saves an API class: it updates the row with Config.ID, or inserts a new one if no row was
	''' updated. Returns 1 on success and 0 after a logged error.
	''' </summary>
	Public Overrides Function schreibeConfigApiClass(ByVal Config As clsConfigApiClass) As Integer

		'SQL Abfrage zusammenbauen - Werte sichern
		Dim SQLcmd As New SqlCommand

		Try
			SQLcmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
			SQLcmd.CommandText = "UPDATE TCONFIGAPICLASS set sname=@sname, class_body=@class_body where id=@id"
			SQLcmd.Parameters.Clear()
			SQLcmd.Parameters.AddWithValue("@id", Config.ID)
			SQLcmd.Parameters.AddWithValue("@class_body", Config.ClassBody)
			SQLcmd.Parameters.AddWithValue("@sname", Config.ClassName)
			Dim insertrows As Integer = SQLcmd.ExecuteNonQuery

			If insertrows = 0 Then
				' The insert leaves out id, so the database assigns the key and Config.ID is not
				' changed. The parameters set above are reused.
				SQLcmd.CommandText = "INSERT INTO TCONFIGAPICLASS (sname, class_body) VALUES (@sname,@class_body)"
				SQLcmd.ExecuteNonQuery()
			End If

			' The Finally still releases the connection before this value is returned.
			Return 1
		Catch ex As Exception
			LogError(ex, True, False)
		Finally

			ReleaseSQLObjects(SQLcmd.Connection, SQLcmd, Nothing)
		End Try

		Return 0

	End Function

	''' <summary>
	''' Saves an API method the same way, update by ID first and insert if no row changed, with six
	''' columns. Returns 1 on success and 0 after a logged error.
	''' </summary>
	Public Overrides Function schreibeConfigApiMethod(ByVal Config As clsConfigApiMethod) As Integer

		'SQL Abfrage zusammenbauen - Werte sichern
		Dim SQLcmd As New SqlCommand

		Try
			SQLcmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
			SQLcmd.CommandText = "UPDATE TCONFIGAPIMETHOD set sname=@sname, method_body=@method_body, returnvaluetype=@returnvaluetype, is_active=@is_active, minversion=@minversion, maxversion=@maxversion where id=@id"
			SQLcmd.Parameters.Clear()
			SQLcmd.Parameters.AddWithValue("@id", Config.ID)
			SQLcmd.Parameters.AddWithValue("@method_body", Config.MethodBody)
			SQLcmd.Parameters.AddWithValue("@returnvaluetype", Config.ReturnValueType)
			SQLcmd.Parameters.AddWithValue("@is_active", Config.IsActive)
			SQLcmd.Parameters.AddWithValue("@sname", Config.MethodName)
			SQLcmd.Parameters.AddWithValue("@minversion", Config.MinVersion)
			SQLcmd.Parameters.AddWithValue("@maxversion", Config.MaxVersion)

			Dim insertrows As Integer = SQLcmd.ExecuteNonQuery

			If insertrows = 0 Then
				SQLcmd.CommandText = "INSERT INTO TCONFIGAPIMETHOD (sname, method_body, returnvaluetype, is_active, minversion, maxversion) VALUES (@sname, @method_body, @returnvaluetype, @is_active, @minversion, @maxversion)"
				SQLcmd.ExecuteNonQuery()
			End If

			Return 1
		Catch ex As Exception
			LogError(ex, True, False)
		Finally

			ReleaseSQLObjects(SQLcmd.Connection, SQLcmd, Nothing)
		End Try

		Return 0

	End Function

	''' <summary>
	''' Reads every TConfigApiClass row into a new object; a NULL column leaves that property at its
	''' default.
	''' </summary>
	Public Overrides Function readConfigApiClassFromDB() As ObservableCollection(Of clsConfigApiClass)
		readConfigApiClassFromDB = New ObservableCollection(Of clsConfigApiClass)

		'SQL Abfrage zusammenbauen - Werte lesen
		Dim SQLcmd As New SqlCommand
		Dim _DataReader As SqlDataReader = Nothing

		Try
			SQLcmd.CommandText = "SELECT * FROM TConfigApiClass"
			SQLcmd.Parameters.Clear()

			SQLcmd.Connection = GetNewSqlConnection(DBConnectionType.ConfigConnection)
			_DataReader = SQLcmd.ExecuteReader

			Do While _DataReader.Read
				Dim tmpValue As New clsConfigApiClass

				If Not IsDBNull(_DataReader.Item("id")) Then tmpValue.ID = CLng(_DataReader.Item("id"))
				If Not IsDBNull(_DataReader.Item("sname")) Then tmpValue.ClassName = _DataReader.Item("sname").ToString
				If Not IsDBNull(_DataReader.Item("class_body")) Then tmpValue.ClassBody = _DataReader.Item("class_body").ToString

				readConfigApiClassFromDB.Add(tmpValue)
			Loop

		Catch ex As Exception
			LogError(ex, True, False)
		Finally
			' The Finally releases the objects even after an error, so a partly filled collection
			' can be returned.
			ReleaseSQLObjects(SQLcmd.Connection, SQLcmd, _DataReader)
		End Try
	End Function
End Class
