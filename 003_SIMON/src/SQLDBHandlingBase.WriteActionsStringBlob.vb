' Provides write steps for string and blob values held by a data configuration object,
' history-connection wrappers around the shared database helpers, and helpers that raise host and
' export events. Each write step takes the configuration and an input object by reference and
' returns a Boolean: False when a filter rejects the value or when an exception was logged. Steps
' pass state to one another only through the input's flags: the cache step sets DontTrigger, which
' the trigger step reads, and the only-on-change check clears NormalWriteRoutine, which the
' matching DB stack step reads. schreibeDataWert2DB finds a configuration by ID in the cache and
' hands the write on to schreibeDataWert2DB_byDataKonfig.
Imports System.Data.Common
Imports PelnoVia
Imports PelnoVia.PortingFromFramework
Imports WebSockets.Server

Partial Public MustInherit Class SQLDBHandlingBase

#Region "Base"

    ''' <summary>
    ''' Runs the shared table delete against the history connection. Any exception is logged and
    ''' swallowed, so the caller cannot tell whether the delete happened.
    ''' </summary>
    Public Sub DeleteAllFromTableHistory(ByVal tablename As String)
        Try
            DeleteAllFromTable(tablename, DBConnectionType.HistoryConnection)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' On failure the exception is logged and Nothing is returned instead of a reader, so callers
    ''' must check for Nothing before reading.
    ''' </summary>
    Public Function DoExecuteReaderHistory(ByVal _statement As String, ByRef commandobj As DbCommand) As DbDataReader
        Try
            Return DoExecuteReader(_statement, commandobj, DBConnectionType.HistoryConnection)
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 after a logged exception, which looks the same as a statement that affected no
    ''' rows.
    ''' </summary>
    Public Function DoExecuteNonQueryHistory(ByVal _statement As String) As Integer
        Try
            Return DoExecuteNonQuery(_statement, DBConnectionType.HistoryConnection, Nothing)
        Catch ex As Exception
            LogError(ex, True, False)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same as the string overload but runs a prepared command object; a failure also comes back as
    ''' 0.
    ''' </summary>
    Public Function DoExecuteNonQueryHistory(ByRef commandobj As DbCommand) As Integer
        Try
            Return DoExecuteNonQuery(commandobj, DBConnectionType.HistoryConnection)
        Catch ex As Exception
            LogError(ex, True, False)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' A failure returns -1, unlike the non-query wrappers, which return 0, so -1 is the value to
    ''' test for an error here.
    ''' </summary>
    Public Function DoExecuteScalarHistory(ByVal _statement As String) As Integer
        Try
            Return DoExecuteScalar(_statement, DBConnectionType.HistoryConnection, Nothing)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Command-object form of the scalar wrapper, with the same -1 result after a logged exception.
    ''' </summary>
    Public Function DoExecuteScalarHistory(ByRef commandobj As DbCommand) As Integer
        Try
            Return DoExecuteScalar(commandobj, DBConnectionType.HistoryConnection)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return -1
    End Function

#End Region

#Region "CheckConnectivity"

#End Region

    ''' <summary>
    ''' Coalescing with EventArgs.Empty means handlers never receive Nothing as their event
    ''' arguments, even when the caller passes none.
    ''' </summary>
    Protected Overridable Sub RequestRestartHost(Optional e As EventArgs = Nothing)
        RaiseEvent RestartHostRequested(Me, If(e, EventArgs.Empty))
    End Sub

    Protected Overridable Sub RequestReloadHost(Optional e As EventArgs = Nothing)
        RaiseEvent ReloadHostRequested(Me, If(e, EventArgs.Empty))
    End Sub

    ''' <summary>
    ''' Forwards the export request together with the socket to answer on and the callback ID, so a
    ''' handler can send its result back to the caller that asked.
    ''' </summary>
    Protected Overridable Sub RequestExport(ByVal e As clsExport, ByRef AnswerSocket As SimonWebSocketService, ByVal CallbackID As String)
        RaiseEvent ExportRequested(e, AnswerSocket, CallbackID)
    End Sub

    Protected Overridable Sub RequestExportByName(ByVal e As String, ByRef AnswerSocket As SimonWebSocketService, ByVal CallbackID As String)
        RaiseEvent ExportByNameRequested(e, AnswerSocket, CallbackID)
    End Sub

#Region "DB Change Routines"

#Region "String Write"

#Region "WriteAction_String_CreateInstance"


#End Region

#Region "WriteAction_String_TestIfNeeded"


#End Region

#Region "WriteAction_String_SetInCacheWithoutTrigger"
    ''' <summary>
    ''' Updates the cached value only when the input is at least as new as the last update; equal
    ''' timestamps count as newer, so of two values with the same time the one processed last wins.
    ''' An older input leaves the cache alone and sets DontTrigger, so the later trigger step skips
    ''' the change notice.
    ''' </summary>
    Public Function WriteAction_String_SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Caching
            If myDK.lastvalueupdate <= Input.InputDate Then
                myDK.lastvaluetext = Input.InputValueString
                myDK.lastvalueupdate = Input.InputDate
            Else
                Input.DontTrigger = True
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_String_TriggerIfNeeded"
    ''' <summary>
    ''' Always marks the config as transmitted. The change notice for lastvaluetext (the value
    ''' itself stays) is raised unless the cache step refused the input as older.
    ''' </summary>
    Public Function WriteAction_String_TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        'UDP Update or same date and a later value should already transmitted.
        Try
            myDK.Uebertragung = 1
            If Input.DontTrigger = False Then
                myDK.lastvaluetext(True, Nothing) = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_String_CheckForOnlyOnChange"
    ''' <summary>
    ''' Must run before the cache step: once the cache holds the input, lastvaluetext equals
    ''' InputValueString and NormalWriteRoutine would always be cleared. The comparison is on the
    ''' strings, so "1.0" and "1" count as a change.
    ''' </summary>
    Public Function WriteAction_String_CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Anlage 31.08.2020 nur bei Änderung
            If myDK.lastvaluetext = Input.InputValueString Then
                Input.NormalWriteRoutine = False
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_String_OnlyOnChangeDBStackAdd"
    ''' <summary>
    ''' With NormalWriteRoutine cleared by the only-on-change check, only a doLastValue entry is
    ''' queued and the name is not added to the change list. Otherwise the name is listed; when
    ''' Revisionssicher is 0 the entry is pwritewerte if the input is not older than lastvalueupdate
    ''' and pwritewerteWOL if it is; any other Revisionssicher value queues revisionsave whatever
    ''' the timing.
    ''' </summary>
    Public Function WriteAction_String_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If Input.NormalWriteRoutine Then
                addToChangeList(myDK.sName)
                If myDK.Revisionssicher = 0 Then
                    ' If the cache step has already run, an accepted input has the same time as
                    ' lastvalueupdate and lands here, while an older one still reaches the WOL
                    ' branch.
                    If myDK.lastvalueupdate <= Input.InputDate Then
                        AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.pwritewerte, .DKType = myDK.valuetyp, .ID = myDK.ID})
                    Else
                        AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.pwritewerteWOL, .DKType = myDK.valuetyp, .ID = myDK.ID})
                    End If
                Else
                    AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.revisionsave, .DKType = myDK.valuetyp, .ID = myDK.ID})
                End If
            Else
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.doLastValue, .DKType = myDK.valuetyp, .ID = myDK.ID})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_String_NormalDBStackAdd"
    ''' <summary>
    ''' The same timestamp choice as the only-on-change path, but without the NormalWriteRoutine
    ''' gate or the Revisionssicher check, so every call lists the name and queues one entry.
    ''' </summary>
    Public Function WriteAction_String_NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If myDK.lastvalueupdate <= Input.InputDate Then
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.pwritewerte, .DKType = myDK.valuetyp, .ID = myDK.ID})
            Else
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.pwritewerteWOL, .DKType = myDK.valuetyp, .ID = myDK.ID})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_String_NormalDBStackAddRevisionssicher"
    ''' <summary>
    ''' Queues a revisionsave entry on each call, with no check of timestamps or of whether the
    ''' value changed.
    ''' </summary>
    Public Function WriteAction_String_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.revisionsave, .DKType = myDK.valuetyp, .ID = myDK.ID})
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#End Region

#Region "Blob Write"

#Region "WriteAction_Blob_CreateInstance"


#End Region

#Region "WriteAction_Blob_IgnoreValues"
    ''' <summary>
    ''' Rejects the input when it matches any entry in m_IgnoreValuesList exactly, case included; an
    ''' empty list lets every value through.
    ''' </summary>
    Public Function WriteAction_Blob_IgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            For Each item In myDK.m_IgnoreValuesList
                If Input.InputValueString = item Then Return False
            Next

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_Blob_MinMaxValues"
    ''' <summary>
    ''' Both bounds are inclusive: with minValue 0 and maxValue 100, an input of "100" passes and
    ''' "150" returns False. CDbl parses with the current culture, and text that does not parse
    ''' throws, which is logged and also returns False.
    ''' </summary>
    Public Function WriteAction_Blob_MinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Min und Max.Wert prüfen
            If CDbl(Input.InputValueString) > myDK.maxValue OrElse CDbl(Input.InputValueString) < myDK.minValue Then
                Return False
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "WriteAction_Blob_PushToWebsocket"
    ''' <summary>
    ''' The value and date are turned into strings here, so the date text follows the current
    ''' culture's format. A Nothing value throws on ToString and the step returns False.
    ''' </summary>
    Public Function WriteAction_Blob_PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            SendDK2WebsocketAsync(myDK.sName, Input.InputValueString.ToString, Input.InputDate.ToString, myDK, Input.IsFromUDP)
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_String_PushToWebsocket"


#End Region

#Region "WriteAction_Blob_ValueChangeRange"
    ''' <summary>
    ''' Filters small changes only within the time window after the last update. Example:
    ''' valueChangeTimeRange 60 and last update at 10:00:00; an input at 10:00:30 with last value
    ''' "20.0" and new value "20.4" gives a difference of 0.4, so with valueChangeRange 0.5 it
    ''' returns False. The same input at 10:01:30 is outside the window and passes.
    ''' </summary>
    Public Function WriteAction_Blob_ValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Prüfen auf Veränderung
            If myDK.valueChangeTimeRange > 0.0 Then
                ' A window of 0 or less skips the whole check, so every value passes.
                If Input.InputDate <= myDK.lastvalueupdate.AddSeconds(myDK.valueChangeTimeRange) Then
                    Dim changedvalue As Double = -1
                    ' Both cached and incoming text must parse as numbers; if either fails, the
                    ' exception path logs it and rejects the input.
                    changedvalue = Math.Abs(CDbl(myDK.lastvaluetext) - CDbl(Input.InputValueString))
                    If changedvalue <> -1 Then
                        If changedvalue < myDK.valueChangeRange Then
                            Return False
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_Blob_CheckForIsNothing"
    ''' <summary>
    ''' Rejects only Nothing; an empty string passes this check.
    ''' </summary>
    Public Function WriteAction_Blob_CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If IsNothing(Input.InputValueString) Then
                Return False
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function


#End Region

#Region "WriteAction_Blob_TryToAddNoHistoryDKToDBStack"
    ''' <summary>
    ''' Queues a doLastValue entry only when the input is not older than the last update; an older
    ''' input is dropped without an error and the step still returns True.
    ''' </summary>
    Public Function WriteAction_Blob_TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.lastvalueupdate <= Input.InputDate Then
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.doLastValue, .ID = myDK.ID, .DKType = myDK.valuetyp})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function


#End Region

#Region "WriteAction_Blob_SetInCacheWithoutTrigger"
    ''' <summary>
    ''' Same rule as the string cache step: inputs that are newer or have an equal timestamp replace
    ''' lastvaluetext and lastvalueupdate, while older ones set DontTrigger and leave the cache
    ''' unchanged.
    ''' </summary>
    Public Function WriteAction_Blob_SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Caching
            If myDK.lastvalueupdate <= Input.InputDate Then
                myDK.lastvaluetext = Input.InputValueString
                myDK.lastvalueupdate = Input.InputDate
            Else
                Input.DontTrigger = True
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_Blob_TriggerIfNeeded"
    ''' <summary>
    ''' Sets Uebertragung to 1 for every input, stale ones included, and assigns lastvaluetext
    ''' through its two-argument form only when the cache step did not set DontTrigger.
    ''' </summary>
    Public Function WriteAction_Blob_TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        'UDP Update or same date and a later value should already transmitted.
        Try
            myDK.Uebertragung = 1
            If Input.DontTrigger = False Then
                myDK.lastvaluetext(True, Nothing) = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_Blob_CheckForOnlyOnChange"
    ''' <summary>
    ''' As in the string version, this must run before the cache step or the comparison always sees
    ''' equal text.
    ''' </summary>
    Public Function WriteAction_Blob_CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Anlage 31.08.2020 nur bei Änderung
            If myDK.lastvaluetext = Input.InputValueString Then
                Input.NormalWriteRoutine = False
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_Blob_OnlyOnChangeDBStackAdd"
    ''' <summary>
    ''' Mirrors the string variant: an unchanged value queues only doLastValue, and a changed value
    ''' lists the name and queues pwritewerte, pwritewerteWOL or revisionsave depending on
    ''' Revisionssicher and on whether the input is older than lastvalueupdate.
    ''' </summary>
    Public Function WriteAction_Blob_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If Input.NormalWriteRoutine Then
                addToChangeList(myDK.sName)
                If myDK.Revisionssicher = 0 Then
                    If myDK.lastvalueupdate <= Input.InputDate Then
                        AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.pwritewerte, .DKType = myDK.valuetyp, .ID = myDK.ID})
                    Else
                        AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.pwritewerteWOL, .DKType = myDK.valuetyp, .ID = myDK.ID})
                    End If
                Else
                    AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.revisionsave, .DKType = myDK.valuetyp, .ID = myDK.ID})
                End If
            Else
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.doLastValue, .DKType = myDK.valuetyp, .ID = myDK.ID})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_Blob_NormalDBStackAdd"
    ''' <summary>
    ''' Lists the name and queues pwritewerte for an input at or after lastvalueupdate, or
    ''' pwritewerteWOL for an older one.
    ''' </summary>
    Public Function WriteAction_Blob_NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If myDK.lastvalueupdate <= Input.InputDate Then
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.pwritewerte, .DKType = myDK.valuetyp, .ID = myDK.ID})
            Else
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.pwritewerteWOL, .DKType = myDK.valuetyp, .ID = myDK.ID})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "WriteAction_Blob_NormalDBStackAddRevisionssicher"
    ''' <summary>
    ''' Each call lists the name and queues a revisionsave entry, whatever the timing or whether the
    ''' value changed.
    ''' </summary>
    Public Function WriteAction_Blob_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.revisionsave, .DKType = myDK.valuetyp, .ID = myDK.ID})
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

#End Region

#End Region

#Region "schreibeDataWert2DB New"

#Region "schreibeDataWert2DB"

    ''' <summary>
    ''' Returns 0 both when the write was handed on and when no cached configuration has the given
    ''' ID, so 0 does not confirm that anything was written; -1 means an exception was logged.
    ''' </summary>
    Public Function schreibeDataWert2DB(ByVal _refTDataConfig As Integer, _
                                        ByVal _wertTyp As Integer, _
                                        ByVal _Datum As DateTime, _
                                        Optional ByVal _WertInt As Integer = 0, _
                                        Optional ByVal _WertBool As Integer = 0, _
                                        Optional ByVal _WertNumeric As Double = 0.0, _
                                        Optional ByVal _WertText As String = "", _
                                        Optional ByVal isUDPReceive As Boolean = False, _
                                        Optional ByVal dontTriggerNotify As Boolean = False) As Integer
        Dim myDK As New clsDataKonfig
        Try
            If (Not IsNothing(_newDataConfigCache)) Then
                ' The cache is scanned twice, once for the ID check and once to fetch the entry;
                ' if several entries share an ID, the first one in enumeration order is used.
                If _newDataConfigCache.Values.Select(Function(x) x.ID).Contains(_refTDataConfig) Then
                    '29.04.2022 NPE on cached datakonfig
                    myDK = _newDataConfigCache.Values.FirstOrDefault(Function(x) x.ID = _refTDataConfig)

                    If Not IsNothing(myDK) Then
                        ' The cached configuration object itself is handed on, so anything the
                        ' called method changes on it stays in the cache.
                        schreibeDataWert2DB_byDataKonfig(myDK, _wertTyp, _Datum, _WertInt, _WertBool, _WertNumeric, _WertText, isUDPReceive, dontTriggerNotify)
                        myDK = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        End Try
        Return 0
    End Function

#End Region

#End Region

End Class
