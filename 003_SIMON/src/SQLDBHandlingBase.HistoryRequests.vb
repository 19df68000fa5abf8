' Serves history requests from websocket clients or the router, and also writes values by variable
' name, builds chart text, reports changed variables for polling, maps database rows onto
' clsDataKonfig and counts DB stack entries. A history request is parsed on the calling thread,
' and an answer object is prepared that echoes the request keys. A BackgroundWorker then loads,
' serializes and compresses the values, and its completion handler sends the result. The DB stack
' count is shared state and is changed only under CountOfDBStackLockObj, and AddToDBStack
' increments it for each item it accepts.
Imports SIMON.DBStruct
Imports System.Collections.Concurrent
Imports WebSockets
Imports WebSockets.Server
Imports PelnoVia
Imports PelnoVia.clsDataKonfig
Imports System.ComponentModel
Imports SIMON.DBStruct.clsAdressedValuesQueueStruct
Imports PelnoVia.clsDBValues
Imports SIMON.clsWithIDAndString
Imports SIMON.clsWithIDAndValueList
Imports FirebirdSql.Data.FirebirdClient
Imports SIMON.clsWithID
Imports SIMON.prjSIMON
Imports SiMon_Logging
Imports System.Xml.Serialization
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices
Imports SIMON.clsUpsampleElement
Imports WebSockets.Common
Imports Newtonsoft.Json
Imports SIMON.clsFirebirdSQLError
Imports System.Threading.Thread
Imports Simon_MobileAppWebsocketVBHandler

Partial Public MustInherit Class SQLDBHandlingBase

    ''' <summary>
    ''' Writes a value only when _refTDataConfig is a key in _newDataConfigCache, and the cached
    ''' clsDataKonfig does the rest. It returns 0 both after a write and when the key is absent or
    ''' the cache is Nothing, so the caller cannot tell those cases apart; only an exception gives
    ''' -1.
    ''' </summary>
    Public Function schreibeDataWert2DB(ByVal _refTDataConfig As String,
                                        ByVal _wertTyp As Integer,
                                        ByVal _Datum As DateTime,
                                        Optional ByVal _WertInt As Integer = 0,
                                        Optional ByVal _WertBool As Integer = 0,
                                        Optional ByVal _WertNumeric As Double = 0,
                                        Optional ByVal _WertText As String = "",
                                        Optional ByVal isUDPReceive As Boolean = False,
                                        Optional ByVal dontTriggerNotify As Boolean = False) As Integer

        Dim myDataKonfig As New clsDataKonfig
        Try
            ' TryGetValue replaces the freshly created instance with the cached one, so the write
            ' acts on the shared cache entry and not on a copy.
            If Not IsNothing(_newDataConfigCache) AndAlso _newDataConfigCache.TryGetValue(_refTDataConfig, myDataKonfig) Then
                schreibeDataWert2DB_byDataKonfig(myDataKonfig, _wertTyp, _Datum, _WertInt, _WertBool, _WertNumeric, _WertText, isUDPReceive, dontTriggerNotify)
                myDataKonfig = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        End Try

        Return 0
    End Function


    ''' <summary>
    ''' Returns before any reply is sent; the reply goes out later from
    ''' RequestHistoryValuesWorker_RunWorkerCompleted on the worker's completion.
    ''' </summary>
    Private Sub RequestHistoryValues_Comp_Async(messageArgs As WebsocketMessageArgs)
        Try
            LogInfo("Bearbeite Request: RequestHistoryValues_Comp_Async", True, False)

            ' A router request answers through routerClient, so only a direct request needs its
            ' own socket to reply on.
            If Not (messageArgs.WasRouter) AndAlso messageArgs.MySocket Is Nothing Then
                LogInfo("Beim Aufruf von ""RequestHistoryValues_Comp_Async"" wurde kein Antwort-Objekt uebergeben", True, False)
                Return
            End If

            ' Newtonsoft's GetValue returns Nothing for a missing key, so a request without
            ' "value" throws here, is logged by the outer handler and gets no answer.
            Dim value = messageArgs.MyData.GetValue("value").ToString

            ' Empty segments are kept, so each field stays in its position. In "Tank||<to>"
            ' fromDate stays MinValue and the to-date is read as toDate.
            Dim myDatas As String() = value.Split(New String() {"|"}, StringSplitOptions.None)

            Dim sName = ""
            Dim fromDate As DateTime = DateTime.MinValue
            Dim toDate As DateTime = DateTime.MaxValue

            ' A missing or empty part keeps its default (MinValue, MaxValue or ""). A part that
            ' does not parse is logged and ends the request, so no history is loaded.
            Try
                If myDatas.Count > 0 Then sName = myDatas(0)
                If myDatas.Count > 1 AndAlso myDatas(1) <> "" Then fromDate = DateTime.Parse(myDatas(1))
                If myDatas.Count > 2 AndAlso myDatas(2) <> "" Then toDate = DateTime.Parse(myDatas(2))
            Catch ex As Exception
                LogError(ex, True, False)
                Return
            End Try

            ' The name is the first split part, or "" for an empty value, and it is resolved
            ' before the worker starts; the worker then uses DK.ID.
            Dim DK = LoadDataKonfigBySName(sName)

            ' The answer echoes c_id, clientID, m and the raw value, so the client can match the
            ' later reply to its request.
            Dim myAnswer As New JObject
            Dim pMSG = messageArgs.MyData.GetValue("c_id")
            Dim pM = messageArgs.MyData.GetValue("m")
            Dim pClientID = messageArgs.MyData.GetValue("clientID")

            If pMSG IsNot Nothing Then
                myAnswer.Add("c_id", pMSG.ToString)
            End If

            If pClientID IsNot Nothing Then
                myAnswer.Add("clientID", pClientID)
            End If

            ' geben wir auch mit zurück - vorerst zu Testzwecken
            myAnswer.Add("m", pM)
            myAnswer.Add("value", value)

            ' A new worker and handler pair is created for each request, so several history
            ' requests can run at the same time without sharing state.
            Dim RequestValuesAsyncWorker As New BackgroundWorker
            AddHandler RequestValuesAsyncWorker.DoWork, AddressOf RequestHistoryValuesWorker_DoWork
            AddHandler RequestValuesAsyncWorker.RunWorkerCompleted, AddressOf RequestHistoryValuesWorker_RunWorkerCompleted

            Dim myArgs As HistoryValueRequestArgs
            ' The reply target is fixed now and carried in the args, because the completion
            ' handler no longer has messageArgs.
            If messageArgs.WasRouter Then
                myArgs = New HistoryValueRequestArgs(DK, fromDate, toDate, myAnswer, routerClient)
            Else
                myArgs = New HistoryValueRequestArgs(DK, fromDate, toDate, myAnswer, messageArgs.MySocket)
            End If

            ' DoWork runs on a thread-pool thread and gets myArgs as e.Argument.
            RequestValuesAsyncWorker.RunWorkerAsync(myArgs)

            ' Hier setzen wir die Bearbeitung auf failed. Wir antworten erst nach Abarbeiten des Backgroundworkers
            messageArgs.MyAnswer = Nothing

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the request args into the result, loading the DK's values between VonDatum and
    ''' BisDatum, serializing the list and compressing the text into args.Values. The same args
    ''' object comes back as e.Result.
    ''' </summary>
    Private Sub RequestHistoryValuesWorker_DoWork(obj As Object, e As DoWorkEventArgs)
        Try
            If (e Is Nothing OrElse e.Argument Is Nothing) Then
                LogInfo("RequestHistoryValuesWorker wurden keine Argumente uebergeben", True, False)
                Throw New Exception("RequestHistoryValuesWorker wurden keine Argumente uebergeben")
            End If

            ' TryCast gives Nothing for an argument of another type, and the next use of args then
            ' throws.
            Dim args = TryCast(e.Argument, HistoryValueRequestArgs)

            ' erst mal alle Daten laden
            Dim work As List(Of clsValueDate) = LoadAllWerteByDataKonfigAndREALTime(args.DK.ID, args.VonDatum, args.BisDatum)

            ' Dann serialisieren
            Dim ret = Serialize(work)

            ' Dann kompremieren
            args.Values = CompressString(ret)

            e.Result = args
        Catch ex As Exception
            LogError(ex, True, False)
            ' Rethrowing hands the exception to BackgroundWorker, which passes it to
            ' RunWorkerCompleted as e.Error instead of a result.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sends the compressed values, or logs and sends nothing, so after an error or a cancel the
    ''' client receives no reply at all.
    ''' </summary>
    Private Sub RequestHistoryValuesWorker_RunWorkerCompleted(obj As Object, e As RunWorkerCompletedEventArgs)
        Try
            ' Error is checked first because reading e.Result when e.Error is set rethrows that
            ' error.
            If Not (e.Error Is Nothing) Then
                LogError(New Exception("Es gab Probleme beim Abarbeiten von RequestHistoryValues:"), True, False)
                LogError(e.Error, True, False)
            Else
                ' A cancelled worker has no Result either (reading it would throw), so nothing is
                ' sent.
                If Not (e.Cancelled) Then
                    If (e Is Nothing OrElse e.Result Is Nothing) Then
                        LogInfo("RequestHistoryValuesWorker hat keine Antwort geliefert", True, False)
                        Throw New Exception("RequestHistoryValuesWorker hat keine Antwort geliefert")
                    End If

                    Dim args = TryCast(e.Result, HistoryValueRequestArgs)
                    Dim val = args.Values

                    ' zu versendeten Inhalt basteln und senden
                    Dim myResult = args.AnswerPacket
                    ' "d" carries the compressed history next to the echoed request keys in the
                    ' answer packet.
                    myResult.Add("d", val)

                    ' Router requests go back through SendMessageToRouter; others go to the socket
                    ' stored in AnswerReceiverObject as a SimonWebSocketService.
                    If args.WasRouter Then
                        SendMessageToRouter(myResult.ToString, False, False)
                    Else
                        Call TryCast(args.AnswerReceiverObject, SimonWebSocketService).SendText(myResult.ToString)
                    End If

                End If
                Return
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Builds one text block per variable, "[sName|value;date|value;date...]", concatenated for all
    ''' resolved names. For example "A||B", with A a numeric variable holding two values, gives
    ''' "[A|1,5;date|2;date]" followed by B's block.
    ''' </summary>
    Function MyLoadChartDataTest(TargetDKs As String, _von As String, _bis As String) As String

        Dim allDatas As New List(Of List(Of clsValueDate))
        Dim allDKDatas As New List(Of clsDataKonfig)

        Dim _ret As String = ""

        Try
            Dim myTargetDKs As String()
            ' RemoveEmptyEntries drops empty names, so "A||B" gives just A and B.
            myTargetDKs = TargetDKs.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)

            For Each tDKName In myTargetDKs
                Dim foundDK = LoadDataKonfigBySName(tDKName)
                ' Names with no matching configuration (ID 0 or less) are skipped, and they never
                ' get a block.
                If foundDK.ID > 0 Then
                    allDKDatas.Add(foundDK)
                End If
            Next

            For Each tDK In allDKDatas
                ' The dates are parsed only here, so when no name resolves a bad date is never
                ' seen; if a date fails, the exception comes before any text is built and "" is
                ' returned.
                allDatas.Add(LoadAllWerteByDataKonfigAndREALTime(tDK.ID, DateTime.Parse(_von), DateTime.Parse(_bis)))
            Next

            For Each onealldata In allDatas
                If onealldata.Count > 0 Then

                    ' Each value list is matched back to its DK through the refID of its first
                    ' entry, so empty lists are skipped, and two names resolving to the same ID
                    ' both get the first DK's name.
                    Dim tmpDK = allDKDatas.FirstOrDefault(Function(x) x.ID = onealldata(0).refID)
                    If Not IsNothing(tmpDK) Then

                        _ret = _ret & "["
                        _ret = _ret & tmpDK.sName & ""
                        ' Only these four types write values; any other type gives just "[sName]".
                        Select Case tmpDK.valuetyp
                            Case clsDataKonfig.DataKonfigTyp._Bool
                                For Each tmpVAlue In onealldata
                                    _ret = _ret & "|" & tmpVAlue.WertBool & ";" & tmpVAlue.Datum
                                Next
                            Case clsDataKonfig.DataKonfigTyp._String
                                For Each tmpVAlue In onealldata
                                    _ret = _ret & "|" & tmpVAlue.WertText & ";" & tmpVAlue.Datum
                                Next
                            Case clsDataKonfig.DataKonfigTyp._Numeric
                                For Each tmpVAlue In onealldata
                                    _ret = _ret & "|" & tmpVAlue.WertNumeric & ";" & tmpVAlue.Datum
                                Next
                            Case clsDataKonfig.DataKonfigTyp._Integer
                                For Each tmpVAlue In onealldata
                                    _ret = _ret & "|" & tmpVAlue.WertInt & ";" & tmpVAlue.Datum
                                Next
                        End Select
                        _ret = _ret & "]"
                    End If
                End If
            Next

        Catch ex As Exception
            LogError(ex, True, False)
            ' On an error the text built so far is returned, as on success.
            Return _ret
        End Try

        Return _ret


    End Function

    ''' <summary>
    ''' With useDT, only variables whose last update is later than t1, the moment the previous
    ''' call began, are returned; the first call returns all. Each entry reads
    ''' "sName|LastValue|lastvalueupdate".
    ''' </summary>
    Function WWWReceiveDK(Optional useDT As Boolean = True) As List(Of String)
        WWWReceiveDK = New List(Of String)
        ' Static keeps the time across calls on this instance. It starts at DateTime.MinValue, so
        ' on the first call only entries whose update time equals MinValue are left out.
        Static lastCallBegan As DateTime
        Dim t1 = lastCallBegan
        ' The time is stored before loading, so an update that happens during this load is also
        ' reported by the next call; with useDT False the time still moves on.
        lastCallBegan = DateTime.Now
        Try
            Dim allDKs = LoadDataKonfig()

            If useDT Then
                For Each ldk In allDKs.Values
                    ' Strict greater-than: an update stamped exactly at the previous call's start
                    ' time is not reported again.
                    If ldk.lastvalueupdate(True, 1) > t1 Then
                        WWWReceiveDK.Add(ldk.sName & "|" & ldk.LastValue & "|" & ldk.lastvalueupdate(True, 1).ToString)
                    End If
                Next
            Else
                For Each ldk In allDKs.Values
                    WWWReceiveDK.Add(ldk.sName & "|" & ldk.LastValue & "|" & ldk.lastvalueupdate(True, 1).ToString)
                Next
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Function

    ''' <summary>
    ''' Copies one reader row onto _item. A NULL column leaves that field as it was, and any
    ''' exception (missing column, bad conversion) silently stops the mapping, leaving every later
    ''' field unchanged.
    ''' </summary>
    Friend Sub DataKonfigFromReader(ByRef _item As clsDataKonfig, ByRef _reader As System.Data.Common.DbDataReader)
        Try
            _item.ID = Convert.ToInt32(_reader("ID"))
            If Not IsDBNull(_reader("bez")) Then _item.bez = _reader("bez").ToString()
            If Not IsDBNull(_reader("sName")) Then _item.sName = _reader("sName").ToString()
            If Not IsDBNull(_reader("Dezimalen")) Then _item.Dezimalen = Convert.ToInt64(_reader("Dezimalen"))
            If Not IsDBNull(_reader("Einheit")) Then _item.Einheit = _reader("Einheit").ToString()
            ' The stored integer is cast straight to the enum, and no range check is made.
            If Not IsDBNull(_reader("valuetyp")) Then _item.valuetyp = CType(_reader("valuetyp"), clsDataKonfig.DataKonfigTyp)

            If Not IsDBNull(_reader("lastvaluebool")) Then
                _item.lastvaluebool(True, 1) = Convert.ToInt32(_reader("lastvaluebool"))
                _item.lastvaluebool(True, 1) = _item.lastvaluebool(True, 1)
            End If
            If Not IsDBNull(_reader("lastvalueint")) Then
                _item.lastvalueint(True, 1) = Convert.ToInt64(_reader("lastvalueint"))
                _item.lastvalueint(True, 1) = _item.lastvalueint(True, 1)
            End If
            If Not IsDBNull(_reader("lastvaluenumeric")) Then
                _item.lastvaluenumeric(True, 1) = Convert.ToDouble(_reader("lastvaluenumeric"))
                _item.lastvaluenumeric(True, 1) = _item.lastvaluenumeric(True, 1)
            End If
            If Not IsDBNull(_reader("lastvaluetext")) Then
                _item.lastvaluetext(True, 1) = Convert.ToString(_reader("lastvaluetext"))
                _item.lastvaluetext(True, 1) = _item.lastvaluetext(True, 1)
            End If
            If Not IsDBNull(_reader("lastvalueupdate")) Then
                _item.lastvalueupdate(True, 1) = Convert.ToDateTime(_reader("lastvalueupdate"))
                _item.lastvalueupdate(True, 1) = _item.lastvalueupdate(True, 1)
            End If

            If Not IsDBNull(_reader("timePeriod")) Then _item.timePeriod = CInt(_reader("timePeriod"))
            If Not IsDBNull(_reader("history")) Then _item.history = CInt(_reader("history"))
            If Not IsDBNull(_reader("MaxHistoryCount")) Then _item.MaxHistoryCount = CInt(_reader("MaxHistoryCount"))

            If Not IsDBNull(_reader("FilterOUT")) Then _item.FilterOUT = CInt(_reader("FilterOUT"))
            If Not IsDBNull(_reader("onlyOnChange")) Then _item.onlyOnChange = CInt(_reader("onlyOnChange"))
            If Not IsDBNull(_reader("time2change")) Then _item.time2change = CInt(_reader("time2change"))
            If Not IsDBNull(_reader("onlyOnChangeLevel")) Then _item.onlyOnChangeLevel = Convert.ToDouble(_reader("onlyOnChangeLevel"))

            If Not IsDBNull(_reader("maxValue")) Then _item.maxValue = Convert.ToDouble(_reader("maxValue"))
            If Not IsDBNull(_reader("minValue")) Then _item.minValue = Convert.ToDouble(_reader("minValue"))

            If Not IsDBNull(_reader("valueChangeRange")) Then _item.valueChangeRange = Convert.ToDouble(_reader("valueChangeRange"))
            If Not IsDBNull(_reader("valueChangeTimeRange")) Then _item.valueChangeTimeRange = Convert.ToDouble(_reader("valueChangeTimeRange"))

            If Not IsDBNull(_reader("IgnoreValues")) Then _item.IgnoreValuesString = Convert.ToString(_reader("IgnoreValues"))

            If Not IsDBNull(_reader("RouterTargetNetwork")) Then _item.TargetNetworksString = Convert.ToString(_reader("RouterTargetNetwork"))
            If Not IsDBNull(_reader("Revisionssicher")) Then _item.Revisionssicher = Convert.ToInt32(_reader("Revisionssicher"))
            If Not IsDBNull(_reader("TimeperiodHistory")) Then _item.TimeperiodHistory = Convert.ToInt32(_reader("TimeperiodHistory"))

            If Not IsDBNull(_reader("FallBackWert")) Then _item.FallBackWert = Convert.ToDouble(_reader("FallBackWert"))
            If Not IsDBNull(_reader("FallBackZeit")) Then _item.FallBackZeit = Convert.ToInt64(_reader("FallBackZeit"))
            If Not IsDBNull(_reader("InitWert")) Then _item.InitWert = Convert.ToDouble(_reader("InitWert"))
            If Not IsDBNull(_reader("InitWertVerwenden")) Then
                _item.InitWertVerwenden = Convert.ToBoolean(_reader("InitWertVerwenden"))
                ' With InitWertVerwenden set, InitWert overwrites the last values just read from
                ' the database, and each value is converted to the variable's type.
                If _item.InitWertVerwenden Then
                    ' sofort Daten setzen
                    Try
                        Select Case _item.valuetyp
                            Case clsDataKonfig.DataKonfigTyp._Bool
                                ' Convert.ToInt32 of a Double rounds to even, so an InitWert of
                                ' 2.5 gives 2 and 3.5 gives 4.
                                _item.lastvaluebool(True, 1) = Convert.ToInt32(_item.InitWert)
                            Case clsDataKonfig.DataKonfigTyp._Integer
                                _item.lastvalueint(True, 1) = Convert.ToInt32(_item.InitWert)
                            Case clsDataKonfig.DataKonfigTyp._Numeric
                                _item.lastvaluenumeric(True, 1) = _item.InitWert
                            Case clsDataKonfig.DataKonfigTyp._String
                                _item.lastvaluetext(True, 1) = _item.InitWert.ToString
                            Case clsDataKonfig.DataKonfigTyp._XAML
                                _item.lastvaluetext(True, 1) = _item.InitWert.ToString
                        End Select
                    Catch ex As Exception

                    End Try
                End If
            End If

            If Not IsDBNull(_reader("ViewerVariable")) Then _item.ViewerVariable = Convert.ToBoolean(_reader("ViewerVariable"))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads and writes of _CountOfDBStack lock CountOfDBStackLockObj, so other threads always see
    ''' a whole Long value.
    ''' </summary>
    Public Property CountOfDBStack() As Long
        Get
            SyncLock CountOfDBStackLockObj
                CountOfDBStack = _CountOfDBStack
            End SyncLock
        End Get
        Set(ByVal value As Long)
            SyncLock CountOfDBStackLockObj
                _CountOfDBStack = value
            End SyncLock
        End Set
    End Property

    Public Sub DBStackSubstractOneOfCount()
        Try
            SyncLock CountOfDBStackLockObj
                ' The outer lock makes read, subtract and write one step. SyncLock can be
                ' re-entered on the same thread, so the nested lock in the property does not
                ' deadlock.
                CountOfDBStack -= 1
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    Public Sub DBStackAddOneToCount()
        Try
            SyncLock CountOfDBStackLockObj
                CountOfDBStack += 1
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns False and drops the item when the collection already holds MaxDBStackCount entries.
    ''' The shared counter is incremented only on the accepted path.
    ''' </summary>
    Public Function AddToDBStack(ByVal MyItem As DBStackStructNew) As Boolean
        AddToDBStack = False
        Try
            ' The limit uses the collection's own Count and not CountOfDBStack, so the counter
            ' does not affect whether an item is accepted.
            If _myDBStackNewAsBlockingCollection.Count < MaxDBStackCount Then
                _myDBStackNewAsBlockingCollection.TryAdd(MyItem)
                AddToDBStack = True

                DBStackAddOneToCount()
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Function


    ''' <summary>
    ''' DKChangedList is used as a set of changed names, with the name as both key and value. TryAdd
    ''' leaves an existing key alone, so each name appears at most once.
    ''' </summary>
    Private Sub addToChangeList(ByVal mySName As String)
        Try
            If Not DKChangedList.ContainsKey(mySName) Then
                DKChangedList.TryAdd(mySName, mySName)
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub


End Class
