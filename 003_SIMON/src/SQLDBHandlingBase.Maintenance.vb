' Serves three websocket requests for stored history and handles database upkeep: creating tables,
' upgrading the schema version, and recording one incoming data value. The history requests split
' a "name|start|end" string, look up the configuration by name, fetch a count, a serialized list
' or a single string, and put it into messageArgs.MyAnswer together with the method and the raw
' request. autoupdateDBs creates missing tables in the history and config databases and then calls
' checkDBVersionNew, which runs chained upgrade steps. schreibeDataWert2DB_byDataKonfig_Old
' filters a value, sends it to the websocket, updates the configuration's last-value fields under
' its lock, and queues a DBStack entry whose type decides between writing history and updating
' only the last value.
Option Strict On
Imports PelnoVia
Imports System.Threading
Imports FirebirdSql.Data.FirebirdClient
Imports System.Data.SqlClient

Partial Public MustInherit Class SQLDBHandlingBase


#Region "Websocket Communication Handling"
    ''' <summary>
    ''' The request value is "name|start|end", so "name||end" leaves start open. Missing or empty
    ''' dates fall back to MinValue / MaxValue, i.e. the whole history. A date that does not parse
    ''' is logged and ends the request.
    ''' </summary>
    Private Sub DataVis_RequestHistoryCount_TimeFrame(ByVal messageArgs As WebsocketMessageArgs)
        Try
            ' Any exception from reading or converting the request value lands in the outer Catch,
            ' so nothing is added to MyAnswer.
            Dim s As String = messageArgs.MyData.GetValue("value").ToString
            ' StringSplitOptions.None keeps empty entries so positions stay fixed: "name||end"
            ' yields {"name", "", "end"}, and index 1 stays the start slot.
            Dim mySplit() As String = s.Split(New String() {"|"}, StringSplitOptions.None)
            Dim datakonfigname As String = ""
            Dim startderivative As DateTime = DateTime.MinValue
            Dim endderivative As DateTime = DateTime.MaxValue

            Try
                ' Split always returns at least one element, so this branch always runs; an empty
                ' request gives an empty name for the lookup below.
                If mySplit.Count > 0 Then
                    datakonfigname = mySplit(0)
                End If
                If mySplit.Count > 1 AndAlso mySplit(1) <> "" Then
                    ' DateTime.Parse uses the current culture, so the client must send dates in a
                    ' form that culture accepts.
                    startderivative = DateTime.Parse(mySplit(1))
                End If
                If mySplit.Count > 2 AndAlso mySplit(2) <> "" Then
                    endderivative = DateTime.Parse(mySplit(2))
                End If
            Catch ex As Exception
                LogError(ex, True)
                ' Returning here skips the lookup and leaves MyAnswer without "datenpunkte", "m"
                ' or "value".
                Return
            End Try

            Dim tempdk As clsDataKonfig = LoadDataKonfigBySName(datakonfigname)
            ' The lookup result goes straight into the count call; what an unmatched name yields
            ' is decided by those two methods.
            Dim myCount As Integer = GetHistoryValueCount(tempdk, startderivative, endderivative)

            messageArgs.MyAnswer.Add("datenpunkte", myCount)
            ' The method name and the unmodified request string are echoed with the count, so the
            ' reply carries the request it answers.
            messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
            messageArgs.MyAnswer.Add("value", s)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub


    ''' <summary>
    ''' Same "name|start|end" parsing as the count request, but a blank name skips the lookup
    ''' entirely: result stays empty and the empty string is still compressed and sent with "m" and
    ''' "value". The whole value list for the range is serialized and compressed before it is added
    ''' as "datenpunkte".
    ''' </summary>
    Private Sub DataVis_RequestHistoryValues_Compressed_List(ByVal messageArgs As WebsocketMessageArgs)
        Try
            Dim s As String = messageArgs.MyData.GetValue("value").ToString
            Dim mySplit() As String = s.Split(New String() {"|"}, StringSplitOptions.None)
            Dim startderivative As DateTime = DateTime.MinValue
            Dim endderivative As DateTime = DateTime.MaxValue

            Dim result As String = ""

            If mySplit.Count > 0 AndAlso mySplit(0) <> "" Then
                ' The lookup runs before the dates are parsed, so a bad date ends the request
                ' after the lookup and before any history query.
                Dim tempdk As clsDataKonfig = LoadDataKonfigBySName(mySplit(0))
                Try
                    If mySplit.Count > 1 AndAlso mySplit(1) <> "" Then
                        startderivative = DateTime.Parse(mySplit(1))
                    End If
                    If mySplit.Count > 2 AndAlso mySplit(2) <> "" Then
                        endderivative = DateTime.Parse(mySplit(2))
                    End If
                Catch ex As Exception
                    LogError(ex, True)
                    Return
                End Try

                ' If the lookup yields Nothing, reading ID throws, and the outer Catch logs it
                ' without adding an answer.
                Dim dummy As List(Of clsValueDate) = LoadAllWerteByDataKonfigAndREALTime(tempdk.ID, startderivative, endderivative)
                result = Serialize(Of List(Of clsValueDate))(dummy)
            End If

            ' CompressString is applied on every path that reaches here, including the blank-name
            ' case where result is still empty.
            messageArgs.MyAnswer.Add("datenpunkte", CompressString(result))
            messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
            messageArgs.MyAnswer.Add("value", s)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the compressed list request, except that GetHistoryValuesSingleString builds the
    ''' payload as one string instead of serializing a list of clsValueDate.
    ''' </summary>
    Private Sub DataVis_RequestHistoryValues_Compressed_CSV(ByVal messageArgs As WebsocketMessageArgs)
        Try
            Dim s As String = messageArgs.MyData.GetValue("value").ToString
            Dim mySplit() As String = s.Split(New String() {"|"}, StringSplitOptions.None)
            Dim startderivative As DateTime = DateTime.MinValue
            Dim endderivative As DateTime = DateTime.MaxValue

            Dim result As String = ""

            If mySplit.Count > 0 AndAlso mySplit(0) <> "" Then
                Dim tempdk As clsDataKonfig = LoadDataKonfigBySName(mySplit(0))
                Try
                    If mySplit.Count > 1 AndAlso mySplit(1) <> "" Then
                        startderivative = DateTime.Parse(mySplit(1))
                    End If
                    If mySplit.Count > 2 AndAlso mySplit(2) <> "" Then
                        endderivative = DateTime.Parse(mySplit(2))
                    End If
                Catch ex As Exception
                    LogError(ex, True)
                    Return
                End Try
                result = GetHistoryValuesSingleString(tempdk.ID, startderivative, endderivative)
            End If

            messageArgs.MyAnswer.Add("datenpunkte", CompressString(result))
            messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
            messageArgs.MyAnswer.Add("value", s)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

#End Region

#Region "Maintenance Helper"
    ''' <summary>
    ''' Releases the connection first, then the command, then the reader, skipping each one that is
    ''' Nothing. All three share one Try, so an exception from one release is logged and the later
    ''' releases are skipped.
    ''' </summary>
    Public Sub ReleaseDBObjects(ByRef someConnection As Common.DbConnection, ByRef someCommand As Common.DbCommand, ByRef someReader As Common.DbDataReader)
        Try
            If Not someConnection Is Nothing Then
                ReleaseDBObject(someConnection)
            End If

            If Not someCommand Is Nothing Then
                ReleaseDBObject(someCommand)
            End If

            If Not someReader Is Nothing Then
                ReleaseDBObject(someReader)
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs autoupdateDBs and discards its return code; only an exception is reported, logged with
    ''' the extra third flag.
    ''' </summary>
    Public Sub alleTabellenInDBanlegenNew()

        Try

            autoupdateDBs()

        Catch ex As Exception
            LogError(ex, True, True)
        End Try

    End Sub

    Public Sub LogExOutputFromDBStackExecute(ex As Exception, sName As String, wert As Object, datum As DateTime, writeType As DBStackStructType)
        ' The message names the write type, configuration name, value and date of the DBStack
        ' entry that failed; wert.ToString is called directly on the passed value.
        LogError(New Exception($"[DBStack] Execute {writeType.ToString} Failed for: DK -> {sName} Value -> {wert.ToString} Date -> {datum.ToString}"), True)
    End Sub


    ''' <summary>
    ''' Returns 0 when both databases carry the same version and every needed upgrade step
    ''' succeeded, -999 when the versions differ or a step or version write fails, and -1 when an
    ''' exception is caught.
    ''' </summary>
    Public Function checkDBVersionNew() As Integer

        Dim myResult As Integer = 0

        Try

            '1. Read the DBVersion of both DBs
            Dim HistoryDBVersion As String = ReadTableXNSystemVarTXT("version", "0", DBConnectionType.HistoryConnection)
            ' Both databases are read with "0" as the default, so if the key is missing in both,
            ' the versions still match as "0" and no listed step applies.
            Dim AktualDBversion As String = ReadTableXNSystemVarTXT("version", "0", DBConnectionType.ConfigConnection)
            ' Upgrades only start when both databases agree; a mismatch returns -999 before any
            ' step runs.
            If AktualDBversion = HistoryDBVersion Then
                Me.DBVersion = AktualDBversion
            Else
                Return -999
            End If

            '2. Create a List of Updates for the actual Version
            Dim myUpdateList As New List(Of clsDBUpdate)

            ' The steps form a chain: each target version is the next entry's current version.
            ' Because DBVersion advances inside the loop, one pass can apply several steps. At
            ' "10.5" the loop runs 105_106, DBVersion becomes "10.6", and the next entry then
            ' matches, and so on up to "10.10". Versions are compared as strings, so "10.10" or
            ' any version not in the list matches no entry and nothing runs.
            myUpdateList.Add(New clsDBUpdate("10.3", "10.4", AddressOf DBUpdate103_104))
            myUpdateList.Add(New clsDBUpdate("10.4", "10.5", AddressOf DBUpdate104_105))
            myUpdateList.Add(New clsDBUpdate("10.5", "10.6", AddressOf DBUpdate105_106))
            myUpdateList.Add(New clsDBUpdate("10.6", "10.7", AddressOf DBUpdate106_107))
            myUpdateList.Add(New clsDBUpdate("10.7", "10.8", AddressOf DBUpdate107_108))
            myUpdateList.Add(New clsDBUpdate("10.8", "10.9", AddressOf DBUpdate108_109))
            myUpdateList.Add(New clsDBUpdate("10.9", "10.10", AddressOf DBUpdate109_1010))


            ' New Integer is 0, so when no step matches, the check after the loop passes and the
            ' method returns 0.
            Dim DBUpdateResult As New Integer

            '3.Iterate through the List
            For Each tempUpdate As clsDBUpdate In myUpdateList
                If tempUpdate.currentVersion = DBVersion Then
                    'this update has to be done
                    DBUpdateResult = 0
                    ' The step receives DBUpdateResult and the code then reads it back as the
                    ' step's outcome, 0 meaning success.
                    tempUpdate.targetFunction.Invoke(DBUpdateResult)
                    If DBUpdateResult = 0 Then
                        'sucessfull
                        DBUpdateResult = setDBVersion(tempUpdate.targetVersion, DBConnectionType.ConfigConnection) + setDBVersion(tempUpdate.targetVersion, DBConnectionType.HistoryConnection)

                        If DBUpdateResult = 0 Then
                            ' Moving DBVersion to the target is what lets the next list entry
                            ' match in this same loop.
                            DBVersion = tempUpdate.targetVersion
                        Else
                            ' A failed version write stops the chain; later steps are not tried
                            ' and the non-zero result turns into -999 below.
                            Exit For
                        End If
                    Else
                        Exit For
                    End If
                End If
            Next

            ' A step failure and a version-write failure both end as -999; myResult stays 0 on
            ' success.
            If DBUpdateResult <> 0 Then
                Return -999
            End If

        Catch ex As Exception
            LogError(ex, True, True)
            myResult = -1
        End Try


        Return myResult

    End Function

    ''' <summary>
    ''' Checks each database for the system table through GibtsTabelleNew. A -1 means the table is
    ''' missing and all tables of that database are created; 0 is accepted; -99 or any other code
    ''' marks that database as failed. Only when both are fine does it go on to the version check.
    ''' </summary>
    Public Function autoupdateDBs() As Integer
        Dim result As Integer = 0
        Dim resulthistroydb As Integer = 0
        Dim resultconfigdb As Integer = 0

        Try
            'History DB anlegen falls nicht vorhanden
            Select Case GibtsTabelleNew(getXNSystemNameByConnType(DBConnectionType.HistoryConnection), DBConnectionType.HistoryConnection)
                Case -99
                    resulthistroydb = -99
                Case -1
                    ' After the tables are created, resulthistroydb stays 0, so a new database
                    ' still goes through the version check.
                    alleTabellenInHistoryDBanlegenNew()
                Case 0
                    'OK
                Case Else
                    resulthistroydb = -99
            End Select

            'Configuration DB anlegen falls nicht vorhanden
            Select Case GibtsTabelleNew(getXNSystemNameByConnType(DBConnectionType.ConfigConnection), DBConnectionType.ConfigConnection)
                Case -99
                    resultconfigdb = -99
                Case -1
                    alleTabellenInConfigDBanlegenNew()

                Case 0
                    'OK
                Case Else
                    resultconfigdb = -99
            End Select

            Dim dbOK As Integer
            ' Each part is either 0 or -99, so the sum is 0 only when both databases passed.
            dbOK = resultconfigdb + resulthistroydb

            If dbOK = 0 Then
                ' Passes on checkDBVersionNew's code: 0, -999 or -1.
                Return checkDBVersionNew()
            Else
                Return -999
            End If
        Catch ex As Exception
            LogError(ex, True, True)
        End Try

        ' Reached only after a caught exception, so that path returns 0.
        Return result
    End Function


    ''' <summary>
    ''' Records one value for a configuration. It returns 0 when the value is dropped by a filter,
    ''' queued or only kept in memory, and -1 on an exception or an unknown type code on the history
    ''' path. The steps run in order: ignore list, min/max range, change-time rule, websocket send,
    ''' boolean normalization, last-value update, then a DBStack entry. Configurations with ID &lt;=
    ''' 0 are only updated in memory and never queued.
    ''' </summary>
    Public Function schreibeDataWert2DB_byDataKonfig_Old(ByRef tempCon As clsDataKonfig,
                                                         ByVal _wertTyp As Integer,
                                                         ByVal _Datum As Date,
                                                         Optional ByVal _WertInt As Integer = 0,
                                                         Optional ByVal _WertBool As Integer = 0,
                                                         Optional ByVal _WertNumeric As Double = 0,
                                                         Optional ByVal _WertText As String = "",
                                                         Optional isUDPReceive As Boolean = False,
                                                         Optional dontTriggerNotify As Boolean = False) As Integer


        'Diese Routine füllt die Datenbank mit DK.Name,Datum,Wert
        Try
            If IsNothing(tempCon) Then Return 0
            ' All reads and writes of the configuration's live fields happen under its lock
            ' object, so concurrent writers to the same configuration are serialized.
            SyncLock tempCon.MyLockObject
                If IsNothing(tempCon) Then
                    tempCon = tempCon
                    Return 0
                End If

                Dim lastvalueUpdateOld As DateTime
                Dim lastvalueIntOld As Long
                Dim lastvalueBoolOld As Integer
                Dim lastvalueNumericOld As Double

                ' The ignore list is matched by the configuration's valuetyp, not by _wertTyp.
                ' Numeric entries that do not parse are skipped. With list {"0", "x"} on a _Bool
                ' configuration, _WertBool = 0 returns at once, before any websocket send.
                If Not IsNothing(tempCon.m_IgnoreValuesList) Then
                    'Zu beginn prüfen ob unser Wert Ignoriert wird, dann direkt beenden!
                    Select Case tempCon.valuetyp
                        Case clsDataKonfig.DataKonfigTyp._Bool
                            For Each myString As String In tempCon.m_IgnoreValuesList
                                Dim myIgnoreValue As Integer
                                If Integer.TryParse(myString, myIgnoreValue) Then
                                    If _WertBool = myIgnoreValue Then Return 0
                                End If
                            Next
                        Case clsDataKonfig.DataKonfigTyp._Integer
                            For Each myString As String In tempCon.m_IgnoreValuesList
                                Dim myIgnoreValue As Integer
                                If Integer.TryParse(myString, myIgnoreValue) Then
                                    If _WertInt = myIgnoreValue Then Return 0
                                End If
                            Next
                        Case clsDataKonfig.DataKonfigTyp._Numeric
                            For Each myString As String In tempCon.m_IgnoreValuesList
                                Dim myIgnoreValue As Double
                                If Double.TryParse(myString, myIgnoreValue) Then
                                    ' The list entry is parsed with the current culture and
                                    ' compared for exact equality with the incoming double.
                                    If _WertNumeric = myIgnoreValue Then Return 0
                                End If
                            Next
                        Case clsDataKonfig.DataKonfigTyp._String
                            For Each myString As String In tempCon.m_IgnoreValuesList
                                If _WertText = myString Then Return 0
                            Next
                        Case clsDataKonfig.DataKonfigTyp._XAML
                            For Each myString As String In tempCon.m_IgnoreValuesList
                                If _WertText = myString Then Return 0
                            Next
                    End Select
                End If

                'check for not max 
                'clean corrupt values first
                If tempCon.maxValue <> 0 Or tempCon.minValue <> 0 Then
                    ' The range check only runs when min or max is non-zero, and the bounds
                    ' themselves are accepted. With min 0 and max 100, an integer 150 is dropped
                    ' and 100 is kept. _String and _XAML values are never range-checked.
                    Select Case tempCon.valuetyp

                        Case clsDataKonfig.DataKonfigTyp._String 'bei text keine Prüfung!
                        Case clsDataKonfig.DataKonfigTyp._Bool
                            If _WertBool > tempCon.maxValue OrElse _WertBool < tempCon.minValue Then Return 0
                        Case clsDataKonfig.DataKonfigTyp._Integer
                            If _WertInt > tempCon.maxValue OrElse _WertInt < tempCon.minValue Then Return 0
                        Case clsDataKonfig.DataKonfigTyp._Numeric
                            If _WertNumeric > tempCon.maxValue OrElse _WertNumeric < tempCon.minValue Then Return 0
                    End Select
                End If

                ' Within valueChangeTimeRange seconds after the last update, a value that differs
                ' from the last one by at least valueChangeRange is dropped. With a 10 s window
                ' and a change range of 5, a last numeric value of 20 and a new 30 arriving 4 s
                ' later give a difference of 10, which is at least 5, so the method returns 0.
                If tempCon.valueChangeTimeRange > 0 Then
                    'Wenn ein Wert innerhalb von X Sekunden sich verändert hat, dann darf diese nicht in die Historie geschrieben werden.
                    If _Datum <= tempCon.lastvalueupdate.AddSeconds(tempCon.valueChangeTimeRange) Then
                        Dim WertdifferenceCheck As Double = -1 'temporärer Wert um zu checken ob überhaupt eine differenz vorliegt.
                        Select Case tempCon.valuetyp
                            Case clsDataKonfig.DataKonfigTyp._Integer
                                WertdifferenceCheck = Math.Abs(tempCon.lastvalueint - _WertInt)
                            Case clsDataKonfig.DataKonfigTyp._Numeric
                                WertdifferenceCheck = Math.Abs(tempCon.lastvaluenumeric - _WertNumeric)

                        End Select

                        ' -1 is a sentinel: only Integer and Numeric compute a difference, so
                        ' other types pass this filter untouched.
                        If WertdifferenceCheck <> -1 Then
                            If WertdifferenceCheck >= tempCon.valueChangeRange Then
                                Return 0
                            End If
                        End If
                    End If
                End If


                'Prüfung nicht erfolgsreich (Maxvalue, ValueChangeTime Range, Ignorelist false)
                'Prüfe ob der Wert überhaupt in die DB geschrieben werden soll.
                'Datum schneiden
                clsDataKonfig.CutDate(tempCon.timePeriod, _Datum)
                Dim lastvaluetext As String = ""

                ' The websocket send happens before the date check below, so a value older than
                ' the stored one is still sent. Type codes outside 1 to 5 send nothing.
                Select Case _wertTyp
                    Case 1 'INTEGER
                        SendDK2WebsocketAsync(tempCon.sName, _WertInt.ToString, _Datum.ToString, tempCon, isUDPReceive)
                    Case 2 'BOOLEAN
                        SendDK2WebsocketAsync(tempCon.sName, _WertBool.ToString, _Datum.ToString, tempCon, isUDPReceive)
                    Case 3 'NUMMERIC
                        SendDK2WebsocketAsync(tempCon.sName, _WertNumeric.ToString, _Datum.ToString, tempCon, isUDPReceive)
                    Case 4 'TEXT (single line)
                        SendDK2WebsocketAsync(tempCon.sName, _WertText, _Datum.ToString, tempCon, isUDPReceive)
                    Case 5 'TEXT (multiline)
                        SendDK2WebsocketAsync(tempCon.sName, _WertText, _Datum.ToString, tempCon, isUDPReceive)
                End Select


                Select Case _wertTyp
                    Case 1 'INTEGER
                        If IsNothing(_WertInt) Then Return 0
                    Case 2 'BOOLEAN
                        If IsNothing(_WertBool) Then Return 0
                        ' Normalization comes after the send, so the websocket gets the raw number
                        ' (for example 5), while the stored state and the DB get 1.
                        If _WertBool <> 0 Then _WertBool = 1
                    Case 3 'NUMMERIC
                        If IsNothing(_WertNumeric) Then Return 0
                    Case 4 'TEXT (single line)
                        If IsNothing(_WertText) Then Return 0
                End Select

                'Schreiben der VALUE in die Datenbank

                'erst checken on Datum oder lastvalueupdate Jünger:
                tempCon.CutDate()
                ' With ID <= 0, only the in-memory fields change and nothing is queued to the
                ' database. The value fields are written with False, and only lastvalueupdate
                ' carries Not dontTriggerNotify.
                If tempCon.ID <= 0 Then
                    'Online webAnalog Variable
                    If tempCon.lastvalueupdate <= _Datum Then
                        Select Case _wertTyp
                            Case 1 'INTEGER

                                tempCon.lastvalueint(False) = _WertInt

                                tempCon.lastvalueupdate(Not dontTriggerNotify) = _Datum
                            Case 2 'BOOLEAN

                                tempCon.lastvaluebool(False) = _WertBool

                                tempCon.lastvalueupdate(Not dontTriggerNotify) = _Datum
                            Case 3 'NUMMERIC


                                tempCon.lastvaluenumeric(False) = _WertNumeric

                                tempCon.lastvalueupdate(Not dontTriggerNotify) = _Datum
                            Case 4 'TEXT (single line)


                                tempCon.lastvaluetext(False) = _WertText


                                tempCon.lastvalueupdate(Not dontTriggerNotify) = _Datum
                            Case 5 'TEXT (multiline)


                                tempCon.lastvaluetext(False) = _WertText
                                tempCon.lastvalueupdate(Not dontTriggerNotify) = _Datum
                        End Select
                    Else
                        dontTriggerNotify = True
                    End If
                Else
                    ' The previous update time is kept so later steps can tell a live value from
                    ' one that arrives out of order.
                    lastvalueUpdateOld = tempCon.lastvalueupdate

                    If tempCon.lastvalueupdate <= _Datum Then
                        Select Case _wertTyp
                            Case 1 'INTEGER
                                ' Old values are captured only when the new date is not older.
                                ' Otherwise these locals keep their defaults (0, or "" for text),
                                ' and the onlyOnChange comparison below uses those defaults.
                                lastvalueIntOld = tempCon.lastvalueint

                                tempCon.lastvalueint(False) = _WertInt
                                tempCon.lastvalueupdate(False) = _Datum
                            Case 2 'BOOLEAN
                                lastvalueBoolOld = tempCon.lastvaluebool

                                tempCon.lastvaluebool(False) = _WertBool

                                tempCon.lastvalueupdate(False) = _Datum
                            Case 3 'NUMMERIC
                                lastvalueNumericOld = tempCon.lastvaluenumeric

                                tempCon.lastvaluenumeric(False) = _WertNumeric
                                tempCon.lastvalueupdate(False) = _Datum
                            Case 4 'TEXT (single line)
                                lastvaluetext = tempCon.lastvaluetext

                                tempCon.lastvaluetext(False) = _WertText
                                tempCon.lastvalueupdate(False) = _Datum
                            Case 5 'TEXT (multiline)
                                lastvaluetext = tempCon.lastvaluetext

                                tempCon.lastvaluetext(False) = _WertText
                                tempCon.lastvalueupdate(False) = _Datum
                        End Select


                    Else
                        ' An older date leaves the live fields as they are and suppresses the
                        ' change notification at the end.
                        dontTriggerNotify = True
                    End If
                    'Prüfen ob überhaupt in history geschrieben werden soll


                    If tempCon.history = 0 OrElse _NoHistory Then
                        'keine speicherung in der History!
                        Select Case _wertTyp
                            Case 1 'INTEGER
                                ' With history off, only the last value is queued, and only when
                                ' the date is not older than the previous update; out-of-order
                                ' values queue nothing.
                                If lastvalueUpdateOld > _Datum Then

                                    Exit Select

                                End If
                                AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = _WertInt, .sName = tempCon.sName, .myType = DBStackStructType.doLastValue, .ID = tempCon.ID, .DKType = tempCon.valuetyp})

                            Case 2 'BOOLEAN
                                If lastvalueUpdateOld > _Datum Then Exit Select

                                AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = _WertBool, .sName = tempCon.sName, .myType = DBStackStructType.doLastValue, .ID = tempCon.ID, .DKType = tempCon.valuetyp})

                            Case 3 'NUMMERIC
                                If lastvalueUpdateOld > _Datum Then Exit Select
                                AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = _WertNumeric, .sName = tempCon.sName, .myType = DBStackStructType.doLastValue, .ID = tempCon.ID, .DKType = tempCon.valuetyp})

                            Case 4 'TEXT (single line)
                                If lastvalueUpdateOld > _Datum Then Exit Select

                                AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = _WertText, .sName = tempCon.sName, .myType = DBStackStructType.doLastValue, .ID = tempCon.ID, .DKType = tempCon.valuetyp})

                            Case 5 'TEXT (multiline)
                                If lastvalueUpdateOld > _Datum Then Exit Select

                                AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = _WertText, .sName = tempCon.sName, .myType = DBStackStructType.doLastValue, .ID = tempCon.ID, .DKType = tempCon.valuetyp})


                        End Select
                    Else

                        Try
                            Dim mustWriteHistory As Boolean = True
                            ' With onlyOnChange = 1, an unchanged value is not written to history
                            ' and falls through to the doLastValue queueing below.
                            If tempCon.onlyOnChange = 1 Then
                                Select Case _wertTyp
                                    Case 1 'INTEGER
                                        If lastvalueIntOld <> _WertInt Then Exit Select
                                        mustWriteHistory = False
                                    Case 2 'BOOLEAN
                                        If lastvalueBoolOld <> _WertBool Then Exit Select
                                        mustWriteHistory = False

                                    Case 3 'NUMMERIC
                                        If lastvalueNumericOld <> _WertNumeric Then Exit Select
                                        mustWriteHistory = False
                                    Case 4 'TEXT (single line)
                                        If lastvaluetext <> _WertText Then Exit Select
                                        mustWriteHistory = False
                                    Case 5 'TEXT (multiline)
                                        ' For multiline text the comparison works directly from
                                        ' equality; the effect is the same as the cases above.
                                        If lastvaluetext = _WertText Then mustWriteHistory = False

                                End Select

                            End If


                            If mustWriteHistory Then
                                'hier nun auch Zeit / Datum prüfung!

                                addToChangeList(tempCon.sName)

                                ' The typed value is boxed for the stack entry. The queue type
                                ' then follows Revisionssicher and the date: pwritewerte for a
                                ' date not older than the previous update, pwritewerteWOL for an
                                ' older one, and revisionsave whenever Revisionssicher is
                                ' non-zero, whatever the date.
                                Dim formatedWert As Object
                                Select Case _wertTyp
                                    Case 1 'INTEGER
                                        formatedWert = _WertInt
                                    Case 2 'BOOLEAN
                                        formatedWert = _WertBool
                                    Case 3 'NUMMERIC
                                        formatedWert = _WertNumeric
                                    Case 4 'TEXT (single line)
                                        formatedWert = _WertText
                                    Case 5 'TEXT (multiline)
                                        formatedWert = _WertText
                                    Case Else
                                        lastvalueUpdateOld = DateTime.MinValue
                                        ' An unknown type code returns -1 here; leaving the
                                        ' SyncLock block through Return still releases the lock.
                                        Return -1
                                End Select

                                'Prüfen ob revisionary Date <= als das aktuelle Datum!
                                'Wenn Date <= lastvalueupdate Date (gleich!) either eine Mischung aus live und offline daten oder Revisionssicher!
                                If tempCon.Revisionssicher = 0 Then
                                    'This is no revision categorized DK, still we might have crosspoint updates!
                                    If lastvalueUpdateOld <= _Datum Then
                                        'we are at live data!
                                        AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = formatedWert, .sName = tempCon.sName, .myType = DBStackStructType.pwritewerte, .DKType = tempCon.valuetyp, .ID = tempCon.ID})
                                    Else
                                        'Change value without touching lastvalue
                                        AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = formatedWert, .sName = tempCon.sName, .myType = DBStackStructType.pwritewerteWOL, .DKType = tempCon.valuetyp, .ID = tempCon.ID})
                                    End If
                                Else
                                    'Schreiben ohne Löschen und schreiben der LastValues
                                    AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = formatedWert, .sName = tempCon.sName, .myType = DBStackStructType.revisionsave, .DKType = tempCon.valuetyp, .ID = tempCon.ID})
                                End If

                                lastvalueUpdateOld = DateTime.MinValue

                            Else
                                ' Unchanged values under onlyOnChange queue doLastValue without
                                ' the older-date check used in the history-off branch.
                                Select Case _wertTyp
                                    Case 1 'INTEGER
                                        AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = _WertInt, .sName = tempCon.sName, .myType = DBStackStructType.doLastValue, .DKType = tempCon.valuetyp, .ID = tempCon.ID})
                                    Case 2 'BOOLEAN
                                        AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = _WertBool, .sName = tempCon.sName, .myType = DBStackStructType.doLastValue, .DKType = tempCon.valuetyp, .ID = tempCon.ID})
                                    Case 3 'NUMMERIC
                                        AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = _WertNumeric, .sName = tempCon.sName, .myType = DBStackStructType.doLastValue, .DKType = tempCon.valuetyp, .ID = tempCon.ID})
                                    Case 4 'TEXT (single line)
                                        AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = _WertText, .sName = tempCon.sName, .myType = DBStackStructType.doLastValue, .DKType = tempCon.valuetyp, .ID = tempCon.ID})
                                    Case 5 'TEXT (multiline)

                                        AddToDBStack(New DBStackStructNew() With {.Datum = _Datum, .Wert = _WertText, .sName = tempCon.sName, .myType = DBStackStructType.doLastValue, .DKType = tempCon.valuetyp, .ID = tempCon.ID})

                                End Select
                            End If
                        Catch ex As Exception
                            LogError(ex, True)
                        End Try
                    End If

                    ' Uebertragung is set on every path of the database branch that reaches this
                    ' point, including values that were out of order.
                    tempCon.Uebertragung = 1
                    ' The change notification is raised once, after all fields are set, by a
                    ' second write through the property with True as its first argument. It is
                    ' skipped when the caller passed dontTriggerNotify or when the date was older.
                    If Not dontTriggerNotify Then
                        Select Case _wertTyp
                            Case 1 'INTEGER
                                tempCon.lastvalueint(True, Nothing) = 0
                            Case 2 'BOOLEAN
                                tempCon.lastvaluebool(True, Nothing) = 0
                            Case 3 'NUMMERIC
                                tempCon.lastvaluenumeric(True, Nothing) = 0
                            Case 4 'TEXT (single line)
                                tempCon.lastvaluetext(True, Nothing) = Nothing
                            Case 5 'TEXT (multiline)
                                tempCon.lastvaluetext(True, Nothing) = Nothing
                        End Select
                    End If

                    lastvaluetext = Nothing
                    lastvalueUpdateOld = DateTime.MinValue
                End If


                '21.11.2012 Lock ended here!
            End SyncLock

        Catch ex As Exception
            LogError(ex, True)
            ' Any exception inside the lock is logged and reported as -1; the lock is released as
            ' the block is left.
            Return -1
        End Try

        ' Filtered, in-memory-only and queued values all return 0, so callers cannot tell a
        ' dropped value from a recorded one by the return code.
        Return 0
    End Function

#End Region

End Class
