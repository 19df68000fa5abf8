' Each function is one step of a write pipeline for a configured data point (myDK) and one
' incoming value (Input), grouped into a numeric (Double) family, an integer family whose
' InputValueIntBool field also serves the boolean steps, and a string family. Filter steps return
' False to reject the value, and every step also returns False after logging any exception, so a
' caller cannot tell a rejection from an error. Steps pass state to one another through the ByRef
' Input flags DontTrigger and NormalWriteRoutine, and through myDK's cached last value and
' lastvalueupdate. Order matters: the range, only-on-change and stack steps compare against the
' cached value and timestamp, so they only see the previous input if they run before
' SetInCacheWithoutTrigger overwrites them. Stack steps queue a DBStackStructNew whose myType the
' step chooses: pwritewerte, pwritewerteWOL for inputs older than the cached timestamp,
' revisionsave, or doLastValue.
Imports System.Data.SqlClient
Imports SiMon.modGlobalStatic
Imports SIMON.DataprovidersConcurrent
Imports SiMon.modLogWrapperDLL
Imports PelnoVia

Partial Public MustInherit Class SQLDBHandlingBase

#Region "Module functions NUMERIC"

#Region "Normal write"

    ''' <summary>
    ''' Marks the data point in the change list, then queues the integer/boolean value. An input
    ''' dated at or after lastvalueupdate gets pwritewerte, and an older one gets pwritewerteWOL, so
    ''' late arrivals are still queued rather than dropped. Example: cached update at 10:00:05 and
    ''' input at 10:00:03 gives pwritewerteWOL.
    ''' </summary>
    Public Function WriteAction_Bool_NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If myDK.lastvalueupdate <= Input.InputDate Then
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.pwritewerte, .DKType = myDK.valuetyp, .ID = myDK.ID})
            Else
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.pwritewerteWOL, .DKType = myDK.valuetyp, .ID = myDK.ID})
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Revision-safe variant: each call adds the data point to the change list and queues the value
    ''' as revisionsave, with no timestamp comparison.
    ''' </summary>
    Public Function WriteAction_Bool_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.revisionsave, .DKType = myDK.valuetyp, .ID = myDK.ID})
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Rejects the value when it equals any ignore-list entry that parses as a Double.
    ''' Double.TryParse uses the current culture's separators, and the comparison is exact with no
    ''' tolerance. Example: list {"0", "n/a", "-999"}: "n/a" is skipped, an input of -999 returns
    ''' False and an input of 1 returns True. An empty list accepts everything.
    ''' </summary>
    Public Function WriteAction_Numeric_IgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            For Each restrictvalue As String In myDK.m_IgnoreValuesList
                Dim convertedVal As Double
                If Double.TryParse(restrictvalue, convertedVal) Then
                    If Input.InputValueNumeric = convertedVal Then
                        Return False
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Bounds are inclusive: with minValue 0 and maxValue 100, inputs 0 and 100 pass and 100.5
    ''' returns False. Out-of-range values are dropped without any log entry.
    ''' </summary>
    Public Function WriteAction_Numeric_MinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Test ob minimum/maximum überschritten wurde und wenn dann abbruch:
            If Input.InputValueNumeric > myDK.maxValue OrElse Input.InputValueNumeric < myDK.minValue Then
                'Lohnt sich ein Logeintrag? Zu viel overhead i.d. Haupttabelle
                Return False
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sends the data point name, the value and the date as text, both formatted by ToString under
    ''' the current culture, and forwards whether the input came over UDP. This step does not
    ''' filter: it returns True unless the call throws.
    ''' </summary>
    Public Function WriteAction_Numeric_PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'MobileApp: Funktion SendDK2WebsocketAsync aufrufen, um DK zu senden
            ' hier nur lesender Zugriff auf collection
            SendDK2WebsocketAsync(myDK.sName, Input.InputValueNumeric.ToString, Input.InputDate.ToString, myDK, Input.IsFromUDP)
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Rejects jumps that are too large within a time window after the last cached update. The
    ''' check applies only when valueChangeTimeRange is positive (in seconds) and the input is no
    ''' later than lastvalueupdate plus that many seconds; older inputs also fall inside the window.
    ''' Example: window 10 s, cached 20.0, valueChangeRange 10: an input of 35.0 arriving 5 s later
    ''' differs by 15 and returns False, while the same value 12 s later passes. This step must run
    ''' before the cache is updated, or the difference is taken against the input itself and is 0.
    ''' </summary>
    Public Function WriteAction_Numeric_ValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.valueChangeTimeRange > 0 Then
                If Input.InputDate <= myDK.lastvalueupdate.AddSeconds(myDK.valueChangeTimeRange) Then
                    Dim myAmount As Double = -1
                    myAmount = Math.Abs(myDK.lastvaluenumeric - Input.InputValueNumeric)
                    If myAmount <> -1 AndAlso myAmount >= myDK.valueChangeRange Then
                        'Lohnt sich ein Logeintrag? Zu viel overhead i.d. Haupttabelle
                        Return False
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns False when PortingFromFramework.IsNothing reports the numeric input as missing;
    ''' otherwise the value passes unchanged.
    ''' </summary>
    Public Function WriteAction_Numeric_CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If PortingFromFramework.IsNothing(Input.InputValueNumeric) Then
                Return False
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Queues a doLastValue entry for data points that keep no history, but only when the input is
    ''' not older than lastvalueupdate. Older inputs are skipped silently and still return True.
    ''' Unlike the normal stack steps, this one does not call addToChangeList.
    ''' </summary>
    Public Function WriteAction_Numeric_TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.lastvalueupdate <= Input.InputDate Then
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .sName = myDK.sName, .myType = DBStackStructType.doLastValue, .ID = myDK.ID, .DKType = myDK.valuetyp})
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates the cached numeric value and timestamp through the plain setters; the change notice
    ''' is left to TriggerIfNeeded. An input with an equal timestamp counts as current. An older
    ''' input leaves the cache as it is and sets DontTrigger instead.
    ''' </summary>
    Public Function WriteAction_Numeric_SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.lastvalueupdate <= Input.InputDate Then
                myDK.lastvaluenumeric = Input.InputValueNumeric
                myDK.lastvalueupdate = Input.InputDate
            Else
                Input.DontTrigger = True
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads DontTrigger, so it must follow SetInCacheWithoutTrigger on the same Input. This file
    ''' only ever sets that flag to True, so the notice fires whenever the flag is still False.
    ''' </summary>
    Public Function WriteAction_Numeric_TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' Uebertragung is set for every input. The change notice (the value itself stays) is
            ' raised only when SetInCacheWithoutTrigger did not flag the input as older.
            myDK.Uebertragung = 1
            If Input.DontTrigger = False Then
                myDK.lastvaluenumeric(True, Nothing) = Nothing
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compares with exact Double equality, so a cached 20.0 and an input of 20.0000001 count as
    ''' changed. Must run before SetInCacheWithoutTrigger, because afterwards the cache already
    ''' holds the input and every value would look unchanged. It only ever clears
    ''' NormalWriteRoutine, which OnlyOnChangeDBStackAdd then reads.
    ''' </summary>
    Public Function WriteAction_Numeric_CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.lastvaluenumeric = Input.InputValueNumeric Then
                Input.NormalWriteRoutine = False
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chooses the stack entry from the flag set by CheckForOnlyOnChange. A changed value goes to
    ''' the change list and is queued as revisionsave when Revisionssicher is non-zero. Otherwise it
    ''' is queued as pwritewerte, or as pwritewerteWOL when the input is older than lastvalueupdate.
    ''' An unchanged value is queued as doLastValue whatever its timestamp, and gets no change-list
    ''' entry. Example: cached 5 at 10:00:00, Revisionssicher 0, input 6 at 09:59:58 gives
    ''' pwritewerteWOL.
    ''' </summary>
    Public Function WriteAction_Numeric_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If Input.NormalWriteRoutine = True Then
                'Normaler Zweig: onlyonchange
                addToChangeList(myDK.sName)
                If myDK.Revisionssicher = 0 Then
                    If myDK.lastvalueupdate <= Input.InputDate Then
                        AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .sName = myDK.sName, .myType = DBStackStructType.pwritewerte, .DKType = myDK.valuetyp, .ID = myDK.ID})
                    Else
                        AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .sName = myDK.sName, .myType = DBStackStructType.pwritewerteWOL, .DKType = myDK.valuetyp, .ID = myDK.ID})
                    End If
                Else
                    AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .sName = myDK.sName, .myType = DBStackStructType.revisionsave, .DKType = myDK.valuetyp, .ID = myDK.ID})
                End If
            Else
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .sName = myDK.sName, .myType = DBStackStructType.doLastValue, .DKType = myDK.valuetyp, .ID = myDK.ID})
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each call adds the data point to the change list, including for older inputs; the timestamp
    ''' only decides which myType is queued.
    ''' </summary>
    Public Function WriteAction_Numeric_NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Normaler Zweig: onlyonchange
            'Wenn die Änderung schon innerhalb des letzten Stacks war dann pwritewerteWOL (=ohne onlyonchange) 
            '   sonst pwritewerte (= mit onlyonchange)
            addToChangeList(myDK.sName)
            If myDK.lastvalueupdate <= Input.InputDate Then
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .sName = myDK.sName, .myType = DBStackStructType.pwritewerte, .DKType = myDK.valuetyp, .ID = myDK.ID})
            Else
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .sName = myDK.sName, .myType = DBStackStructType.pwritewerteWOL, .DKType = myDK.valuetyp, .ID = myDK.ID})
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Queues each numeric input as revisionsave after adding it to the change list, with no age or
    ''' change check.
    ''' </summary>
    Public Function WriteAction_Numeric_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .sName = myDK.sName, .myType = DBStackStructType.revisionsave, .DKType = myDK.valuetyp, .ID = myDK.ID})
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

#End Region
#End Region 'Module functions END NUMERIC

#Region "Module functions INTEGER"

#Region "Normal write"

    ''' <summary>
    ''' Integer counterpart of the numeric ignore check. Entries are parsed with Integer.TryParse,
    ''' so "1.5" or "abc" never match, and an input of 3 is rejected only by an entry that parses to
    ''' 3, such as "3".
    ''' </summary>
    Public Function WriteAction_Integer_IgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            For Each restrictvalue As String In myDK.m_IgnoreValuesList
                Dim intrestrict As Integer
                ' Entries that do not parse as a whole number are skipped.
                If Integer.TryParse(restrictvalue, intrestrict) Then
                    If Input.InputValueIntBool = intrestrict Then
                        Return False
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same inclusive bounds as the numeric check, applied directly to the integer input: with
    ''' maxValue 10, an input of 10 passes and 11 returns False.
    ''' </summary>
    Public Function WriteAction_Integer_MinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Test ob minimum/maximum überschritten wurde und wenn dann abbruch:
            If Input.InputValueIntBool > myDK.maxValue OrElse Input.InputValueIntBool < myDK.minValue Then
                'Lohnt sich ein Logeintrag? Zu viel overhead i.d. Haupttabelle
                Return False
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same as the numeric push, but it sends the integer value's text.
    ''' </summary>
    Public Function WriteAction_Integer_PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'MobileApp: Funktion SendDK2WebsocketAsync aufrufen, um DK zu senden
            ' hier nur lesender Zugriff auf collection
            SendDK2WebsocketAsync(myDK.sName, Input.InputValueIntBool.ToString, Input.InputDate.ToString, myDK, Input.IsFromUDP)
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same window logic as the numeric check, with the difference taken against the cached
    ''' lastvalueint. Example: window 30 s, cached 4, valueChangeRange 3: an input of 8 arriving 10
    ''' s later differs by 4 and returns False, while an input of 6 differs by 2 and passes.
    ''' </summary>
    Public Function WriteAction_Integer_ValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.valueChangeTimeRange > 0 Then
                If Input.InputDate <= myDK.lastvalueupdate.AddSeconds(myDK.valueChangeTimeRange) Then
                    Dim myAmount As Double = -1
                    myAmount = Math.Abs(myDK.lastvalueint - Input.InputValueIntBool)
                    If myAmount <> -1 AndAlso myAmount >= myDK.valueChangeRange Then
                        'Lohnt sich ein Logeintrag? Zu viel overhead i.d. Haupttabelle
                        Return False
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns False when PortingFromFramework.IsNothing reports the integer input as missing.
    ''' </summary>
    Public Function WriteAction_Integer_CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If PortingFromFramework.IsNothing(Input.InputValueIntBool) Then
                Return False
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Integer version of the no-history step: it queues doLastValue only for inputs not older than
    ''' lastvalueupdate and touches neither the change list nor the cache.
    ''' </summary>
    Public Function WriteAction_Integer_TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'kein Historisieren  >Cache noch aktualisieren ???
            If myDK.lastvalueupdate <= Input.InputDate Then
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.doLastValue, .ID = myDK.ID, .DKType = myDK.valuetyp})
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes lastvalueint and lastvalueupdate for current inputs; an older input sets DontTrigger
    ''' instead and leaves the cache untouched for later steps.
    ''' </summary>
    Public Function WriteAction_Integer_SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.lastvalueupdate <= Input.InputDate Then
                myDK.lastvalueint = Input.InputValueIntBool
                myDK.lastvalueupdate = Input.InputDate
            Else
                Input.DontTrigger = True
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Must follow SetInCacheWithoutTrigger for the same Input, because it acts on the DontTrigger
    ''' flag that step may set.
    ''' </summary>
    Public Function WriteAction_Integer_TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' Uebertragung is set for every input. The change notice (the value itself stays) is
            ' raised only when SetInCacheWithoutTrigger did not flag the input as older.
            myDK.Uebertragung = 1
            If Input.DontTrigger = False Then
                myDK.lastvalueint(True, Nothing) = Nothing
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Integer equality check. As in the numeric version, it must run before the cache is updated,
    ''' or every input would compare equal to itself.
    ''' </summary>
    Public Function WriteAction_Integer_CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.lastvalueint = Input.InputValueIntBool Then
                Input.NormalWriteRoutine = False
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same selection as the numeric version, using the integer value. Changed, non-revision-safe
    ''' inputs get pwritewerte or pwritewerteWOL by timestamp; revision-safe ones get revisionsave;
    ''' unchanged ones get doLastValue with no change-list entry.
    ''' </summary>
    Public Function WriteAction_Integer_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If Input.NormalWriteRoutine = True Then
                'Normaler Zweig: onlyonchange
                addToChangeList(myDK.sName)
                If myDK.Revisionssicher = 0 Then
                    If myDK.lastvalueupdate <= Input.InputDate Then
                        AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.pwritewerte, .DKType = myDK.valuetyp, .ID = myDK.ID})
                    Else
                        AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.pwritewerteWOL, .DKType = myDK.valuetyp, .ID = myDK.ID})
                    End If
                Else
                    AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.revisionsave, .DKType = myDK.valuetyp, .ID = myDK.ID})
                End If
            Else
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.doLastValue, .DKType = myDK.valuetyp, .ID = myDK.ID})
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each call puts the data point on the change list; the timestamp comparison only decides
    ''' between pwritewerte and pwritewerteWOL.
    ''' </summary>
    Public Function WriteAction_Integer_NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Normaler Zweig: onlyonchange
            'Wenn die Änderung schon innerhalb des letzten Stacks war dann pwritewerteWOL (=ohne onlyonchange) 
            '   sonst pwritewerte (= mit onlyonchange)
            addToChangeList(myDK.sName)
            If myDK.lastvalueupdate <= Input.InputDate Then
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.pwritewerte, .DKType = myDK.valuetyp, .ID = myDK.ID})
            Else
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.pwritewerteWOL, .DKType = myDK.valuetyp, .ID = myDK.ID})
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Revision-safe integer write: it always queues revisionsave, with no timestamp or change
    ''' check.
    ''' </summary>
    Public Function WriteAction_Integer_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.revisionsave, .DKType = myDK.valuetyp, .ID = myDK.ID})
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

#End Region

#End Region 'Module functions END INTEGER

#Region "Module functions STRING"

#Region "Normal write"

    ''' <summary>
    ''' Compares the raw input text with each ignore-list entry using VB string equality, without
    ''' parsing, so an entry "1" does not match an input of "1.0".
    ''' </summary>
    Public Function WriteAction_String_IgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            For Each restrictvalue As String In myDK.m_IgnoreValuesList
                If Input.InputValueString = restrictvalue Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Converts the text with CDbl, which follows the current culture. A non-numeric string throws,
    ''' the Catch logs it and the step returns False, so such values are rejected here. Example:
    ''' minValue 0 and maxValue 100: "42" passes and "150" returns False.
    ''' </summary>
    Public Function WriteAction_String_MinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Test ob minimum/maximum überschritten wurde und wenn dann abbruch:
            If CDbl(Input.InputValueString) > myDK.maxValue OrElse CDbl(Input.InputValueString) < myDK.minValue Then
                'Lohnt sich ein Logeintrag? Zu viel overhead i.d. Haupttabelle
                Return False
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' ToString on the input string returns the same text, but if the string is Nothing that call
    ''' throws; the exception is logged and the step returns False.
    ''' </summary>
    Public Function WriteAction_String_PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'MobileApp: Funktion SendDK2WebsocketAsync aufrufen, um DK zu senden
            ' hier nur lesender Zugriff auf collection
            SendDK2WebsocketAsync(myDK.sName, Input.InputValueString.ToString, Input.InputDate.ToString, myDK, Input.IsFromUDP)
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Applies the numeric window check to text values by converting both the cached lastvaluetext
    ''' and the input with CDbl. If either fails to convert, the exception is logged and the input
    ''' is rejected. Example: window 60 s, cached "10", valueChangeRange 5: an input of "16"
    ''' arriving 20 s later differs by 6 and returns False.
    ''' </summary>
    Public Function WriteAction_String_ValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.valueChangeTimeRange > 0 Then
                If Input.InputDate <= myDK.lastvalueupdate.AddSeconds(myDK.valueChangeTimeRange) Then
                    Dim myAmount As Double = -1
                    myAmount = Math.Abs(CDbl(myDK.lastvaluetext) - CDbl(Input.InputValueString))
                    If myAmount <> -1 AndAlso myAmount >= myDK.valueChangeRange Then
                        'Lohnt sich ein Logeintrag? Zu viel overhead i.d. Haupttabelle
                        Return False
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rejects the input when PortingFromFramework.IsNothing reports the string as missing; it does
    ''' not look at the ignore list or the cache.
    ''' </summary>
    Public Function WriteAction_String_CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If PortingFromFramework.IsNothing(Input.InputValueString) Then
                Return False
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues the text value as doLastValue only when the input is not older than lastvalueupdate,
    ''' and leaves the change list and the cached lastvaluetext untouched.
    ''' </summary>
    Public Function WriteAction_String_TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'kein Historisieren  >Cache noch aktualisieren ???
            If myDK.lastvalueupdate <= Input.InputDate Then
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .sName = myDK.sName, .myType = DBStackStructType.doLastValue, .ID = myDK.ID, .DKType = myDK.valuetyp})
            End If
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
    End Function

#End Region

#End Region 'Module functions END STRING


End Class
