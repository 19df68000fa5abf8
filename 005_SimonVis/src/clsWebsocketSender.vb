' Sends viewer requests over a websocket through the base class's SendWebsocketRequest and, for
' the methods that wait for an answer, blocks the calling thread until that answer arrives, the
' deadline passes or the token is cancelled. Each waiting method builds a clsCallBackHandler,
' stores it in _Cache.CachedCallBacks under its CallBackID, sends that same ID with the request,
' and listens for the handler's PropertyChanged notification on ReturnValue. A one-second
' System.Timers.Timer checks the deadline and the token. Both event lambdas share the cbFinished
' and timedout flags under a SyncLock on the ManualResetEventSlim, so an answer and a timeout do
' not both take effect. The remaining Send and Request subs send a message with an empty callback
' ID and return at once.
Imports Simon_MobileAppWebsocketVBHandler
Imports PelnoVia
Imports WebsocketMessageType = PelnoVia.clsCacheBase.WebsocketMessageType
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Threading
Imports System.Timers

''' <summary>
''' Adds the viewer-specific request methods required by IViewerWebsocketSender on top of the
''' socket, cache and send handling inherited from clsWebsocketSenderBase.
''' </summary>
Public Class clsWebsocketSender
    Inherits clsWebsocketSenderBase
    Implements IViewerWebsocketSender

    ''' <summary>
    ''' Hands cache, socket and optional logger to the base class; the _Cache used below for
    ''' callback registration comes from there.
    ''' </summary>
    Public Sub New(cache As clsCacheBase, socket As IWebsocket, Optional logger As ILogger = Nothing)
        MyBase.New(cache, socket, logger)
    End Sub

    ''' <summary>
    ''' Base-class hook that names viewerrequestviewerinicomp as the message type for the initial
    ''' request of a viewer.
    ''' </summary>
    Protected Overrides Function GetInitRequest() As WebsocketMessageType
        Return WebsocketMessageType.viewerrequestviewerinicomp
    End Function


    ''' <summary>
    ''' Requests diagram values for one series key within a date range and blocks until they arrive.
    ''' Returns the received clsValueDate entries, or an empty list on timeout, on cancellation, or
    ''' when the answer is not a non-empty ConcurrentQueue(Of clsValueDate). Unlike the methods
    ''' below it waits without the token, so cancellation is noticed only by the timer, at most
    ''' about one second later, and the method then returns normally instead of throwing.
    ''' </summary>
    Public Function RequestDiagramDataAndWaitForResult(seriesDK As String, usedVonDate As Date, usedBisDate As Date, token As CancellationToken, Optional waitingInterval As Double = 60) As List(Of clsValueDate) Implements IViewerWebsocketSender.RequestDiagramDataAndWaitForResult
        Dim result As New List(Of clsValueDate)

        ' Info carries the series key; the answer handler reads Info back and leaves early if it
        ' is blank, so a blank seriesDK always yields an empty result.
        Dim myCB As New clsCallBackHandler With {
            .Info = seriesDK,
            .UsedVonDate = usedVonDate,
            .UsedBisDate = usedBisDate
        }

        ' Kept in a local because both the answer handler and the Finally block remove the cache
        ' entry by this key.
        Dim myCBID As String = myCB.CallBackID
        ' Registered before sending, so the entry already exists when the ID it was sent with
        ' comes back.
        _Cache.CachedCallBacks.TryAdd(myCB.CallBackID, myCB)

        ' A fresh event and fresh flags are created per call, so concurrent calls do not share
        ' state. The event is the only thing that releases the waiting thread, and it is also the
        ' lock object both lambdas use to guard cbFinished, timedout and result.
        Dim manualEvent As New ManualResetEventSlim()
        ' cbFinished is set once an answer is seen and stops the timer from declaring a timeout;
        ' timedout is set by the timer and makes the answer handler drop late answers.
        Dim cbFinished As Boolean = False
        Dim timedout As Boolean = False
        ' The deadline is fixed before handlers are registered and before sending, so sending time
        ' counts against waitingInterval (seconds). With the default 60 and a start at t=0.4 s,
        ' finishTime is t=60.4 s.
        Dim finishTime As Date = Date.Now.AddSeconds(waitingInterval)
        ' Declared as Nothing first so the lambda below can refer to its own delegate and detach
        ' itself.
        Dim propertyChanged As PropertyChangedEventHandler = Nothing

        'define callback handler
        propertyChanged = New PropertyChangedEventHandler(
            Sub(sender As Object, e As PropertyChangedEventArgs)
                ' The lambdas may run on threads other than the caller's (the timer uses
                ' thread-pool threads); holding the lock makes each flag check and the update that
                ' follows it one step.
                SyncLock manualEvent
                    ' Once the timer has declared a timeout, a late answer is ignored here and
                    ' result stays empty.
                    If Not timedout Then
                        Try
                            If e.PropertyName.Equals("ReturnValue") Then
                                ' Set before any early exit, so the timer stops acting even if the
                                ' answer turns out to be unusable.
                                cbFinished = True

                                ' unregister myself
                                RemoveHandler myCB.PropertyChanged, propertyChanged
                                ' The handler detaches itself and drops the cache entry as soon as
                                ' the answer arrives. The outer Finally repeats both steps, which
                                ' does nothing further: removing an unattached delegate has no
                                ' effect and TryRemove on a missing key just returns False.
                                Dim removedCB As clsCallBackHandler = Nothing
                                _Cache.CachedCallBacks.TryRemove(myCBID, removedCB)

                                ' Every Exit Sub inside this Try still runs the Finally, so the
                                ' waiting thread is released with whatever result holds, here an
                                ' empty list.
                                If String.IsNullOrWhiteSpace(myCB.Info) Then Exit Sub

                                Dim infoString = String.Format(SiMon_Languages.Resources.received_answer_for_request, seriesDK, myCB.CallBackID)
                                If _DebuggerVersion Then Logging.LogInfo(infoString)

                                ' Only a ConcurrentQueue(Of clsValueDate) is accepted; an answer
                                ' of any other type leaves result empty but still ends the wait.
                                Dim entr As Object = myCB.ReturnValue
                                If entr Is Nothing OrElse Not TypeOf (entr) Is ConcurrentQueue(Of clsValueDate) Then Exit Sub

                                Dim values As ConcurrentQueue(Of clsValueDate) = DirectCast(myCB.ReturnValue, ConcurrentQueue(Of clsValueDate))
                                ' An empty queue is only logged and ends the wait the same way as
                                ' no data.
                                If values Is Nothing OrElse values.IsEmpty Then
                                    Dim text = String.Format(SiMon_Languages.Resources.answer_for_request_of_dk, seriesDK)
                                    If _DebuggerVersion Then Logging.LogInfo(text)
                                    Exit Sub
                                End If
                                ' AddRange enumerates the queue in FIFO order; a queue holding
                                ' three values yields a three-element list in the order they were
                                ' enqueued.
                                result.AddRange(values)
                            End If
                        Finally
                            ' trigger manual reset event
                            manualEvent.Set()
                        End Try
                    End If
                End SyncLock
            End Sub)

        'define timer for control of request timeout
        Dim elapsedHandler = New ElapsedEventHandler(
            Sub(sender As Object, e As ElapsedEventArgs)
                'do checks here whether overall time is not exceeded and data is received. If not trigger event with error
                SyncLock manualEvent
                    ' Ticks after an answer has been seen do nothing, so an answer that arrived
                    ' just before the deadline is not overwritten by a timeout.
                    If Not cbFinished Then
                        ' Cancellation releases the wait without setting timedout, so nothing is
                        ' logged as a timeout and the empty result is returned.
                        If token.IsCancellationRequested Then
                            manualEvent.Set()
                            Exit Sub
                        End If
                        ' SignalTime is the time of the tick; the first tick at or after
                        ' finishTime declares the timeout. With 1000 ms ticks starting after
                        ' sending, a 60 s interval ends after roughly 60 to 61 s of waiting.
                        If Date.Compare(e.SignalTime, finishTime) >= 0 Then
                            'all is cancelled: simply trigger event, proper error handling has to be added, as soon as we know what to do with this result
                            timedout = True
                            manualEvent.Set()
                        End If
                    End If
                End SyncLock
            End Sub)

        ' The 1000 ms interval sets how finely the deadline and the token are checked.
        Dim myTimer As New System.Timers.Timer(1000)
        Try
            ' register event handlers
            AddHandler myTimer.Elapsed, elapsedHandler
            ' The answer handler is attached before the request is sent, so an answer that comes
            ' back immediately is not missed.
            AddHandler myCB.PropertyChanged, propertyChanged


            Dim vonString = modExtensions.ToWebsocketString(usedVonDate)
            Dim bisString = modExtensions.ToWebsocketString(usedBisDate)
            ' The payload joins the series key and both range ends with "|"; key S1 gives
            ' "S1|<from>|<to>", with each date in the form ToWebsocketString produces.
            Dim reqString = $"{seriesDK}|{vonString}|{bisString}"

            Dim requestInfo = String.Format(SiMon_Languages.Resources.request_value_for_datakonfig, seriesDK, reqString)
            If _DebuggerVersion Then Logging.LogInfo(requestInfo)

            'call send function
            SendWebsocketRequest(WebsocketMessageType.viewerrequestdiagrammcomp, reqString, myCB.CallBackID, "value", Nothing)

            ' The timer starts only after sending, so no tick can declare a timeout before the
            ' request is out.
            myTimer.Start()
            'wait for manual reset event
            manualEvent.Wait()
            ' A cancelled wait leaves timedout False, so only a real timeout is logged here.
            If timedout Then
                If _DebuggerVersion Then Logging.LogInfo(String.Format(SiMon_Languages.Resources.request_value_for_datakonfig_timed_out, seriesDK, reqString))
            End If
        Finally
            'clean up timer and handler
            myTimer.Stop()
            ' Stop does not detach the handler, and System.Timers.Timer can still raise Elapsed
            ' shortly after Stop; such a late tick only touches this call's captured locals and
            ' sets an event nobody waits on.
            RemoveHandler myTimer.Elapsed, elapsedHandler

            ' unregister myself if not previously done
            RemoveHandler myCB.PropertyChanged, propertyChanged
            Dim removedCB As clsCallBackHandler = Nothing
            ' Removing the entry here covers every exit path, including timeout, cancellation and
            ' an exception from sending.
            _Cache.CachedCallBacks.TryRemove(myCBID, removedCB)
        End Try

        ' An empty list is returned alike for timeout, cancellation and an unusable answer, so the
        ' return value alone does not tell these cases apart.
        Return result
    End Function


    ''' <summary>
    ''' Asks for an export by name and waits for a string answer. Returns Nothing on timeout, or
    ''' when the answer is not a string, is blank, or is the literal "nothing". When the token is
    ''' cancelled, Wait(token) throws OperationCanceledException to the caller after the Finally
    ''' block has cleaned up.
    ''' </summary>
    Public Function RequestExportByNameAndWaitForAnswer(exportName As String, exportFilePath As String, token As CancellationToken, Optional waitingInterval As Double = 60) As String Implements IViewerWebsocketSender.RequestExportByNameAndWaitForAnswer
        Dim result As String = Nothing

        ' Neither Info nor a range is set; the callback object is used only for its ID and
        ' ReturnValue.
        Dim myCB As New clsCallBackHandler()

        Dim myCBID As String = myCB.CallBackID
        _Cache.CachedCallBacks.TryAdd(myCB.CallBackID, myCB)

        ' Same per-call state as in RequestDiagramDataAndWaitForResult: the event doubles as the
        ' lock for the flags and result.
        Dim manualEvent As New ManualResetEventSlim()
        Dim cbFinished As Boolean = False
        Dim timedout As Boolean = False
        Dim finishTime As Date = Date.Now.AddSeconds(waitingInterval)
        Dim propertyChanged As PropertyChangedEventHandler = Nothing
        Dim elapsedHandler As ElapsedEventHandler = Nothing

        propertyChanged = New PropertyChangedEventHandler(
            Sub(sender As Object, e As PropertyChangedEventArgs)
                SyncLock manualEvent
                    If Not timedout Then
                        ' Here the property-name check sits outside the Try, so only a ReturnValue
                        ' change signals the event; other property changes leave the wait running.
                        If e.PropertyName.Equals("ReturnValue") Then
                            Try
                                cbFinished = True
                                ' cbFinished is already set at this point, so every exit below
                                ' ends the wait as an answered request.
                                If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.logging_some_information)

                                Dim returnValueObject As Object = myCB.ReturnValue
                                ' A non-string answer, such as a number, leaves result as Nothing
                                ' but still ends the wait.
                                If returnValueObject Is Nothing OrElse Not TypeOf (returnValueObject) Is String Then Exit Sub

                                Dim returnValue As String = CStr(returnValueObject)
                                ' ignore the request if null or "nothing" was send from mobile app
                                If String.IsNullOrWhiteSpace(returnValue) OrElse returnValue.Equals("nothing") Then Exit Sub

                                ' The string is returned unchanged; an answer of " x " is passed
                                ' through with its spaces.
                                result = returnValue
                            Finally
                                ' trigger manual reset event
                                manualEvent.Set()
                            End Try
                        End If
                    End If
                End SyncLock
            End Sub)

        'define timer for control of request timeout
        elapsedHandler = New ElapsedEventHandler(
        Sub(sender As Object, e As ElapsedEventArgs)
            'do checks here whether overall time is not exceeded and data is received. If not trigger event with error
            SyncLock manualEvent
                If Not cbFinished Then
                    ' Setting the event on cancellation is in addition to Wait(token) below, which
                    ' throws as soon as the token is cancelled.
                    If token.IsCancellationRequested Then
                        manualEvent.Set()
                        Exit Sub
                    End If
                    ' Same deadline rule as above: the first one-second tick at or after
                    ' finishTime marks the call as timed out.
                    If Date.Compare(e.SignalTime, finishTime) >= 0 Then
                        'all is cancelled: simply trigger event, proper error handling has to be added, as soon as we know what to do with this result
                        timedout = True
                        manualEvent.Set()
                    End If

                End If
            End SyncLock
        End Sub)

        Dim myTimer As New System.Timers.Timer(1000)
        Try
            ' register event handlers
            AddHandler myTimer.Elapsed, elapsedHandler
            AddHandler myCB.PropertyChanged, propertyChanged

            ' The enum's description text is used only for log messages; the enum value itself is
            ' what is passed to SendWebsocketRequest.
            Dim requestString As String = modExtensions.GetEnumDescription(WebsocketMessageType.viewerrequestexportbyname)
            Dim infoString = String.Format(SiMon_Languages.Resources.sending_request, requestString)
            If _DebuggerVersion Then Logging.LogInfo(infoString)

            'call send function
            SendWebsocketRequest(WebsocketMessageType.viewerrequestexportbyname, exportName, myCB.CallBackID, "value", Nothing)

            ' Only exportName goes out as the parameter; the timer starts after the send so the
            ' deadline check begins once the request is out.
            myTimer.Start()
            'wait for manual reset event
            manualEvent.Wait(token)
            If timedout Then
                If _DebuggerVersion Then Logging.LogInfo(String.Format(SiMon_Languages.Resources.sending_request_timed_out, requestString, waitingInterval))
            End If
        Finally
            'clean up timer and handler
            myTimer.Stop()
            ' Clean-up runs whether the wait ended by answer, timeout or cancellation exception.
            RemoveHandler myTimer.Elapsed, elapsedHandler

            ' unregister myself if not previously done
            RemoveHandler myCB.PropertyChanged, propertyChanged
            Dim removedCB As clsCallBackHandler = Nothing
            ' Drops the cache entry on every exit path, so an answer with this ID that arrives
            ' later finds no registered callback here.
            _Cache.CachedCallBacks.TryRemove(myCBID, removedCB)
        End Try
        ' Nothing unless a non-blank string other than "nothing" arrived before the deadline.
        Return result

    End Function

    ''' <summary>
    ''' Same wait-for-string rules as RequestExportByNameAndWaitForAnswer, but sends a whole
    ''' clsExport instead of a name.
    ''' </summary>
    Public Function RequestExportAndWaitForAnswer(export As clsExport, exportFilePath As String, token As CancellationToken, Optional waitingInterval As Double = 60) As String Implements IViewerWebsocketSender.RequestExportAndWaitForAnswer
        Dim result As String = Nothing

        Dim myCB As New clsCallBackHandler()

        Dim myCBID As String = myCB.CallBackID
        ' Registered before sending, as in the other waiting methods.
        _Cache.CachedCallBacks.TryAdd(myCB.CallBackID, myCB)

        Dim manualEvent As New ManualResetEventSlim()
        Dim cbFinished As Boolean = False
        Dim timedout As Boolean = False
        Dim finishTime As Date = Date.Now.AddSeconds(waitingInterval)
        Dim propertyChanged As PropertyChangedEventHandler = Nothing
        Dim elapsedHandler As ElapsedEventHandler = Nothing

        propertyChanged = New PropertyChangedEventHandler(
            Sub(sender As Object, e As PropertyChangedEventArgs)
                SyncLock manualEvent
                    If Not timedout Then
                        If e.PropertyName.Equals("ReturnValue") Then
                            Try
                                cbFinished = True
                                If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.logging_some_information)

                                Dim returnValueObject As Object = myCB.ReturnValue
                                ' Any non-string or blank answer, or the literal "nothing", leaves
                                ' result as Nothing while still releasing the wait through the
                                ' Finally.
                                If returnValueObject Is Nothing OrElse Not TypeOf (returnValueObject) Is String Then Exit Sub

                                Dim returnValue As String = CStr(returnValueObject)
                                ' ignore the request if null or "nothing" was send from mobile app
                                If String.IsNullOrWhiteSpace(returnValue) OrElse returnValue.Equals("nothing") Then Exit Sub

                                result = returnValue
                            Finally
                                ' trigger manual reset event
                                manualEvent.Set()
                            End Try
                        End If
                    End If
                End SyncLock
            End Sub)

        'define timer for control of request timeout
        elapsedHandler = New ElapsedEventHandler(
        Sub(sender As Object, e As ElapsedEventArgs)
            'do checks here whether overall time is not exceeded and data is received. If not trigger event with error
            SyncLock manualEvent
                If Not cbFinished Then
                    If token.IsCancellationRequested Then
                        manualEvent.Set()
                        Exit Sub
                    End If
                    ' A timeout sets timedout before releasing the wait, so an answer arriving
                    ' afterwards is ignored by the handler above.
                    If Date.Compare(e.SignalTime, finishTime) >= 0 Then
                        'all is cancelled: simply trigger event, proper error handling has to be added, as soon as we know what to do with this result
                        timedout = True
                        manualEvent.Set()
                    End If

                End If
            End SyncLock
        End Sub)

        Dim myTimer As New System.Timers.Timer(1000)
        Try
            ' register event handlers
            AddHandler myTimer.Elapsed, elapsedHandler
            AddHandler myCB.PropertyChanged, propertyChanged

            ' The message type is held in a variable so the send and both log lines use the same
            ' value.
            Dim requestType As WebsocketMessageType = WebsocketMessageType.viewerrequestexportcomp
            Dim requestString As String = modExtensions.GetEnumDescription(requestType)
            Dim infoString = String.Format(SiMon_Languages.Resources.sending_request, requestString)
            If _DebuggerVersion Then Logging.LogInfo(infoString)

            'call send function
            Dim parameter As String = modWebsocket.CompressString(modSerialization.Serialize(Of clsExport)(export))
            ' The parameter is the export serialized with modSerialization and then passed through
            ' modWebsocket.CompressString, so the receiving side has to decompress before
            ' deserializing.
            SendWebsocketRequest(requestType, parameter, myCB.CallBackID, "value", Nothing)

            myTimer.Start()
            'wait for manual reset event
            manualEvent.Wait(token)
            If timedout Then
                If _DebuggerVersion Then Logging.LogInfo(String.Format(SiMon_Languages.Resources.sending_request_timed_out, requestString, waitingInterval))
            End If
        Finally
            'clean up timer and handler
            myTimer.Stop()
            RemoveHandler myTimer.Elapsed, elapsedHandler

            ' unregister myself if not previously done
            RemoveHandler myCB.PropertyChanged, propertyChanged
            Dim removedCB As clsCallBackHandler = Nothing
            ' Removes the callback entry on every exit path, as in the methods above.
            _Cache.CachedCallBacks.TryRemove(myCBID, removedCB)
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Requests a list of values for a data configuration name and a count, and waits for it.
    ''' Returns an empty list on timeout or when the answer is not an IEnumerable(Of clsWertMig);
    ''' cancellation throws from Wait(token) after clean-up.
    ''' </summary>
    Public Function RequestValueListAndWaitForAnswer(datakonfigSName As String, numberOfRequestValues As Integer, token As CancellationToken, Optional waitingInterval As Double = 60) As List(Of clsWertMig) Implements IViewerWebsocketSender.RequestValueListAndWaitForAnswer
        ' The list is created up front and filled by the answer handler, so a caller never
        ' receives Nothing from this method.
        Dim result As New List(Of clsWertMig)

        Dim myCB As New clsCallBackHandler()

        Dim myCBID As String = myCB.CallBackID
        _Cache.CachedCallBacks.TryAdd(myCB.CallBackID, myCB)

        Dim manualEvent As New ManualResetEventSlim()
        Dim cbFinished As Boolean = False
        Dim timedout As Boolean = False
        Dim finishTime As Date = Date.Now.AddSeconds(waitingInterval)
        Dim propertyChanged As PropertyChangedEventHandler = Nothing
        Dim elapsedHandler As ElapsedEventHandler = Nothing

        propertyChanged = New PropertyChangedEventHandler(
            Sub(sender As Object, e As PropertyChangedEventArgs)
                SyncLock manualEvent
                    If Not timedout Then
                        If e.PropertyName.Equals("ReturnValue") Then
                            Try
                                cbFinished = True
                                If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.log_information)

                                Dim returnValueObject As Object = myCB.ReturnValue
                                ' Any IEnumerable(Of clsWertMig) is accepted, such as a list or an
                                ' array.
                                If returnValueObject Is Nothing OrElse Not TypeOf (returnValueObject) Is IEnumerable(Of clsWertMig) Then Exit Sub

                                Dim returnValue As IEnumerable(Of clsWertMig) = DirectCast(returnValueObject, IEnumerable(Of clsWertMig))
                                ' AddRange enumerates the answer while the lock is held, so every
                                ' item is copied into result before the waiting thread resumes.
                                result.AddRange(returnValue)
                            Finally
                                ' trigger manual reset event
                                manualEvent.Set()
                            End Try
                        End If
                    End If
                End SyncLock
            End Sub)

        'define timer for control of request timeout
        elapsedHandler = New ElapsedEventHandler(
            Sub(sender As Object, e As ElapsedEventArgs)
                'do checks here whether overall time is not exceeded and data is received. If not trigger event with error
                SyncLock manualEvent
                    If Not cbFinished Then
                        If token.IsCancellationRequested Then
                            manualEvent.Set()
                            Exit Sub
                        End If
                        ' The first tick at or after finishTime marks the call as timed out; a 60
                        ' s interval ends after roughly 60 to 61 s.
                        If Date.Compare(e.SignalTime, finishTime) >= 0 Then
                            'all is cancelled: simply trigger event, proper error handling has to be added, as soon as we know what to do with this result
                            timedout = True
                            manualEvent.Set()
                        End If

                    End If
                End SyncLock
            End Sub)

        Dim myTimer As New System.Timers.Timer(1000)
        Try
            ' register event handlers
            AddHandler myTimer.Elapsed, elapsedHandler
            AddHandler myCB.PropertyChanged, propertyChanged

            Dim requestType As WebsocketMessageType = WebsocketMessageType.viewerrequestvaluelistcomp
            Dim requestString As String = modExtensions.GetEnumDescription(requestType)
            Dim infoString = String.Format(SiMon_Languages.Resources.sending_request, requestString)
            If _DebuggerVersion Then Logging.LogInfo(infoString)

            'call send function
            Dim parameter As String = $"{datakonfigSName}|{numberOfRequestValues}"
            ' The parameter joins name and count with "|"; name T1 and count 50 give "T1|50".
            SendWebsocketRequest(requestType, parameter, myCB.CallBackID, "value", Nothing)

            myTimer.Start()
            'wait for manual reset event
            manualEvent.Wait(token)
            If timedout Then
                If _DebuggerVersion Then Logging.LogInfo(String.Format(SiMon_Languages.Resources.sending_request_timed_out, requestString, waitingInterval))
            End If
        Finally
            'clean up timer and handler
            myTimer.Stop()
            RemoveHandler myTimer.Elapsed, elapsedHandler

            ' unregister myself if not previously done
            RemoveHandler myCB.PropertyChanged, propertyChanged
            Dim removedCB As clsCallBackHandler = Nothing
            _Cache.CachedCallBacks.TryRemove(myCBID, removedCB)
        End Try

        ' Items are in the order the answer enumerated them; the list stays empty if nothing
        ' usable arrived in time.
        Return result

    End Function

    ''' <summary>
    ''' Sends a user name and password and waits for an Integer answer. Returns the received value,
    ''' or 0 on timeout or when the answer is not a boxed Integer; cancellation throws from
    ''' Wait(token) after clean-up.
    ''' </summary>
    Public Function RequestPWChangeLoginAndWaitForAnswer(username As String, password As String, token As CancellationToken, Optional waitingInterval As Double = 60) As Integer Implements IViewerWebsocketSender.RequestPWChangeLoginAndWaitForAnswer
        ' Assigning Nothing to an Integer gives 0, so a timeout returns the same value as a
        ' received 0.
        Dim result As Integer = Nothing

        Dim myCB As New clsCallBackHandler()

        Dim myCBID As String = myCB.CallBackID
        _Cache.CachedCallBacks.TryAdd(myCB.CallBackID, myCB)

        Dim manualEvent As New ManualResetEventSlim()
        Dim cbFinished As Boolean = False
        Dim timedout As Boolean = False
        Dim finishTime As Date = Date.Now.AddSeconds(waitingInterval)
        Dim propertyChanged As PropertyChangedEventHandler = Nothing
        Dim elapsedHandler As ElapsedEventHandler = Nothing

        propertyChanged = New PropertyChangedEventHandler(
            Sub(sender As Object, e As PropertyChangedEventArgs)
                SyncLock manualEvent
                    If Not timedout Then
                        If e.PropertyName.Equals("ReturnValue") Then
                            Try
                                cbFinished = True
                                If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.log_information)

                                Dim returnValueObject As Object = myCB.ReturnValue
                                ' TypeOf ... Is Integer matches only a boxed Int32; a Long or a
                                ' numeric string such as "1" fails the test and leaves the result
                                ' at 0.
                                If returnValueObject Is Nothing OrElse Not TypeOf (returnValueObject) Is Integer Then Exit Sub

                                Dim returnValue As Integer = CInt(returnValueObject)
                                result = returnValue
                            Finally
                                ' trigger manual reset event
                                manualEvent.Set()
                            End Try
                        End If
                    End If
                End SyncLock
            End Sub)

        'define timer for control of request timeout
        elapsedHandler = New ElapsedEventHandler(
            Sub(sender As Object, e As ElapsedEventArgs)
                'do checks here whether overall time is not exceeded and data is received. If not trigger event with error
                SyncLock manualEvent
                    If Not cbFinished Then
                        If token.IsCancellationRequested Then
                            manualEvent.Set()
                            Exit Sub
                        End If
                        ' The deadline is checked once per tick, so the timeout is declared up to
                        ' about one second after finishTime.
                        If Date.Compare(e.SignalTime, finishTime) >= 0 Then
                            'all is cancelled: simply trigger event, proper error handling has to be added, as soon as we know what to do with this result
                            timedout = True
                            manualEvent.Set()
                        End If

                    End If
                End SyncLock
            End Sub)

        Dim myTimer As New System.Timers.Timer(1000)
        Try
            ' register event handlers
            AddHandler myTimer.Elapsed, elapsedHandler
            AddHandler myCB.PropertyChanged, propertyChanged

            Dim requestType As WebsocketMessageType = WebsocketMessageType.viewerpwchangelogin
            Dim requestString As String = modExtensions.GetEnumDescription(requestType)
            Dim infoString = String.Format(SiMon_Languages.Resources.sending_request, requestString)
            If _DebuggerVersion Then Logging.LogInfo(infoString)

            'call send function
            Dim parameter As String = $"{username}|simonsplit|{password}"
            ' The literal "simonsplit" between two "|" separates name and password; user a and
            ' password b give "a|simonsplit|b".
            SendWebsocketRequest(requestType, parameter, myCB.CallBackID, "value", Nothing)

            myTimer.Start()
            'wait for manual reset event
            manualEvent.Wait(token)
            If timedout Then
                If _DebuggerVersion Then Logging.LogInfo(String.Format(SiMon_Languages.Resources.sending_request_timed_out, requestString, waitingInterval))
            End If
        Finally
            'clean up timer and handler
            myTimer.Stop()
            RemoveHandler myTimer.Elapsed, elapsedHandler

            ' unregister myself if not previously done
            RemoveHandler myCB.PropertyChanged, propertyChanged
            Dim removedCB As clsCallBackHandler = Nothing
            ' The cache entry is removed on every exit path, as in the methods above.
            _Cache.CachedCallBacks.TryRemove(myCBID, removedCB)
        End Try

        ' 0 unless a boxed Integer arrived before the deadline.
        Return result

    End Function

    ''' <summary>
    ''' Sends a password change with an empty callback ID and returns at once; nothing here waits
    ''' for an answer.
    ''' </summary>
    Public Sub SendPasswordChange(username As String, password As String) Implements IViewerWebsocketSender.SendPasswordChange
        Dim requestType As WebsocketMessageType = WebsocketMessageType.viewerpwchange
        Dim requestString As String = modExtensions.GetEnumDescription(requestType)
        Dim infoString = String.Format(SiMon_Languages.Resources.sending_request, requestString)
        If _DebuggerVersion Then Logging.LogInfo(infoString)

        ' use static login separating value 'simonsplit' for seperation
        Dim parameter As String = $"{username}|simonsplit|{password}"
        ' An empty callback ID means no clsCallBackHandler is registered for this message.
        SendWebsocketRequest(requestType, parameter, "", "value", Nothing)

    End Sub

    ''' <summary>
    ''' Serializes and compresses the macro the same way as the export request, then sends it
    ''' without waiting.
    ''' </summary>
    Public Sub SendViewerMacro(macro As clsMacro) Implements IViewerWebsocketSender.SendViewerMacro
        Dim requestType As WebsocketMessageType = WebsocketMessageType.viewerschreibemacrocomp
        Dim requestString As String = modExtensions.GetEnumDescription(requestType)
        Dim infoString = String.Format(SiMon_Languages.Resources.sending_request, requestString)
        If _DebuggerVersion Then Logging.LogInfo(infoString)

        'call send function
        Dim parameter As String = modWebsocket.CompressString(modSerialization.Serialize(Of clsMacro)(macro))
        ' Sent with an empty callback ID, so no answer is awaited.
        SendWebsocketRequest(requestType, parameter, "", "value", Nothing)
    End Sub

    ''' <summary>
    ''' Sends the XAML request with an empty parameter and an empty callback ID; nothing here waits
    ''' for or processes an answer.
    ''' </summary>
    Public Sub RequestXamls() Implements IViewerWebsocketSender.RequestXamls
        Dim requestType As WebsocketMessageType = WebsocketMessageType.viewerrequestxamlscomp
        Dim requestString As String = modExtensions.GetEnumDescription(requestType)
        Dim infoString = String.Format(SiMon_Languages.Resources.sending_request, requestString)
        If _DebuggerVersion Then Logging.LogInfo(infoString)

        'call send function
        SendWebsocketRequest(requestType, "", "", "value", Nothing)
    End Sub

    ''' <summary>
    ''' Same send-and-return form as RequestXamls, for the host version.
    ''' </summary>
    Public Sub RequestHostVersion() Implements IViewerWebsocketSender.RequestHostVersion
        Dim requestType As WebsocketMessageType = WebsocketMessageType.viewerrequesthostversion
        Dim requestString As String = modExtensions.GetEnumDescription(requestType)
        Dim infoString = String.Format(SiMon_Languages.Resources.sending_request, requestString)
        If _DebuggerVersion Then Logging.LogInfo(infoString)

        'call send function
        SendWebsocketRequest(requestType, "", "", "value", Nothing)
    End Sub

    ''' <summary>
    ''' Runs the same callback registration, timed wait and clean-up sequence as the request methods
    ''' above, but returns no value.
    ''' </summary>
    Private Sub RequestTemplate(requestParameter As String, token As CancellationToken, Optional waitingInterval As Double = 60)
        Dim myCB As New clsCallBackHandler()

        Dim myCBID As String = myCB.CallBackID
        _Cache.CachedCallBacks.TryAdd(myCB.CallBackID, myCB)

        Dim manualEvent As New ManualResetEventSlim()
        Dim cbFinished As Boolean = False
        Dim timedout As Boolean = False
        Dim finishTime As Date = Date.Now.AddSeconds(waitingInterval)
        Dim propertyChanged As PropertyChangedEventHandler = Nothing
        Dim elapsedHandler As ElapsedEventHandler = Nothing

        propertyChanged = New PropertyChangedEventHandler(
            Sub(sender As Object, e As PropertyChangedEventArgs)
                SyncLock manualEvent
                    ' As in the other methods, a timeout already declared by the timer makes this
                    ' handler ignore the answer.
                    If Not timedout Then
                        If e.PropertyName.Equals("ReturnValue") Then
                            Try
                                cbFinished = True
                                If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.log_information)

                                Dim returnValueObject As Object = myCB.ReturnValue
                            Finally
                                ' trigger manual reset event
                                manualEvent.Set()
                            End Try
                        End If
                    End If
                End SyncLock
            End Sub)

        'define timer for control of request timeout
        elapsedHandler = New ElapsedEventHandler(
            Sub(sender As Object, e As ElapsedEventArgs)
                'do checks here whether overall time is not exceeded and data is received. If not trigger event with error
                SyncLock manualEvent
                    ' Ticks after an answer do nothing, and the shared lock keeps this check and
                    ' the answer handler from interleaving.
                    If Not cbFinished Then
                        If token.IsCancellationRequested Then
                            manualEvent.Set()
                            Exit Sub
                        End If
                        ' The first tick at or after finishTime marks the call as timed out and
                        ' releases the wait.
                        If Date.Compare(e.SignalTime, finishTime) >= 0 Then
                            'all is cancelled: simply trigger event, proper error handling has to be added, as soon as we know what to do with this result
                            timedout = True
                            manualEvent.Set()
                        End If

                    End If
                End SyncLock
            End Sub)

        ' One-second ticks bound how late the deadline or a cancellation is noticed.
        Dim myTimer As New System.Timers.Timer(1000)
        Try
            ' register event handlers
            AddHandler myTimer.Elapsed, elapsedHandler
            AddHandler myCB.PropertyChanged, propertyChanged

            Dim requestString As String = modExtensions.GetEnumDescription(WebsocketMessageType.configrequestinitconfigcomp)
            Dim infoString = String.Format(SiMon_Languages.Resources.sending_request, requestString)
            If _DebuggerVersion Then Logging.LogInfo(infoString)

            myTimer.Start()
            'wait for manual reset event
            manualEvent.Wait(token)
            If timedout Then
                If _DebuggerVersion Then Logging.LogInfo(String.Format(SiMon_Languages.Resources.sending_request_timed_out, requestString, waitingInterval))
            End If
        Finally
            'clean up timer and handler
            myTimer.Stop()
            RemoveHandler myTimer.Elapsed, elapsedHandler

            ' unregister myself if not previously done
            RemoveHandler myCB.PropertyChanged, propertyChanged
            Dim removedCB As clsCallBackHandler = Nothing
            ' The entry is removed on every exit path, matching the other waiting methods.
            _Cache.CachedCallBacks.TryRemove(myCBID, removedCB)
        End Try

    End Sub
End Class
