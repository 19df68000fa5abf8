' Runs each incoming value for a data configuration through a per-type chain of write steps,
' building that chain once from the configuration and caching it on the object. The write entry
' point selects the chain by the configuration's value type, wraps the value in a
' clsWriteAction_Input and calls each delegate in order until one returns False. Every step shares
' that input object, so flags set early, such as NormalWriteRoutine or DontTrigger, steer later
' steps. The build order places filters first, then date cutting, a null check, the websocket
' push, queuing to the DB stack, the cache update and finally the trigger.
Imports PelnoVia

Partial Public MustInherit Class SQLDBHandlingBase

    ''' <summary>
    ''' Returns 0 when the configuration is null or the chain finishes, and -1 if an exception
    ''' escapes. Only one of the typed value parameters is used, chosen by valuetyp: _WertBool for
    ''' _Bool, _WertNumeric for _Numeric, _WertInt for _Integer and _WertText for both _String and
    ''' _XAML. tempCon is passed ByRef and handed the same way to every step.
    ''' </summary>
    Public Function schreibeDataWert2DB_byDataKonfig(ByRef tempCon As clsDataKonfig, _wertTyp As Integer, _Datum As Date, Optional _WertInt As Integer = 0, Optional _WertBool As Integer = 0, Optional _WertNumeric As Double = 0.0, Optional _WertText As String = "", Optional isUDPReceive As Boolean = False, Optional dontTriggerNotify As Boolean = False) As Integer

        Try
            ' A null configuration returns 0, the same code as a finished write.
            If IsNothing(tempCon) Then Return 0
            ' The whole chain runs under the configuration's own lock, so two writes to the same
            ' configuration cannot interleave their cache and DB-stack steps.
            SyncLock tempCon.MyLockObject

                If IsNothing(tempCon) Then
                    tempCon = tempCon
                Else
                    ' A valuetyp that matches no case runs no step, and the method still returns
                    ' 0.
                    Select Case tempCon.valuetyp
                        Case clsDataKonfig.DataKonfigTyp._Bool
                            Dim Input As clsWriteAction_Input = New clsWriteAction_Input(_WertBool, _Datum, isUDPReceive, dontTriggerNotify, True)

                            ' The chain is built lazily on first use. Building takes the same
                            ' MyLockObject again on this thread, which a .NET Monitor allows
                            ' because it is reentrant.
                            If tempCon.WriteCheckList_Bool Is Nothing Then WriteActions_GenerateWriteActionsForDK(tempCon)

                            ' A step that returns False ends the write. All later steps, including
                            ' the DB stack, the cache update and the trigger, are skipped for this
                            ' value.
                            For Each myDelegate As clsDataKonfig.DelegateCheckNoType In tempCon.WriteCheckList_Bool
                                If myDelegate(tempCon, Input) = False Then Exit For
                            Next
                            Exit Select
                        Case clsDataKonfig.DataKonfigTyp._Numeric
                            Dim Input As clsWriteAction_Input = New clsWriteAction_Input(_WertNumeric, _Datum, isUDPReceive, dontTriggerNotify, True)

                            If tempCon.WriteCheckList_Numeric Is Nothing Then WriteActions_GenerateWriteActionsForDK(tempCon)

                            For Each myDelegate As clsDataKonfig.DelegateCheckNoType In tempCon.WriteCheckList_Numeric
                                If myDelegate(tempCon, Input) = False Then Exit For
                            Next
                            Exit Select
                        Case clsDataKonfig.DataKonfigTyp._Integer
                            Dim Input As clsWriteAction_Input = New clsWriteAction_Input(_WertInt, _Datum, isUDPReceive, dontTriggerNotify, True)

                            If tempCon.WriteCheckList_Integer Is Nothing Then WriteActions_GenerateWriteActionsForDK(tempCon)

                            For Each myDelegate As clsDataKonfig.DelegateCheckNoType In tempCon.WriteCheckList_Integer
                                If myDelegate(tempCon, Input) = False Then Exit For
                            Next
                            Exit Select
                        Case clsDataKonfig.DataKonfigTyp._String
                            Dim Input As clsWriteAction_Input = New clsWriteAction_Input(_WertText, _Datum, isUDPReceive, dontTriggerNotify, True)

                            If tempCon.WriteCheckList_String Is Nothing Then WriteActions_GenerateWriteActionsForDK(tempCon)

                            For Each myDelegate As clsDataKonfig.DelegateCheckNoType In tempCon.WriteCheckList_String
                                If myDelegate(tempCon, Input) = False Then Exit For
                            Next
                            Exit Select
                        ' _XAML values carry the text parameter but run the Blob chain.
                        Case clsDataKonfig.DataKonfigTyp._XAML
                            Dim Input As clsWriteAction_Input = New clsWriteAction_Input(_WertText, _Datum, isUDPReceive, dontTriggerNotify, True)

                            If tempCon.WriteCheckList_Blob Is Nothing Then WriteActions_GenerateWriteActionsForDK(tempCon)

                            For Each myDelegate As clsDataKonfig.DelegateCheckNoType In tempCon.WriteCheckList_Blob
                                If myDelegate(tempCon, Input) = False Then Exit For
                            Next
                            Exit Select
                    End Select
                End If
            End SyncLock
        Catch ex As Exception
            ' Failures inside the chain are already caught by each step; this catch covers the
            ' setup code, such as building the Input or the list.
            LogError(ex, True, False)
            Return -1
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Rebuilds the chains for every configuration in the pairs. Keys are ignored. A chain reads
    ''' the configuration's fields only when it is built, so it must be rebuilt here after those
    ''' fields change.
    ''' </summary>
    Public Sub WriteActions_GenerateWriteActionsForDKs(input As IEnumerable(Of KeyValuePair(Of String, clsDataKonfig)))
        For Each kvp In input
            Dim x As clsDataKonfig = kvp.Value
            WriteActions_GenerateWriteActionsForDK(x)
        Next
    End Sub

    ''' <summary>
    ''' Replaces the write chain for the configuration's value type with a new list. The members
    ''' read at build time are timePeriod, m_IgnoreValuesList, minValue, maxValue, valueChangeRange,
    ''' ID, history, onlyOnChange, Revisionssicher and the class-wide _NoHistory. A null input
    ''' throws on MyLockObject, and that exception is logged here.
    ''' </summary>
    Public Sub WriteActions_GenerateWriteActionsForDK(ByRef input As clsDataKonfig)
        Try
            ' The chain is rebuilt under the same lock the writers hold while they run it.
            SyncLock input.MyLockObject
                Select Case input.valuetyp
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        input.WriteCheckList_Bool = New List(Of clsDataKonfig.DelegateCheckNoType)
                        ' The two date-cutting steps are only added when timePeriod is nonzero.
                        ' They run before any step that reads Input.InputDate or lastvalueupdate,
                        ' so the DB and cache steps see the cut dates.
                        If input.timePeriod <> 0 Then
                            input.WriteCheckList_Bool.Add(AddressOf WriteActions_CutWriteDate)
                            input.WriteCheckList_Bool.Add(AddressOf WriteActions_CutDKDate)
                        End If
                        ' The Bool chain has no filter steps. It starts with date cutting, or with
                        ' the null check when timePeriod is 0.
                        input.WriteCheckList_Bool.Add(AddressOf WriteAction_Bool_CheckForIsNothing)
                        input.WriteCheckList_Bool.Add(AddressOf WriteAction_Bool_PushToWebsocket)
                        ' No DB-stack step is added unless ID is positive. The branches are tried
                        ' in a fixed priority: history disabled (per configuration or through
                        ' _NoHistory) first, then onlyOnChange, then Revisionssicher, otherwise a
                        ' normal write. An onlyOnChange configuration therefore gets its
                        ' revision-safe handling inside OnlyOnChangeDBStackAdd.
                        If input.ID > 0 Then
                            If input.history = 0 OrElse _NoHistory Then
                                input.WriteCheckList_Bool.Add(AddressOf WriteAction_Bool_TryToAddNoHistoryDKToDBStack)
                            ElseIf input.onlyOnChange = 1 Then
                                input.WriteCheckList_Bool.Add(AddressOf WriteAction_Bool_CheckForOnlyOnChange)
                                input.WriteCheckList_Bool.Add(AddressOf WriteAction_Bool_OnlyOnChangeDBStackAdd)
                            ElseIf input.Revisionssicher = 1 Then
                                input.WriteCheckList_Bool.Add(AddressOf WriteAction_Bool_NormalDBStackAddRevisionssicher)
                            Else
                                input.WriteCheckList_Bool.Add(AddressOf WriteAction_Bool_NormalDBStackAdd)
                            End If
                        End If
                        ' The cache step must come before the trigger step, because it sets
                        ' DontTrigger for values older than the cache. It must also come after
                        ' CheckForOnlyOnChange, which compares against the cached value before it
                        ' is overwritten.
                        input.WriteCheckList_Bool.Add(AddressOf WriteAction_Bool_SetInCacheWithoutTrigger)
                        input.WriteCheckList_Bool.Add(AddressOf WriteAction_Bool_TriggerIfNeeded)
                        Exit Select
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        input.WriteCheckList_Numeric = New List(Of clsDataKonfig.DelegateCheckNoType)
                        ' Filters come first so a rejected value is never cut, pushed, queued or
                        ' cached. The ignore step is only added when the list has entries.
                        If Not IsNothing(input.m_IgnoreValuesList) AndAlso input.m_IgnoreValuesList.Count > 0 Then input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_IgnoreValues)
                        ' The range step is added when either bound is nonzero. For example, min 0
                        ' and max 100 adds it, while both 0 means no range check at all.
                        If input.maxValue <> 0 OrElse input.minValue <> 0 Then input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_MinMaxValues)
                        ' The change-range step is only added for a positive valueChangeRange.
                        If input.valueChangeRange > 0 Then input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_ValueChangeRange)
                        If input.timePeriod <> 0 Then
                            input.WriteCheckList_Numeric.Add(AddressOf WriteActions_CutWriteDate)
                            input.WriteCheckList_Numeric.Add(AddressOf WriteActions_CutDKDate)
                        End If
                        input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_CheckForIsNothing)
                        input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_PushToWebsocket)
                        If input.ID > 0 Then
                            If input.history = 0 OrElse _NoHistory Then
                                input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_TryToAddNoHistoryDKToDBStack)
                            ElseIf input.onlyOnChange = 1 Then
                                input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_CheckForOnlyOnChange)
                                input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_OnlyOnChangeDBStackAdd)
                            ElseIf input.Revisionssicher = 1 Then
                                input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_NormalDBStackAddRevisionssicher)
                            Else
                                input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_NormalDBStackAdd)
                            End If
                        End If
                        input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_SetInCacheWithoutTrigger)
                        input.WriteCheckList_Numeric.Add(AddressOf WriteAction_Numeric_TriggerIfNeeded)
                        Exit Select
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        input.WriteCheckList_Integer = New List(Of clsDataKonfig.DelegateCheckNoType)
                        If Not IsNothing(input.m_IgnoreValuesList) AndAlso input.m_IgnoreValuesList.Count > 0 Then input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_IgnoreValues)
                        If input.maxValue <> 0 OrElse input.minValue <> 0 Then input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_MinMaxValues)
                        If input.valueChangeRange > 0 Then input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_ValueChangeRange)
                        If input.timePeriod <> 0 Then
                            input.WriteCheckList_Integer.Add(AddressOf WriteActions_CutWriteDate)
                            input.WriteCheckList_Integer.Add(AddressOf WriteActions_CutDKDate)
                        End If
                        input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_CheckForIsNothing)
                        input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_PushToWebsocket)
                        If input.ID > 0 Then
                            If input.history = 0 OrElse _NoHistory Then
                                input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_TryToAddNoHistoryDKToDBStack)
                            ElseIf input.onlyOnChange = 1 Then
                                input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_CheckForOnlyOnChange)
                                input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_OnlyOnChangeDBStackAdd)
                            ElseIf input.Revisionssicher = 1 Then
                                input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_NormalDBStackAddRevisionssicher)
                            Else
                                input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_NormalDBStackAdd)
                            End If
                        End If
                        input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_SetInCacheWithoutTrigger)
                        input.WriteCheckList_Integer.Add(AddressOf WriteAction_Integer_TriggerIfNeeded)
                        Exit Select
                    Case clsDataKonfig.DataKonfigTyp._String
                        input.WriteCheckList_String = New List(Of clsDataKonfig.DelegateCheckNoType)
                        ' Strings get only the ignore-list filter, with no range or change-range
                        ' steps.
                        If Not IsNothing(input.m_IgnoreValuesList) AndAlso input.m_IgnoreValuesList.Count > 0 Then input.WriteCheckList_String.Add(AddressOf WriteAction_String_IgnoreValues)
                        If input.timePeriod <> 0 Then
                            input.WriteCheckList_String.Add(AddressOf WriteActions_CutWriteDate)
                            input.WriteCheckList_String.Add(AddressOf WriteActions_CutDKDate)
                        End If
                        input.WriteCheckList_String.Add(AddressOf WriteAction_String_CheckForIsNothing)
                        input.WriteCheckList_String.Add(AddressOf WriteAction_String_PushToWebsocket)
                        If input.ID > 0 Then
                            If input.history = 0 OrElse _NoHistory Then
                                input.WriteCheckList_String.Add(AddressOf WriteAction_String_TryToAddNoHistoryDKToDBStack)
                            ElseIf input.onlyOnChange = 1 Then
                                input.WriteCheckList_String.Add(AddressOf WriteAction_String_CheckForOnlyOnChange)
                                input.WriteCheckList_String.Add(AddressOf WriteAction_String_OnlyOnChangeDBStackAdd)
                            ElseIf input.Revisionssicher = 1 Then
                                input.WriteCheckList_String.Add(AddressOf WriteAction_String_NormalDBStackAddRevisionssicher)
                            Else
                                input.WriteCheckList_String.Add(AddressOf WriteAction_String_NormalDBStackAdd)
                            End If
                        End If
                        input.WriteCheckList_String.Add(AddressOf WriteAction_String_SetInCacheWithoutTrigger)
                        input.WriteCheckList_String.Add(AddressOf WriteAction_String_TriggerIfNeeded)
                        Exit Select
                    Case clsDataKonfig.DataKonfigTyp._XAML
                        input.WriteCheckList_Blob = New List(Of clsDataKonfig.DelegateCheckNoType)
                        ' Blob chains, used for _XAML, mirror the String chain with the Blob-typed
                        ' steps.
                        If Not IsNothing(input.m_IgnoreValuesList) AndAlso input.m_IgnoreValuesList.Count > 0 Then input.WriteCheckList_Blob.Add(AddressOf WriteAction_Blob_IgnoreValues)
                        If input.timePeriod <> 0 Then
                            input.WriteCheckList_Blob.Add(AddressOf WriteActions_CutWriteDate)
                            input.WriteCheckList_Blob.Add(AddressOf WriteActions_CutDKDate)
                        End If
                        input.WriteCheckList_Blob.Add(AddressOf WriteAction_Blob_CheckForIsNothing)
                        input.WriteCheckList_Blob.Add(AddressOf WriteAction_Blob_PushToWebsocket)
                        If input.ID > 0 Then
                            If input.history = 0 OrElse _NoHistory Then
                                input.WriteCheckList_Blob.Add(AddressOf WriteAction_Blob_TryToAddNoHistoryDKToDBStack)
                            ElseIf input.onlyOnChange = 1 Then
                                input.WriteCheckList_Blob.Add(AddressOf WriteAction_Blob_CheckForOnlyOnChange)
                                input.WriteCheckList_Blob.Add(AddressOf WriteAction_Blob_OnlyOnChangeDBStackAdd)
                            ElseIf input.Revisionssicher = 1 Then
                                input.WriteCheckList_Blob.Add(AddressOf WriteAction_Blob_NormalDBStackAddRevisionssicher)
                            Else
                                input.WriteCheckList_Blob.Add(AddressOf WriteAction_Blob_NormalDBStackAdd)
                            End If
                        End If
                        input.WriteCheckList_Blob.Add(AddressOf WriteAction_Blob_SetInCacheWithoutTrigger)
                        input.WriteCheckList_Blob.Add(AddressOf WriteAction_Blob_TriggerIfNeeded)
                        Exit Select
                End Select
            End SyncLock
        Catch ex As Exception
            ' The exception is logged and swallowed, so callers get no signal that building
            ' failed.
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passes timePeriod and the incoming date to the shared CutDate helper. Returning False on an
    ''' exception stops the chain, so the value is not written.
    ''' </summary>
    Public Function WriteActions_CutWriteDate(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            clsDataKonfig.CutDate(myDK.timePeriod, Input.InputDate)
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Calls CutDate on the configuration itself, with no use of the input. It always runs directly
    ''' after the cut of the write date, because both are added together.
    ''' </summary>
    Public Function WriteActions_CutDKDate(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            myDK.CutDate()
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    Public Function WriteAction_Bool_IgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            For Each _ignoredValueString As String In myDK.m_IgnoreValuesList
                Dim _ingoredValue As Integer
                If Integer.TryParse(_ignoredValueString, _ingoredValue) = False Then Continue For

                If Input.InputValueIntBool = _ingoredValue Then Return False
            Next
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    Public Function WriteAction_Bool_MinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If Input.InputValueIntBool > myDK.maxValue OrElse Input.InputValueIntBool < myDK.minValue Then Return False
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Sends the name, the value and the date as strings, along with the UDP origin flag. It runs
    ''' before the DB and cache steps, so a value is pushed even if onlyOnChange later finds it
    ''' unchanged or its date is older than the cache.
    ''' </summary>
    Public Function WriteAction_Bool_PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            SendDK2WebsocketAsync(myDK.sName, Input.InputValueIntBool.ToString(), Input.InputDate.ToString(), myDK, Input.IsFromUDP)
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    Public Function WriteAction_Bool_ValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.valueChangeTimeRange > 0 Then
                If Input.InputDate <= myDK.lastvalueupdate.AddSeconds(myDK.valueChangeTimeRange) Then
                    Dim _valueChange As Double = -1
                    If _valueChange <> -1 AndAlso _valueChange >= myDK.valueChangeRange Then
                        Return False
                    End If
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns False, which ends the chain, only when the value is Nothing. Otherwise it normalises
    ''' the value so later steps and the cache only ever see 0 or 1.
    ''' </summary>
    Public Function WriteAction_Bool_CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If IsNothing(Input.InputValueIntBool) Then Return False
            ' Any nonzero value becomes 1. For example, 5 and -1 both become 1, and 0 stays 0.
            If Input.InputValueIntBool <> 0 Then Input.InputValueIntBool = 1
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Used when history is off. It queues a doLastValue entry only if the incoming date is not
    ''' older than the cached update time. For example, with a cache at 10:00, a value dated 09:59
    ''' queues nothing, while one dated 10:00 does.
    ''' </summary>
    Public Function WriteAction_Bool_TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.lastvalueupdate <= Input.InputDate Then
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.doLastValue, .ID = myDK.ID, .DKType = myDK.valuetyp})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Updates the cached value and time only for values that are not older than the cache. An
    ''' equal date counts as newer.
    ''' </summary>
    Public Function WriteAction_Bool_SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.lastvalueupdate <= Input.InputDate Then
                myDK.lastvaluebool(False, 1) = Input.InputValueIntBool
                myDK.lastvalueupdate(False, 1) = Input.InputDate
            Else
                ' An older value leaves the cache untouched and marks the input so TriggerIfNeeded
                ' skips the trigger. The chain still continues.
                Input.DontTrigger = True
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Always the last Bool step. It sets Uebertragung to 1 for every value that gets this far,
    ''' older ones included. It writes through the lastvaluebool setter in its True form only when
    ''' DontTrigger is still False.
    ''' </summary>
    Public Function WriteAction_Bool_TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            myDK.Uebertragung = 1
            If Input.DontTrigger = False Then myDK.lastvaluebool(True, Nothing) = Nothing
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Compares the incoming value to the cached value, which SetInCacheWithoutTrigger has not yet
    ''' replaced. An equal value clears NormalWriteRoutine but returns True, so the chain goes on
    ''' and the next step can still queue a doLastValue entry.
    ''' </summary>
    Public Function WriteAction_Bool_CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.lastvaluebool = Input.InputValueIntBool Then Input.NormalWriteRoutine = False
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Chooses the DB-stack entry type from the flag set by CheckForOnlyOnChange and from the
    ''' configuration. A changed value is also added to the change list by name.
    ''' </summary>
    Public Function WriteAction_Bool_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If Input.NormalWriteRoutine Then
                addToChangeList(myDK.sName)

                ' With Revisionssicher 0, the entry type depends on the date comparison. With any
                ' other value, a changed value is always queued as revisionsave, whatever its
                ' date.
                If myDK.Revisionssicher = 0 Then
                    ' A value not older than the cache is queued as pwritewerte, and an older one
                    ' as pwritewerteWOL. For example, with a cache at 10:00, a change dated 09:30
                    ' queues pwritewerteWOL.
                    If myDK.lastvalueupdate <= Input.InputDate Then
                        AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.pwritewerte, .DKType = myDK.valuetyp, .ID = myDK.ID})
                    Else
                        AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.pwritewerteWOL, .DKType = myDK.valuetyp, .ID = myDK.ID})
                    End If
                Else
                    AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.revisionsave, .DKType = myDK.valuetyp, .ID = myDK.ID})
                End If
            Else
                ' An unchanged value skips the change list and queues only a doLastValue entry.
                ' For example, with a cached 1, an incoming 1 lands here, while an incoming 0
                ' takes the branch above.
                AddToDBStack(New DBStackStructNew With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .sName = myDK.sName, .myType = DBStackStructType.doLastValue, .DKType = myDK.valuetyp, .ID = myDK.ID})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function
End Class
