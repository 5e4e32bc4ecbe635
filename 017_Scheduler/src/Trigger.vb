Imports System.Windows.Forms
Imports System.Collections.Concurrent
Imports System.IO
Imports Scheduler.Classes
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler.AlvoTra


Module Trigger
	''' <summary>
	''' Manual-reset event created signalled, so any WaitOne on it returns at once until some code
	''' calls Reset; unlike an auto-reset event it does not clear itself after releasing a waiter.
	''' </summary>
	Friend MREV_EventActionDone_EV As New System.Threading.ManualResetEvent(True)
	''' <summary>
	''' Auto-reset event created unsignalled: a Set releases exactly one waiter and the event then
	''' clears itself, so a WaitOne blocks until the next Set.
	''' </summary>
	Friend AREV_EventQueued_EV As New System.Threading.AutoResetEvent(False)
	''' <summary>
	''' Set by TriggerEvalEnqueue after every enqueue. Being auto-reset, several Sets made before
	''' the evaluator waits collapse into a single wake, which loses nothing because the evaluator
	''' keeps dequeuing until both queues are empty before it waits again.
	''' </summary>
	Friend AREV_TriggerEvaluator_EV As New System.Threading.AutoResetEvent(False)

	''' <summary>
	''' StartEventThreads starts a new evaluator only when this is Nothing or the thread it refers
	''' to has ended, so repeated calls while the evaluator is alive start nothing.
	''' </summary>
	Friend EventTriggerEvalThread As Thread
	''' <summary>
	''' The last whole second passed to HandleTimeChange by the scheduler thread. InitScheduler
	''' seeds it, and SchedulerThreadProc compares it with the current second to tell a normal
	''' one-second step from a gap to replay or a clock jump to resync.
	''' </summary>
	Private gLastEventTime As DateTime

	''' <summary>
	''' Clock thread started by InitScheduler; it runs SchedulerThreadProc until gInShutDown is set.
	''' </summary>
	Friend SchedulerThread As Thread

    ''' <summary>
    ''' The timeval of the previous HandleTimeChange call; that method logs a clock change whenever
    ''' the new timeval is not exactly one second after it.
    ''' </summary>
    Private gAuditTime As DateTime
	''' <summary>
	''' Bounds the immediate-script table and the numbers of its files: once immediate_script_index
	''' reaches 50 it wraps to 0 and the table is emptied.
	''' </summary>
	Private Const MAX_VBNET_SCRIPTS = 50
	''' <summary>
	''' Maps a key "K&lt;n&gt;" to the text of an immediate "&amp;n" command so the same command
	''' text reuses its generated temp\K&lt;n&gt;.vb file; every access goes through SyncLock on its
	''' SyncRoot because scripts can be started from several threads at once.
	''' </summary>
	Private immediate_script_table As New SortedList
	''' <summary>
	''' Number for the next generated immediate-script file; starts at 1, rises by one per new
	''' command and wraps to 0, together with a table clear, at MAX_VBNET_SCRIPTS.
	''' </summary>
	Private immediate_script_index As Integer = 1

	''' <summary>
	''' Creates either evaluation queue that does not exist yet and starts the evaluator thread when
	''' none is running. Existing queues are kept, so records queued before a restart are processed
	''' by the new thread. Exceptions are logged, not thrown, so a caller cannot tell from the call
	''' whether a thread started.
	''' </summary>
	Public Sub StartEventThreads()
		Dim Restarted As Boolean = False

		Try
			Restarted = False

            Restarted = False
            ' TriggerEvalEnqueue creates the queues in the same way, so records may be queued
            ' before this runs; they simply wait until an evaluator exists.
            If (gEventTriggerEvalQueue Is Nothing) Then
                gEventTriggerEvalQueue = New ConcurrentQueue(Of clsEventTriggerEval_BASE)
            End If
            If (gEventTriggerEvalPriorityQueue Is Nothing) Then
                gEventTriggerEvalPriorityQueue = New ConcurrentQueue(Of clsEventTriggerEval_BASE)
            End If
            ' A .NET thread that has ended cannot be started again, so a dead evaluator is
            ' replaced by a new Thread object.
            If (EventTriggerEvalThread Is Nothing) Then
                Restarted = True
            Else
                If (EventTriggerEvalThread.IsAlive = False) Then
                    Restarted = True
                End If
            End If

            If Restarted Then
                EventTriggerEvalThread = New Thread(AddressOf EventTriggerEvalDequeueTh)
                ' The name carries the start time to the ten-thousandth of a second, so a
                ' replacement evaluator can be told apart from the one it replaces in thread lists
                ' and logs.
                EventTriggerEvalThread.Name = "(System)_" & Format(Now(), "dd-MMM-yyyy HH:mm:ss.ffff") & "_Event Trigger Evaluator"
                EventTriggerEvalThread.Start()
            End If

        Catch ex As Exception
			WriteMon("Error", "Error starting the EventThreads, " & ex.Message)
		End Try
	End Sub

    ''' <summary>
    ''' The evaluator thread (StartEventThreads): takes the records that TriggerEvalEnqueue queues,
    ''' the priority queue first and then one record of the normal queue at a time, and tests each
    ''' with ProcessEventTriggerEvalItem. With both queues empty it waits for
    ''' AREV_TriggerEvaluator_EV (at most a second, so a missed signal costs no more). It ends at
    ''' shut-down; as a background thread it never holds the program open.
    ''' </summary>
    Private Sub EventTriggerEvalDequeueTh()
        Dim item As clsEventTriggerEval_BASE = Nothing
        Try
            ' Runs with HSCulture so dates and numbers formatted or parsed while evaluating follow
            ' the program's culture; if either setting fails the loop still runs.
            Thread.CurrentThread.IsBackground = True
            Thread.CurrentThread.CurrentCulture = HSCulture
        Catch ex As Exception
        End Try
        Do
            Try
                ' Checked before each dequeue, so at shut-down records still in the queues are
                ' left unprocessed.
                If gInShutDown Then Exit Do
                ' Cleared before each TryDequeue so a record from the previous pass is never
                ' handed on a second time when the dequeue fails.
                item = Nothing
                ' Only one record is taken per pass, so a priority record queued while normal ones
                ' are waiting is taken on the very next pass instead of after the whole normal
                ' backlog.
                If gEventTriggerEvalPriorityQueue IsNot Nothing AndAlso gEventTriggerEvalPriorityQueue.TryDequeue(item) Then
                    ProcessEventTriggerEvalItem(item)
                ElseIf gEventTriggerEvalQueue IsNot Nothing AndAlso gEventTriggerEvalQueue.TryDequeue(item) Then
                    ProcessEventTriggerEvalItem(item)
                Else
                    AREV_TriggerEvaluator_EV.WaitOne(1000)
                End If
            Catch ex As ThreadAbortException
                ' A thread abort ends the evaluator; any other exception from one record is logged
                ' and the loop goes on with the next, so one bad record does not stop trigger
                ' evaluation.
                Exit Do
            Catch ex As Exception
                WriteMon("Error", "In the event trigger evaluator: " & ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Tests one evaluation record against the events that could react to it and queues every event
    ''' that matches. Most cases follow the same steps: fetch candidate events, skip disabled ones,
    ''' during powerfail catch-up skip those without INCLUDE_PF, require RetriggerChkOK at the
    ''' record's own time, then look for a configured main trigger of the record's type whose
    ''' TriggerTrue holds and whose group passes TriggerEval_REMAINING. The Exit For after
    ''' EventEnqueue stops at the first matching trigger, so one record queues an event at most once
    ''' per pass even when several of its main triggers fit.
    ''' </summary>
    Private Sub ProcessEventTriggerEvalItem(ByVal TrigEval As clsEventTriggerEval_BASE)
        Dim eventtype As String = ""
        Dim ev As EventClass = Nothing

        If TrigEval Is Nothing Then Exit Sub

        Try

            ' Taken before the Select so the exception handler at the end can name the record type
            ' even when the failure happens inside a case.
            eventtype = TrigEval.EventTriggerEvalType.ToString

            Select Case TrigEval.EventTriggerEvalType

                Case TRIGGER_TYPE.TYPE_DATE_DAY
                    Dim ddtold As clsEventTriggerEval_DATE_DAY = CType(TrigEval, clsEventTriggerEval_DATE_DAY)
                    Dim evlist As List(Of EventClass)
                    Dim thisT As EvTrig_DATE_DAY = Nothing

                    ' Every event with a date/day trigger is fetched; each is judged at the
                    ' record's TimeVal, the second HandleTimeChange was handling when it queued
                    ' the record.
                    evlist = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_DATE_DAY)

                    If (evlist Is Nothing) Then Exit Sub
                    If (evlist.Count < 1) Then Exit Sub

                    For Each ev In evlist
                        If ev Is Nothing Then Continue For
                        If ev.MiscCheck(evMISC.DISABLED) Then Continue For
                        ' During powerfail catch-up only events that opted in with INCLUDE_PF are
                        ' tested; the same filter appears in every case that walks an event list.
                        If (gCatchingUp And (Not ev.MiscCheck(evMISC.INCLUDE_PF))) Then Continue For

                        ' The retrigger test uses the record's TimeVal, not Now, so records
                        ' replayed during catch-up or delayed in the queue are judged at the time
                        ' they describe.
                        If ev.RetriggerChkOK(ddtold.TimeVal) Then
                            Dim etA() As EvTrig_BASE = ev.Triggers.GetAllMains
                            If etA Is Nothing Then Continue For
                            If etA.Count < 1 Then Continue For

                            For Each EBase As EvTrig_BASE In etA
                                If (EBase Is Nothing) Then Continue For
                                If (EBase.TriggerType = TRIGGER_TYPE.TYPE_DATE_DAY) Then
                                    Try
                                        ' A trigger object that is not of the expected class is
                                        ' skipped instead of aborting the whole record through the
                                        ' outer handler.
                                        thisT = CType(EBase, EvTrig_DATE_DAY)
                                    Catch ex As Exception
                                        thisT = Nothing
                                    End Try

                                    If thisT Is Nothing Then Continue For
                                    If (thisT.TriggerConfigured) Then
                                        If thisT.TriggerTrue(ddtold.TimeVal) Then
                                            ' TriggerEval_REMAINING receives this trigger's group
                                            ' ID and tests only the other members GetAllButMain
                                            ' returns for that group.
                                            If TriggerEval_REMAINING(ddtold.TimeVal, ev, thisT.TriggerGroupID) Then
                                                ' The reason text shows the record's date and time
                                                ' in the event log; the record's host, phone line
                                                ' and voice command travel with the queued event.
                                                EventEnqueue(ev, "Date/Day: " & ddtold.TimeVal.ToString, ddtold.TimeVal, ddtold.Host, ddtold.Phone_Line, ddtold.Voice_CMD)
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next


                ' Counter records carry the counter's name, and only events with a trigger on that
                ' counter are fetched.
                Case TRIGGER_TYPE.TYPE_COUNTER
                    Dim cneval As clsEventTriggerEval_COUNTER = CType(TrigEval, clsEventTriggerEval_COUNTER)
                    Dim evlist As List(Of EventClass)
                    Dim thisT As EvTrig_COUNTER = Nothing

                    evlist = EventManager.GetEventsWithCounterTrigger(cneval.CounterName)

                    ' An event list of Nothing leaves the method before the counter clearing
                    ' below; an empty list still falls through to the clearing.
                    If (evlist Is Nothing) Then Exit Sub

                    If (evlist.Count) > 0 Then
                        For Each ev In evlist
                            If ev Is Nothing Then Continue For
                            If ev.MiscCheck(evMISC.DISABLED) Then Continue For
                            If (gCatchingUp And (Not ev.MiscCheck(evMISC.INCLUDE_PF))) Then Continue For

                            If ev.RetriggerChkOK(cneval.TimeVal) Then
                                Dim etA() As EvTrig_BASE = ev.Triggers.GetAllMains
                                If etA Is Nothing Then Continue For
                                If etA.Count < 1 Then Continue For

                                For Each EBase As EvTrig_BASE In etA
                                    If (EBase Is Nothing) Then Continue For
                                    If (EBase.TriggerType = TRIGGER_TYPE.TYPE_COUNTER) Then
                                        Try
                                            thisT = CType(EBase, EvTrig_COUNTER)
                                        Catch ex As Exception
                                            thisT = Nothing
                                        End Try

                                        If thisT Is Nothing Then Continue For
                                        If thisT.TriggerConfigured Then
                                            ' The counter trigger is tested without the record's
                                            ' time, so it judges the counter's state at the moment
                                            ' of evaluation.
                                            If thisT.TriggerTrue Then
                                                If TriggerEval_REMAINING(cneval.TimeVal, ev, thisT.TriggerGroupID) Then
                                                    EventEnqueue(ev, "Counter: " & cneval.CounterName, cneval.TimeVal, cneval.Host, cneval.Phone_Line, cneval.Voice_CMD)
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If


                    'CLEAR NEW_VALUE_SET SETTINGS

                    Dim ca() As clsCOUNTER
                    Try
                        ' Runs only after all events were tested, and for every counter
                        ' GetCounters returns, not only the one named in the record, so
                        ' Clear_New_Value_Set always follows the TriggerTrue tests of this pass.
                        ca = EventManager.GetCounters()
                    Catch ex As Exception
                        ca = Nothing
                    End Try

                    If (ca Is Nothing) Then Exit Sub
                    If (ca.Count <= 0) Then Exit Sub

                    For Each clCtr As clsCOUNTER In ca
                        If (clCtr Is Nothing) Then Continue For
                        clCtr.Clear_New_Value_Set()
                    Next

                Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                    ' Device records carry the device ref, old and new value, old and new invalid
                    ' flags and the time of the change.
                    Dim dvEval As clsEventTriggerEval_DEVICE = CType(TrigEval, clsEventTriggerEval_DEVICE)
                    If (gDebug And DEBUG_EVENTS) = DEBUG_EVENTS Then
                        fDEBUG_EVENTS("ProcessEventTriggerEvalItem, device value change, ref,name: " & dvEval.dvRef.ToString & "," & DeviceName(dvEval.dvRef))
                    End If

                    Dim evlist As List(Of EventClass)
                    Dim thisT As EvTrig_DEVICE_VALUE = Nothing
                    Dim clDV As Classes.DeviceClass

                    ' Only events with a trigger on this device ref are fetched.
                    evlist = EventManager.GetEventsWithDeviceTrigger(dvEval.dvRef)

                    ' Leaving here when no event watches the device also skips the device-record
                    ' update at the end of this case.
                    If (evlist Is Nothing) Then Exit Sub
                    If (evlist.Count < 1) Then Exit Sub

                    For Each ev In evlist
                        If ev Is Nothing Then Continue For
                        If ev.MiscCheck(evMISC.DISABLED) Then Continue For
                        If (gCatchingUp And (Not ev.MiscCheck(evMISC.INCLUDE_PF))) Then Continue For

                        If ev.RetriggerChkOK(dvEval.TimeVal) Then
                            Dim etA() As EvTrig_BASE = ev.Triggers.GetAllMains
                            If etA Is Nothing Then Continue For
                            If etA.Count < 1 Then Continue For

                            For Each EBase As EvTrig_BASE In etA
                                If (EBase.TriggerType = TRIGGER_TYPE.TYPE_VALUE_CHANGE) Then
                                    Try
                                        thisT = CType(EBase, EvTrig_DEVICE_VALUE)
                                    Catch ex As Exception
                                        thisT = Nothing
                                    End Try

                                    If thisT Is Nothing Then Continue For
                                    If thisT.TriggerConfigured Then
                                        ' The trigger receives both values and both invalid flags,
                                        ' so it can test the change itself and not only the
                                        ' current value.
                                        If thisT.TriggerTrue(dvEval.dvRef, dvEval.Old_Value, dvEval.New_Value, dvEval.Old_InvalidValue, dvEval.New_InvalidValue, dvEval.TimeVal) Then
                                            If TriggerEval_REMAINING(dvEval.TimeVal, ev, thisT.TriggerGroupID) Then
                                                EventEnqueue(ev, "Device Value", dvEval.TimeVal, dvEval.Host, dvEval.Phone_Line, dvEval.Voice_CMD)
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next

                    'UPDATE INFO IN DEVICE DATABASE ********************************
                    clDV = Nothing
                    Try
                        ' DeviceListSL is keyed by "K" followed by the device ref, for example
                        ' "K123" for ref 123; a missing key leaves clDV Nothing and the update is
                        ' skipped.
                        clDV = DeviceListSL("K" & dvEval.dvRef.ToString)
                    Catch ex As Exception
                        clDV = Nothing
                    End Try
                    If clDV Is Nothing Then Exit Sub

                    ' The new value and string become the current ones only after all triggers
                    ' were tested, so during this pass TriggerEval_REMAINING and
                    ' CheckGlobalConditions, which read HSdevValue as old and NewDevValue as new,
                    ' still see the change.
                    clDV.HSdevValue = clDV.NewDevValue
                    clDV.HSdevString = clDV.NewDevString
                    ' The last-change time is taken from the record only for devices without the
                    ' ZWAVE flag; the others keep the time they already had.
                    If clDV.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.ZWAVE) = False Then clDV.HSLast_Change = dvEval.TimeVal
                    ' Cleared after the copy so the device record shows no pending change until
                    ' its next value or string change.
                    clDV.ChangedValueORString = False

                    'UPDATE INFO IN DEVICE DATABASE ******************************** END

                Case TRIGGER_TYPE.TYPE_POP_MAIL
                    fDEBUG_EVENTS("Checking POP MAIL trigger")
                    ' Mail records carry the received entry; every event with a POP mail trigger
                    ' is tested against it.
                    Dim ppEval As clsEventTriggerEval_EMAIL = CType(TrigEval, clsEventTriggerEval_EMAIL)
                    Dim evlist As List(Of EventClass)
                    Dim thisT As EvTrig_EMAIL = Nothing

                    evlist = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_POP_MAIL)

                    If (evlist Is Nothing) Then Exit Sub
                    If (evlist.Count < 1) Then Exit Sub

                    For Each ev In evlist
                        If ev Is Nothing Then Continue For
                        If ev.MiscCheck(evMISC.DISABLED) Then Continue For
                        If (gCatchingUp And (Not ev.MiscCheck(evMISC.INCLUDE_PF))) Then Continue For

                        If ev.RetriggerChkOK(ppEval.TimeVal) Then
                            Dim elT As List(Of EvTrig_BASE)
                            ' Here the candidate triggers come from GetAllOf with the mail type
                            ' rather than from GetAllMains as in the other cases.
                            elT = ev.Triggers.GetAllOf(TRIGGER_TYPE.TYPE_POP_MAIL)

                            If (elT Is Nothing) Then Continue For
                            If (elT.Count < 1) Then Continue For

                            For Each EBase As EvTrig_BASE In elT
                                If EBase Is Nothing Then Continue For
                                If (EBase.TriggerType = TRIGGER_TYPE.TYPE_POP_MAIL) Then
                                    Try
                                        thisT = CType(EBase, EvTrig_EMAIL)
                                    Catch ex As Exception
                                        thisT = Nothing
                                    End Try

                                    If thisT Is Nothing Then Continue For
                                    If (thisT.TriggerConfigured) Then
                                        ' TriggerTrue receives the mail entry and the time, so the
                                        ' test is made on that one message.
                                        If thisT.TriggerTrue(ppEval.mEntry, ppEval.TimeVal) Then
                                            ' If the group holds another POP mail member besides
                                            ' this main trigger, TriggerEval_REMAINING returns
                                            ' False for it and the event is not queued.
                                            If TriggerEval_REMAINING(ppEval.TimeVal, ev, thisT.TriggerGroupID) Then
                                                EventEnqueue(ev, "E-Mail Received", ppEval.TimeVal, ppEval.Host, ppEval.Phone_Line, ppEval.Voice_CMD)
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                        End If

                    Next
                    fDEBUG_EVENTS("Done Checking POP MAIL trigger")

                Case TRIGGER_TYPE.TYPE_MANUAL
                    ' A manual record names one event by ref; it is queued directly, without the
                    ' disabled, catch-up, retrigger or trigger-group tests the other cases make.
                    Dim mnEval As clsEventTriggerEval_MANUAL = CType(TrigEval, clsEventTriggerEval_MANUAL)

                    ev = Nothing
                    Try
                        ev = EventManager.GetEvent(mnEval.evRef)
                    Catch ex As Exception
                        ev = Nothing
                    End Try

                    If ev Is Nothing Then Exit Sub

                    ' force_retrigger keeps its default False here, so RetriggerChkOK is applied
                    ' later on ProcessEventItem's non-threaded path only.
                    EventEnqueue(ev, "Manually Triggered", mnEval.TimeVal, mnEval.Host, mnEval.Phone_Line, mnEval.Voice_CMD)

                Case TRIGGER_TYPE.TYPE_PLUGIN
                    ' A plugin record names one event through PlugTrigger.evRef, so only that
                    ' event is tested.
                    Dim plEval As clsEventTriggerEval_PLUGIN = CType(TrigEval, clsEventTriggerEval_PLUGIN)
                    Dim thisT As EvTrig_PLUGIN = Nothing
                    ev = Nothing

                    Try
                        ev = EventManager.GetEvent(plEval.PlugTrigger.evRef)
                    Catch ex As Exception
                        ev = Nothing
                    End Try

                    If ev Is Nothing Then Exit Sub

                    If (ev.MiscCheck(evMISC.DISABLED)) Then Exit Sub
                    If (gCatchingUp = True And ev.MiscCheck(evMISC.INCLUDE_PF) = False) Then Exit Sub

                    If ev.RetriggerChkOK(plEval.TimeVal) Then
                        Dim etA() As EvTrig_BASE = ev.Triggers.GetAllMains
                        If etA Is Nothing Then Exit Sub
                        If etA.Count < 1 Then Exit Sub

                        For Each EBase As EvTrig_BASE In etA
                            If EBase Is Nothing Then Continue For
                            If (EBase.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN) Then
                                Try
                                    thisT = CType(EBase, EvTrig_PLUGIN)
                                Catch ex As Exception
                                    thisT = Nothing
                                End Try

                                If thisT Is Nothing Then Continue For

                                ' A plugin trigger matches when its UID, TANumber and SubTANumber
                                ' equal the record's and it is configured; no TriggerTrue call is
                                ' made for the main trigger, the record itself stands for the
                                ' trigger having fired.
                                If (thisT.mvarTI.UID = plEval.PlugTrigger.UID) AndAlso _
                                        (thisT.mvarTI.TANumber = plEval.PlugTrigger.TANumber) AndAlso _
                                       (thisT.mvarTI.SubTANumber = plEval.PlugTrigger.SubTANumber) AndAlso _
                                        (thisT.TriggerConfigured) Then

                                    If TriggerEval_REMAINING(plEval.TimeVal, ev, thisT.TriggerGroupID) Then
                                        ' The reason shows the plugin name and, when the instance
                                        ' is not blank, ", Inst=" followed by the instance.
                                        EventEnqueue(ev, "Trigger from Plugin: " & thisT.pi_Name & IIf(String.IsNullOrEmpty(thisT.pi_Instance.Trim), "", ", Inst=" & thisT.pi_Instance), plEval.TimeVal, plEval.Host, plEval.Phone_Line, plEval.Voice_CMD)
                                        Exit For
                                    End If
                                End If
                            End If
                        Next

                    End If

                ' A TYPE_TIMER record (a timer action changed the timer) tests the timer triggers
                ' on that timer at once; the TYPE_TIME pass below tests every timer trigger each
                ' second.
                Case TRIGGER_TYPE.TYPE_TIMER
                    Dim tmEval As clsEventTriggerEval_TIMER = CType(TrigEval, clsEventTriggerEval_TIMER)
                    ' Unlike the other cases an empty list is not checked separately; the loop
                    ' simply runs zero times.
                    Dim evlist As List(Of EventClass) = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_TIMER)
                    If (evlist Is Nothing) Then Exit Sub
                    For Each ev In evlist
                        If ev Is Nothing Then Continue For
                        If ev.MiscCheck(evMISC.DISABLED) Then Continue For
                        If (gCatchingUp And (Not ev.MiscCheck(evMISC.INCLUDE_PF))) Then Continue For
                        If Not ev.RetriggerChkOK(tmEval.TimeVal) Then Continue For
                        Dim etA() As EvTrig_BASE = ev.Triggers.GetAllMains
                        If etA Is Nothing Then Continue For
                        For Each EBase As EvTrig_BASE In etA
                            ' TryCast yields Nothing for triggers of any other class and for
                            ' Nothing entries, so no TriggerType test is needed here.
                            Dim tmT As EvTrig_TIMER = TryCast(EBase, EvTrig_TIMER)
                            If tmT Is Nothing Then Continue For
                            ' Timer names match when equal after trimming, ignoring case; a record
                            ' without a name compares as the empty string. Example: trigger "
                            ' Porch " and record "porch" match.
                            If Not String.Equals(tmT.TimerName.Trim, If(tmEval.TimerName, "").Trim, StringComparison.OrdinalIgnoreCase) Then Continue For
                            ' AndAlso keeps TriggerTrue and TriggerEval_REMAINING from running
                            ' once an earlier test fails.
                            If tmT.TriggerConfigured AndAlso tmT.TriggerTrue(tmEval.TimeVal) AndAlso TriggerEval_REMAINING(tmEval.TimeVal, ev, tmT.TriggerGroupID) Then
                                EventEnqueue(ev, "Timer: " & tmT.TimerName, tmEval.TimeVal, tmEval.Host, tmEval.Phone_Line, tmEval.Voice_CMD)
                                Exit For
                            End If
                        Next
                    Next
                ' A TIME record drives four passes in turn: time-of-day triggers, recurring
                ' triggers, timer triggers, then device-value triggers marked as time triggers.
                ' The passes are independent, so an event with triggers of several of these kinds
                ' is tested again in each later pass for the same second.
                Case TRIGGER_TYPE.TYPE_TIME
                    Dim timeevaltimer As clsEventTriggerEval_TIME = CType(TrigEval, clsEventTriggerEval_TIME)
                    Dim evlist As List(Of EventClass)
                    Dim thisT As EvTrig_TIME = Nothing
                    Dim etA() As EvTrig_BASE

                    ' Unlike most other cases, a missing or empty list does not leave the method
                    ' here, since the later passes must still run.
                    evlist = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_TIME)

                    If (evlist IsNot Nothing) Then
                        If (evlist.Count) >= 1 Then
                            For Each ev In evlist
                                If ev Is Nothing Then Continue For
                                If ev.MiscCheck(evMISC.DISABLED) Then Continue For
                                If (gCatchingUp And (Not ev.MiscCheck(evMISC.INCLUDE_PF))) Then Continue For

                                If ev.RetriggerChkOK(timeevaltimer.TimeVal) Then
                                    etA = ev.Triggers.GetAllMains
                                    If etA IsNot Nothing Then
                                        If etA.Count >= 1 Then
                                            For Each EBase As EvTrig_BASE In etA
                                                If EBase IsNot Nothing Then
                                                    If (EBase.TriggerType = TRIGGER_TYPE.TYPE_TIME) Then
                                                        Try
                                                            thisT = CType(EBase, EvTrig_TIME)
                                                        Catch ex As Exception
                                                            thisT = Nothing
                                                        End Try

                                                        If thisT IsNot Nothing Then
                                                            If thisT.TriggerConfigured Then
                                                                If thisT.TriggerTrue(timeevaltimer.TimeVal) Then
                                                                    If TriggerEval_REMAINING(timeevaltimer.TimeVal, ev, thisT.TriggerGroupID) Then
                                                                        ' The reason shows only the time of day of the
                                                                        ' record, for example 14:30:00.
                                                                        EventEnqueue(ev, "Time of Day Trigger: " & timeevaltimer.TimeVal.TimeOfDay.ToString, timeevaltimer.TimeVal, timeevaltimer.Host, timeevaltimer.Phone_Line, timeevaltimer.Voice_CMD)
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If


                    ' The same record cast again; all four passes share its TimeVal, host, phone
                    ' line and voice command.
                    Dim RecurEvalTime As clsEventTriggerEval_TIME = CType(TrigEval, clsEventTriggerEval_TIME)
                    Dim Brecur As EvTrig_RECURRING
                    evlist = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_RECURRING)

                    If (evlist IsNot Nothing) Then
                        If (evlist.Count) >= 1 Then
                            For Each ev In evlist
                                If ev Is Nothing Then Continue For
                                If ev.MiscCheck(evMISC.DISABLED) Then Continue For
                                If (gCatchingUp And (Not ev.MiscCheck(evMISC.INCLUDE_PF))) Then Continue For

                                If ev.RetriggerChkOK(RecurEvalTime.TimeVal) Then
                                    etA = ev.Triggers.GetAllMains
                                    If etA IsNot Nothing Then
                                        If etA.Count >= 1 Then
                                            For Each EBase As EvTrig_BASE In etA
                                                If EBase IsNot Nothing Then
                                                    If (EBase.TriggerType = TRIGGER_TYPE.TYPE_RECURRING) Then
                                                        Try
                                                            Brecur = CType(EBase, EvTrig_RECURRING)
                                                        Catch ex As Exception
                                                            Brecur = Nothing
                                                        End Try

                                                        If Brecur IsNot Nothing Then
                                                            If Brecur.TriggerConfigured Then
                                                                ' Recurring triggers are judged by time only; when a
                                                                ' recurring trigger is a non-main member of a group,
                                                                ' TriggerEval_REMAINING returns False for it.
                                                                If Brecur.TriggerTrue(RecurEvalTime.TimeVal) Then
                                                                    If TriggerEval_REMAINING(RecurEvalTime.TimeVal, ev, Brecur.TriggerGroupID) Then
                                                                        EventEnqueue(ev, "Recurring Trigger: " & RecurEvalTime.TimeVal.TimeOfDay.ToString, RecurEvalTime.TimeVal, RecurEvalTime.Host, RecurEvalTime.Phone_Line, RecurEvalTime.Voice_CMD)
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If

                    Dim TimerEval As clsEventTriggerEval_TIME = CType(TrigEval, clsEventTriggerEval_TIME)
                    Dim Btimer As EvTrig_TIMER = Nothing
                    ' Timer triggers are tested here at the second's TimeVal; unlike the
                    ' TYPE_TIMER case, the reason text shows the time of day rather than the
                    ' timer's name.
                    evlist = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_TIMER)

                    If (evlist IsNot Nothing) Then
                        If (evlist.Count) >= 1 Then
                            For Each ev In evlist
                                If ev Is Nothing Then Continue For
                                If ev.MiscCheck(evMISC.DISABLED) Then Continue For
                                If (gCatchingUp And (Not ev.MiscCheck(evMISC.INCLUDE_PF))) Then Continue For

                                If ev.RetriggerChkOK(TimerEval.TimeVal) Then
                                    etA = ev.Triggers.GetAllMains
                                    If etA IsNot Nothing Then
                                        If etA.Count >= 1 Then
                                            For Each EBase As EvTrig_BASE In etA
                                                If EBase IsNot Nothing Then
                                                    If (EBase.TriggerType = TRIGGER_TYPE.TYPE_TIMER) Then
                                                        Try
                                                            Btimer = CType(EBase, EvTrig_TIMER)
                                                        Catch ex As Exception
                                                            Btimer = Nothing
                                                        End Try

                                                        If Btimer IsNot Nothing Then
                                                            If Btimer.TriggerConfigured Then
                                                                If Btimer.TriggerTrue(TimerEval.TimeVal) Then
                                                                    If TriggerEval_REMAINING(TimerEval.TimeVal, ev, Btimer.TriggerGroupID) Then
                                                                        EventEnqueue(ev, "Timer Trigger: " & TimerEval.TimeVal.TimeOfDay.ToString, TimerEval.TimeVal, TimerEval.Host, TimerEval.Phone_Line, TimerEval.Voice_CMD)
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If

                    'given that time defines the trigger, we should ensure several things:
                    '1. if the trigger time is exactly on the minute (not period) then
                    'we should always evaluate devices set to 'value' on the even minute
                    'just to make sure that they don't change at the START of a minute
                    evlist = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_VALUE_CHANGE)
                    ' This is the last pass, so leaving here with no value-change events skips
                    ' nothing else.
                    If evlist Is Nothing Then Exit Sub
                    If evlist.Count < 1 Then Exit Sub

                    ' One device record is built from the time record's context; its device ref
                    ' and values are filled in again for each trigger tested below.
                    Dim devev As New clsEventTriggerEval_DEVICE
                    devev.Voice_CMD = TrigEval.Voice_CMD
                    devev.Phone_Line = TrigEval.Phone_Line
                    devev.TimeVal = TrigEval.TimeVal
                    devev.Host = TrigEval.Host

                    Dim thisDV As EvTrig_DEVICE_VALUE = Nothing

                    For Each ev In evlist
                        If ev Is Nothing Then Continue For
                        If ev.MiscCheck(evMISC.DISABLED) Then Continue For
                        If (gCatchingUp And (Not ev.MiscCheck(evMISC.INCLUDE_PF))) Then Continue For

                        If ev.RetriggerChkOK(devev.TimeVal) Then
                            etA = ev.Triggers.GetAllMains
                            If etA Is Nothing Then Continue For
                            If etA.Count < 1 Then Continue For

                            For Each EBase As EvTrig_BASE In etA
                                If (EBase.TriggerType = TRIGGER_TYPE.TYPE_VALUE_CHANGE) Then
                                    Try
                                        thisDV = CType(EBase, EvTrig_DEVICE_VALUE)
                                    Catch ex As Exception
                                        thisDV = Nothing
                                    End Try
                                    If thisDV Is Nothing Then Continue For
                                    If thisDV.TriggerConfigured Then
                                        ' Only device triggers marked IsTimeTrigger take part. Old
                                        ' and new value are both set to the device's current value
                                        ' from GetDeviceValue, for example 75 and 75, so the
                                        ' trigger sees the present value with no change; the
                                        ' invalid flags are not set here and keep what the new
                                        ' record starts with.
                                        If thisDV.IsTimeTrigger Then
                                            devev.dvRef = thisDV.ev_trig_dvRef
                                            devev.Old_Value = GetDeviceValue(thisDV.ev_trig_dvRef)
                                            devev.New_Value = devev.Old_Value
                                            If thisDV.TriggerTrue(devev.dvRef, devev.Old_Value, devev.New_Value, devev.Old_InvalidValue, devev.New_InvalidValue, devev.TimeVal) Then
                                                If TriggerEval_REMAINING(devev.TimeVal, ev, thisDV.TriggerGroupID) Then
                                                    ' The reason is the same "Device Value" text a real
                                                    ' value change writes, so the log does not tell the
                                                    ' two apart.
                                                    EventEnqueue(ev, "Device Value", devev.TimeVal, devev.Host, devev.Phone_Line, devev.Voice_CMD)
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next

                Case TRIGGER_TYPE.TYPE_VOICE_REC
                    ' Voice recognition records carry the phrase, voice command, recognition ID,
                    ' host, source and phone line, all passed to TriggerTrue.
                    Dim vrEval As clsEventTriggerEval_VOICEREC = CType(TrigEval, clsEventTriggerEval_VOICEREC)
                    Dim evlist As List(Of EventClass)
                    Dim thisT As EvTrig_VOICE_REC = Nothing

                    evlist = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_VOICE_REC)

                    If (evlist Is Nothing) Then Exit Sub
                    If (evlist.Count < 1) Then Exit Sub

                    For Each ev In evlist
                        If ev Is Nothing Then Continue For
                        If (gCatchingUp And (Not ev.MiscCheck(evMISC.INCLUDE_PF))) Then Continue For
                        If ev.MiscCheck(evMISC.DISABLED) Then Continue For

                        If ev.RetriggerChkOK(vrEval.TimeVal) Then
                            Dim etA() As EvTrig_BASE = ev.Triggers.GetAllMains
                            If etA Is Nothing Then Continue For
                            If etA.Count < 1 Then Continue For

                            For Each EBase As EvTrig_BASE In etA
                                If EBase Is Nothing Then Continue For
                                If (EBase.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC) Then
                                    Try
                                        thisT = CType(EBase, EvTrig_VOICE_REC)
                                    Catch ex As Exception
                                        thisT = Nothing
                                    End Try

                                    If thisT Is Nothing Then Continue For
                                    If (thisT.TriggerConfigured) Then
                                        If thisT.TriggerTrue(vrEval.Phrase, vrEval.Voice_CMD, vrEval.RecID, vrEval.Host, vrEval.VRFrom, vrEval.Phone_Line) Then
                                            If TriggerEval_REMAINING(vrEval.TimeVal, ev, thisT.TriggerGroupID) Then
                                                EventEnqueue(ev, "Voice Rec: " & vrEval.RecID.ToString, vrEval.TimeVal, vrEval.Host, vrEval.Phone_Line, vrEval.Voice_CMD)
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                        End If

                    Next

                ' Record types without a case only produce a debug line and queue nothing.
                Case Else
                    fDEBUG_EVENTS("ProcessEventTriggerEvalItem - Type not yet handled (CASE ELSE): " & eventtype)
            End Select

        Catch ex As Exception
            ' An exception ends processing of this one record only; it is logged with the record
            ' type and the evaluator loop moves on.
            WriteMon("Error", "Exception evaluating event trigger data (" & eventtype & "): " & ex.Message)
            fDEBUG_EVENTS("Exception evaluating event trigger data (" & eventtype & "): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tests whether the rest of a trigger group holds, so a main trigger that fired leads to an
    ''' event run only together with the group's other members. Returns False for a missing event or
    ''' a negative group, True when GetAllButMain gives nothing, and otherwise False as soon as one
    ''' member fails. Manual, POP mail, recurring and voice recognition members always return False,
    ''' so such a member blocks its group whenever it is not the main trigger. An exception while
    ''' testing a member is caught and the loop goes on with the next member.
    ''' </summary>
    Public Function TriggerEval_REMAINING(ByVal TimeVal As DateTime, ByRef ev As EventClass, ByVal TriggerGroup As Short) As Boolean
        Dim etA() As EvTrig_BASE

        If ev Is Nothing Then Return (False)
        If TriggerGroup < 0 Then Return (False)

        etA = ev.Triggers.GetAllButMain(TriggerGroup)
        If etA Is Nothing Then Return (True)
        If etA.Length < 1 Then Return (True)

        For Each EBase As EvTrig_BASE In etA
            If (EBase Is Nothing) Then Continue For
            Try
                Select Case EBase.TriggerType
                    Case TRIGGER_TYPE.TYPE_MOON_PHASE
                        ' Moon phase, date/day, time and timer members are judged at the given
                        ' TimeVal, which is the time of the record being evaluated, not Now.
                        If (CType(EBase, EvTrig_MOON_PHASE).TriggerTrue(TimeVal) = False) Then Return (False)
                    Case TRIGGER_TYPE.TYPE_DATE_DAY
                        If (CType(EBase, EvTrig_DATE_DAY).TriggerTrue(TimeVal) = False) Then Return (False)
                    Case TRIGGER_TYPE.TYPE_COUNTER
                        Dim tcounter As EvTrig_COUNTER = DirectCast(EBase, EvTrig_COUNTER)
                        ' A counter member passes only when it reports conditions for
                        ' TYPE_UNDEFINED and its TriggerTrue holds; a counter without conditions
                        ' fails the group.
                        If tcounter.HasConditions(TRIGGER_TYPE.TYPE_UNDEFINED) Then
                            If (tcounter.TriggerTrue = False) Then Return (False)
                        Else
                            Return (False)
                        End If
                    Case TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS
                        If (CType(EBase, EvTrig_GLOBAL_CONDITIONS).TriggerTrue(ev, TimeVal) = False) Then Return (False)
                    Case TRIGGER_TYPE.TYPE_MANUAL
                        'if there is a manual trigger and a delayed event is created for this event in a subsequent event action, we get into
                        'a problem evaluating this trigger -- we need to make sure that we don't fire in that case, so by returning false,
                        'we effectively 'exclude' manual triggers from running from this point in the code. Calls to run manual triggers from
                        'here will go directly to trigger event local.
                        Return False
                    Case TRIGGER_TYPE.TYPE_PLUGIN
                        Dim tplug As EvTrig_PLUGIN = CType(EBase, EvTrig_PLUGIN)
                        ' A plugin member is tested with its own stored trigger info, since no
                        ' plugin record is at hand here.
                        If tplug.TriggerTrue(tplug.mvarTI) = False Then Return (False)
                    Case TRIGGER_TYPE.TYPE_POP_MAIL
                        Return False
                    Case TRIGGER_TYPE.TYPE_RECURRING
                        Return False
                    Case TRIGGER_TYPE.TYPE_TIME
                        If (CType(EBase, EvTrig_TIME).TriggerTrue(TimeVal) = False) Then Return (False)
                    Case TRIGGER_TYPE.TYPE_TIMER
                        If (CType(EBase, EvTrig_TIMER).TriggerTrue(TimeVal) = False) Then Return (False)
                    Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                        Dim tdev As EvTrig_DEVICE_VALUE = CType(EBase, EvTrig_DEVICE_VALUE)
                        ' For a fixed device the current entry in DeviceListSL supplies the old
                        ' value (HSdevValue), new value (NewDevValue) and both invalid flags; a
                        ' device missing from the list fails the group. With AnyDevice set, zero
                        ' values and False flags are passed with the trigger's own ref.
                        If (tdev.AnyDevice = False) Then
                            Dim clsDV As DeviceClass = Nothing
                            Try
                                clsDV = CType(DeviceListSL.Item("K" & tdev.ev_trig_dvRef), DeviceClass)
                            Catch ex As Exception
                                clsDV = Nothing
                            End Try
                            If clsDV Is Nothing Then
                                Return False
                            Else
                                If (tdev.TriggerTrue(clsDV.HSRef, clsDV.HSdevValue, clsDV.NewDevValue, clsDV.InvalidValue, clsDV.NEW_InvalidValue, TimeVal) = False) Then Return (False)
                            End If
                        Else
                            If (tdev.TriggerTrue(tdev.ev_trig_dvRef, 0, 0, False, False, TimeVal) = False) Then Return (False)
                        End If
                    Case TRIGGER_TYPE.TYPE_VOICE_REC
                        Return False
                End Select
            Catch ex As Exception

            End Try
        Next

        ' Reached only when no member returned False.
        Return (True)

    End Function

    ''' <summary>
    ''' Tests the conditions attached to the event's group rather than to the event itself.
    ''' Conditions are read in GetAll order and split into runs of equal TriggerGroupID: every
    ''' tested member of a run must hold, and the first run that holds makes the result True.
    ''' Example: [g0 A true, g0 B false, g1 C true] gives A passes, B fails run 0, C opens run 1 and
    ''' passes, result True; with A and B both true the method returns True on reaching C without
    ''' testing it. Members of one group that are not adjacent form separate runs.
    ''' </summary>
    Public Function CheckGlobalConditions(ByRef ev As EventClass, ByVal timeval As Date) As Boolean
        Dim etA() As EvTrig_BASE = Nothing
        Dim EBase As EvTrig_BASE = Nothing
        Dim GC_LastGC As Boolean = False
        Dim GC_LastGroupID As Short = -1

        If ev Is Nothing Then Return (False)
        ' An event outside any group has no group conditions to meet.
        If ev.EvGroup Is Nothing Then Return (True)

        Dim evG As EventGroup = ev.EvGroup

        Try

            If evG.GlobalConditions Is Nothing Then
                ' A group without a conditions collection gets an empty one, which passes at once.
                evG.GlobalConditions = New clsTriggersInEvent(-1)
            End If
            If evG.GlobalConditions.Count = 0 Then Return (True)
            ' Times before 1 January 2000, the default Date among them, fail every group that has
            ' conditions.
            If timeval.Date < #1/1/2000# Then
                Return (False)
            End If
            If timeval = Nothing Then Return (False)
            ' GetAll is read once; the runs below depend on its order.
            etA = evG.GlobalConditions.GetAll

            If etA Is Nothing Then
                Return (True)
            End If
            If etA.Count < 1 Then Return (True)

            For Each EBase In etA
                If (EBase Is Nothing) Then Continue For
                ' GC_LastGC holds whether the current run is still true. A new group ID ends the
                ' run: if it held, the method returns True, otherwise a new run starts and counts
                ' as true until one of its members fails.
                If (EBase.TriggerGroupID <> GC_LastGroupID) Then
                    If GC_LastGC Then
                        Return (True)
                    Else
                        GC_LastGroupID = EBase.TriggerGroupID
                        GC_LastGC = True
                    End If
                Else
                    ' Once a run has failed, its remaining members are skipped without being
                    ' tested.
                    If (GC_LastGC = False) Then Continue For
                End If

                Try
                    ' A member is tested only when HasConditions reports conditions and its
                    ' Condition flag is set; other members leave the run's result unchanged. A
                    ' member whose cast or test throws also leaves it unchanged, since the
                    ' exception is caught and ignored.
                    Select Case EBase.TriggerType
                        Case TRIGGER_TYPE.TYPE_COUNTER
                            Dim tcounter As EvTrig_COUNTER = DirectCast(EBase, EvTrig_COUNTER)
                            If tcounter.HasConditions(TRIGGER_TYPE.TYPE_UNDEFINED) Then
                                If tcounter.Condition Then
                                    If tcounter.TriggerTrue = False Then GC_LastGC = False
                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_DATE_DAY
                            Dim tdate As EvTrig_DATE_DAY = DirectCast(EBase, EvTrig_DATE_DAY)
                            If tdate.HasConditions(TRIGGER_TYPE.TYPE_UNDEFINED) Then
                                If tdate.Condition Then
                                    If tdate.TriggerTrue(timeval) = False Then GC_LastGC = False
                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_MOON_PHASE
                            Dim tmoon As EvTrig_MOON_PHASE = DirectCast(EBase, EvTrig_MOON_PHASE)
                            If tmoon.HasConditions(TRIGGER_TYPE.TYPE_UNDEFINED) Then
                                If tmoon.Condition Then
                                    If tmoon.TriggerTrue(timeval) = False Then GC_LastGC = False
                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_PLUGIN
                            Dim tplugin As EvTrig_PLUGIN = DirectCast(EBase, EvTrig_PLUGIN)
                            ' Plugin members are asked for conditions of their own PlugTriggerType
                            ' rather than TYPE_UNDEFINED.
                            If tplugin.HasConditions(tplugin.PlugTriggerType) Then
                                If tplugin.Condition Then
                                    ' A plugin condition with evRef -1 is given this event's ref
                                    ' before TriggerTrue and keeps it afterwards.
                                    If tplugin.evRef = -1 Then tplugin.evRef = ev.evRef
                                    If (tplugin.TriggerTrue(tplugin.mvarTI) = False) Then
                                        GC_LastGC = False
                                    End If
                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_TIME
                            Dim ttime As EvTrig_TIME = DirectCast(EBase, EvTrig_TIME)
                            If ttime.HasConditions(TRIGGER_TYPE.TYPE_UNDEFINED) Then
                                If ttime.Condition Then
                                    ' The time condition's evRef is overwritten with this event's
                                    ' ref on every test, so a group condition checked for several
                                    ' events carries the ref of whichever event was checked last.
                                    ttime.evRef = ev.evRef
                                    If ttime.TriggerTrue(timeval) = False Then
                                        GC_LastGC = False
                                    End If
                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_TIMER
                            Dim ttime As EvTrig_TIMER = DirectCast(EBase, EvTrig_TIMER)
                            If ttime.HasConditions(TRIGGER_TYPE.TYPE_UNDEFINED) Then
                                If ttime.Condition Then
                                    If ttime.TriggerTrue(timeval) = False Then
                                        GC_LastGC = False
                                    End If
                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                            Dim tdev As EvTrig_DEVICE_VALUE = DirectCast(EBase, EvTrig_DEVICE_VALUE)
                            If tdev.HasConditions(TRIGGER_TYPE.TYPE_UNDEFINED) Then
                                If tdev.Condition Then
                                    If (tdev.AnyDevice = False) Then
                                        Dim clsDV As DeviceClass = Nothing
                                        Try
                                            ' The device entry is looked up by "K" plus the ref; a
                                            ' missing device fails the run, and the current
                                            ' HSdevValue and NewDevValue act as old and new
                                            ' values.
                                            clsDV = CType(DeviceListSL.Item("K" & tdev.ev_trig_dvRef.ToString), DeviceClass)
                                        Catch ex As Exception
                                            clsDV = Nothing
                                        End Try
                                        If clsDV Is Nothing Then
                                            GC_LastGC = False
                                        Else
                                            If (tdev.TriggerTrue(clsDV.HSRef, clsDV.HSdevValue, clsDV.NewDevValue, clsDV.InvalidValue, clsDV.NEW_InvalidValue, timeval) = False) Then GC_LastGC = False
                                        End If
                                    Else
                                        If tdev.TriggerTrue(tdev.ev_trig_dvRef, Nothing, Nothing, False, False, timeval) = False Then
                                            GC_LastGC = False
                                        End If
                                    End If
                                End If
                            End If
                    End Select
                Catch ex As Exception

                End Try
            Next
            ' Reached when the list ends inside a run; True only if that last run held.
            If GC_LastGC Then Return (True)

            Return (False)

        Catch ex As Exception
            ' Any other exception is logged with the event's name and the conditions count as
            ' failed.
            WriteMon("Error", "Exception checking the group conditions for event " & EventName(ev) & ": " & ex.Message)
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Runs one queued event, on a thread-pool thread for normal events or directly inside
    ''' EventEnqueue for priority ones. It fetches the event again by ref, since it may have been
    ''' deleted after being queued, refuses events with no actions of their own or of their group,
    ''' and does nothing while gStartingUp is set. Events EventContainsWaitAction reports run on a
    ''' dedicated named thread; others run on the current thread, and only if force_retrigger is set
    ''' or RetriggerChkOK allows.
    ''' </summary>
    Public Sub ProcessEventItem(ByVal ei As EventItem)
        Dim ev As EventClass
        Dim evname As String = ei.event_name

        Try
            ev = EventManager.GetEvent(ei.evref)
        Catch ex As Exception
            ev = Nothing
            ' Only an exception from GetEvent gives this warning; a plain Nothing result leaves
            ' silently.
            WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", it was deleted")
        End Try

        If ev Is Nothing Then Exit Sub

        If ev.Actions Is Nothing Then
            ' A missing action collection is replaced by an empty one keyed to the event's ref so
            ' the counts below can be read.
            ev.Actions = New clsActionsInEvent(ev.evRef)
        End If

        If ev.EvGroup Is Nothing Then
            If ev.Actions.Count < 1 Then
                WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", there are no actions.")
                Exit Sub
            End If
        Else
            If ev.EvGroup.GlobalActions Is Nothing Then
                ev.EvGroup.GlobalActions = New clsActionsInEvent(-1)
            End If
            ' The event's own actions and the group's global actions are counted together; the
            ' event is refused only when both are empty.
            If ev.Actions.Count + ev.EvGroup.GlobalActions.Count < 1 Then
                WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", there are no actions.")
                Exit Sub
            End If
        End If

        ' This test comes after the action checks, so warnings about events without actions are
        ' still written during start-up.
        If gStartingUp Then Exit Sub

        Dim eho As New EventHandlerObject(ei.t_time, "", ei.host, ei.voice_command, ei.Phone_Line)
        eho.evToRun = ev

        ' The threaded path does not call RetriggerChkOK; only the inline path below applies it.
        If EventContainsWaitAction(ei) Then
            Try
                Dim th As New Thread(AddressOf eho.EventProcess)
                ' The thread's name is also its key in gEventThreads, and EventProcess removes
                ' that key by the current thread's name when the run ends. If Add throws, for
                ' example on a duplicate name, the error is logged and the thread still starts.
                th.Name = "Event_" & GTS() & "_" & ev.Name
                SyncLock gEventThreadsLock
                    Try
                        gEventThreads.Add(th.Name, th)
                    Catch ex As Exception
                        WriteMon("Error", evname & " In ProcessEventItem: " & ex.Message)
                    End Try
                End SyncLock
                th.Priority = ThreadPriority.Normal
                th.Start()
            Catch ex As Exception
                WriteMon("Error", "In ProcessEventItem, threading event: " & ex.Message)
            End Try
        Else
            Try
                ' Or does not short-circuit, so RetriggerChkOK is still called when
                ' force_retrigger is True; its result then does not matter.
                If ei.force_retrigger Or ev.RetriggerChkOK(ei.t_time) Then
                    eho.EventProcess()
                End If
            Catch ex As Exception
                WriteMon("Error", "In ProcessEventItem, processing event: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Queues one event run. Priority events run synchronously on the caller's thread, which during
    ''' trigger evaluation is the evaluator itself, so no further record is evaluated until their
    ''' actions finish, unless the event has a wait action and ProcessEventItem hands it to a new
    ''' thread. Other events go to the thread pool and the call returns at once. Nothing is queued
    ''' while gEnableEventProcessing is False.
    ''' </summary>
    Public Sub EventEnqueue(ByRef ev As EventClass, _
                                 ByVal reason As String, _
                                 ByVal ref_time As DateTime, _
                                 ByVal host As String, _
                                 ByVal Phone_Line As Integer, _
                                 ByVal voice_command As String, _
                                 Optional ByVal force_retrigger As Boolean = False)
        Dim ei As EventItem

        If Not gEnableEventProcessing Then Exit Sub

        ' Debug output only: logs how many worker threads the pool has free.
        If (gDebug And DEBUG_EVENTS) <> 0 Then
            Dim workers, completionPorts As Integer
            ThreadPool.GetAvailableThreads(workers, completionPorts)
            fDEBUG_EVENTS("Available threads for events: " & workers.ToString)
        End If

        ' Normalised to "" so the event item and the handler never receive Nothing.
        If (voice_command Is Nothing) Then voice_command = ""

        Try
            ' A default (Nothing) or maximum date stands for no time and is replaced by Now, the
            ' same rule EventHandlerObject applies.
            If ref_time = Nothing Then ref_time = Now
            If ref_time = Date.MaxValue Then ref_time = Now

            ei = New Classes.EventItem(ev.evRef, ref_time, host, voice_command, Phone_Line)
            ei.msg = reason
            ei.force_retrigger = force_retrigger
            ei.event_name = ev.Name

            If ev.MiscCheck(evMISC.PRIORITY_EVENT) Then
                If (gDebug And DEBUG_EVENTS) <> 0 Then
                    fDEBUG_EVENTS("Executing Priority Event " & ev.Name)
                End If
                ProcessEventItem(ei)
            Else
                If (gDebug And DEBUG_EVENTS) <> 0 Then
                    fDEBUG_EVENTS("Executing Event " & ev.Name)
                End If
                fDEBUG_THREADPOOL("Launching thread from EventEnqueue ev.evref: " & ev.evRef.ToString)
                ' ProcessEventItem receives the EventItem as the work item's state object.
                ThreadPool.QueueUserWorkItem(AddressOf ProcessEventItem, ei)
            End If

        Catch ex As Exception
            WriteMon("Error", "Queueing event: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Puts an evaluation record on the normal or the priority queue and wakes the evaluator.
    ''' Records are dropped without notice when given Nothing, while the automation engine is paused
    ''' or while event processing is disabled, so triggers that happen in those states are never
    ''' evaluated later.
    ''' </summary>
    Public Sub TriggerEvalEnqueue(ByVal TrigEval As clsEventTriggerEval_BASE, Optional ByVal Priority As Boolean = False)

        If TrigEval Is Nothing Then Exit Sub
        If gAutomationEnginePaused = True Then Exit Sub
        If (gEnableEventProcessing = False) Then Exit Sub

        If (gDebug And DEBUG_EVENTS) = DEBUG_EVENTS Then
            fDEBUG_EVENTS("Queuing Trigger Evaluation: " & TrigEval.EventTriggerEvalType.ToString & " Queue size is: " & gEventTriggerEvalQueue.Count.ToString)
        End If

        Try

            If (gEventTriggerEvalQueue Is Nothing) Then
                gEventTriggerEvalQueue = New ConcurrentQueue(Of clsEventTriggerEval_BASE)
            End If
            If (gEventTriggerEvalPriorityQueue Is Nothing) Then
                gEventTriggerEvalPriorityQueue = New ConcurrentQueue(Of clsEventTriggerEval_BASE)
            End If
            ' Priority records are taken by the evaluator before any normal record still waiting.
            If Priority Then
                gEventTriggerEvalPriorityQueue.Enqueue(TrigEval)
            Else
                gEventTriggerEvalQueue.Enqueue(TrigEval)
            End If

            ' Set after the enqueue so an evaluator that is waiting wakes and finds the record
            ' already there.
            AREV_TriggerEvaluator_EV.Set()

        Catch ex As Exception
            WriteMon("Error", "Queueing event trigger evaluation: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Wraps a received mail entry in a POP mail evaluation record stamped with the current time
    ''' and puts it on the normal queue; Nothing is ignored.
    ''' </summary>
    Public Sub HandlePOP(ByVal m1 As eMailEntry)
        Dim MailTrigEv As clsEventTriggerEval_EMAIL = Nothing

        If m1 Is Nothing Then Exit Sub

        MailTrigEv = New clsEventTriggerEval_EMAIL
        MailTrigEv.TimeVal = Now
        MailTrigEv.mEntry = m1

        TriggerEvalEnqueue(MailTrigEv, False)

    End Sub

    ''' <summary>
    ''' Seeds the scheduler's second counter and the audit time with the current time rounded to the
    ''' second, then starts the clock thread. The evaluator is started separately, by
    ''' StartEventThreads.
    ''' </summary>
    Public Sub InitScheduler()

        Try
            gLastEventTime = Global_Utils.DateTimeRound(DateTime.Now, DateInterval.Second, True)
            gLastEventTime.AddSeconds(-1)
            ' Equal starting values mean the first HandleTimeChange, one second later, writes no
            ' clock-change message.
            gAuditTime = gLastEventTime

            SchedulerThread = New Thread(AddressOf SchedulerThreadProc)
            ' Named with its start time, like the evaluator thread.
            SchedulerThread.Name = "(System)_" & Format(Now(), "dd-MMM-yyyy HH:mm:ss.ffff") & "_Scheduler Timer"
            SchedulerThread.Start()

        Catch ex As Exception
            WriteMon("Error", "Initializing scheduler threads: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Polls every 400 ms and turns elapsed whole seconds into HandleTimeChange calls, one per
    ''' second and in order. Nothing happens while starting up, catching up, paused or shutting
    ''' down. A one-second step is handled directly; a gap of 2 to 5399 seconds is replayed second
    ''' by second; no change does nothing; a backward jump or a gap of 5400 seconds or more resyncs
    ''' gLastEventTime to now without replaying anything.
    ''' </summary>
    Private Sub SchedulerThreadProc()
        Dim curtime As DateTime
        Dim DiffVal As Integer

        Do While True
            Try
                If gInShutDown Then Exit Do
                If gStartingUp = False And gInShutDown = False And gCatchingUp = False And gPauseSystem = False Then
                    curtime = Date.Now
                    ' Cuts the current time down to the whole second. Example: 10:00:03.7 becomes
                    ' 10:00:03.
                    curtime = curtime.AddTicks(-(curtime.Ticks Mod TimeSpan.TicksPerSecond))

                    Try
                        ' DateDiff returns a Long; if the call or the conversion to Integer
                        ' throws, the empty Catch leaves DiffVal at its value from the previous
                        ' pass.
                        DiffVal = DateDiff(DateInterval.Second, gLastEventTime, curtime)
                    Catch
                    End Try

                    If DiffVal = 1 Then
                        'compare to the last time that there was an event
                        If curtime > gLastEventTime Then
                            ' Keeps HandleTimeChange from being called for a second that is not
                            ' later than the last handled one.
                            HandleTimeChange(curtime)
                            gLastEventTime = curtime
                        End If
                    ElseIf DiffVal > 1 And DiffVal < 5400 Then
                        'there are missing events here, we need to make sure they get processed
                        'it is possible that events were missed because of a system function
                        'occuring, so we would actually need to process the events which 
                        'should have occured during this time.
                        If (gDebug And DEBUG_EVENTS) <> 0 Then
                            ' Logged only with event debugging on; the replay itself always runs.
                            WriteMon("Warning", "Lost " & DiffVal.ToString & " seconds, maybe system busy, catching up...")
                        End If
                        ' Example: last handled 10:00:00 and now 10:00:03.7 give DiffVal 3; the
                        ' loop handles 10:00:01, 10:00:02 and 10:00:03, then DiffVal against Now
                        ' is 0 and the loop stops. Each step sleeps 10 ms, and the loop keeps
                        ' going while new seconds pass during the replay.
                        Do
                            curtime = DateAdd(DateInterval.Second, 1, gLastEventTime)
                            HandleTimeChange(curtime)
                            gLastEventTime = curtime
                            Thread.Sleep(10)
                            ' Measured against the untruncated Now; the loop ends once the replay
                            ' has caught up, or when the gap has grown past 5400 seconds, in which
                            ' case the check below resyncs.
                            DiffVal = DateDiff(DateInterval.Second, gLastEventTime, Now)
                        Loop While (DiffVal > 0 And DiffVal <= 5400)
                    ElseIf DiffVal = 0 Then
                    ElseIf DiffVal < 0 Then
                        'time has gone backwards, we need to readjust the clock
                        gLastEventTime = Global_Utils.DateTimeRound(DateTime.Now, DateInterval.Second, True)
                    End If
                    ' Also reached after the replay loop exits on a gap over 5400 seconds; 5400
                    ' seconds is an hour and a half.
                    If DiffVal >= 5400 Then
                        'time must have gone forward a HUGE amount, resync clocks
                        gLastEventTime = Global_Utils.DateTimeRound(DateTime.Now, DateInterval.Second, True)
                    End If
                End If
                ' A 400 ms poll samples each second at least twice, so a one-second step is
                ' normally seen as DiffVal 1 rather than as a gap.
                Thread.Sleep(400)
            Catch ex As Exception
                Try
                    WriteMon("Error", "In scheduler thread: " & ex.Message)
                Catch
                End Try
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Runs a script and returns its result when it runs on the caller's thread or is waited for,
    ''' otherwise Nothing. Text starting "&amp;n" without a trailing ";" is an immediate VB
    ''' expression turned into a generated script file; other text starting "&amp;" runs inline, as
    ''' C# when it ends with ";"; anything else is a script file name, optionally followed by
    ''' "(function, parameter)". VB.NET and C# file scripts are compiled once and kept in engine
    ''' arrays, so a later call with the same file name wakes the cached engine unless the file
    ''' changed on disk.
    ''' </summary>
    Public Function TriggerRunScript(ByVal scr As String, _
                                     ByVal single_instance As Boolean, _
                                     ByVal phone_line As Integer, _
                                     ByVal host As String, _
                                     ByVal wait_here As Boolean, _
                                     Optional ByVal CalledFrom As String = "", _
                                     Optional ByVal UName As String = "", _
                                     Optional ByVal URights As Integer = -1, _
                                     Optional ByVal passedfunc As String = "", _
                                     Optional ByVal passedparam As Object = Nothing, _
                                     Optional ByVal evref As Integer = 0, _
                                     Optional ByVal DoSetEvent As Boolean = True) As Object

        Dim dent As DictionaryEntry
        Dim foundit As Boolean

        Dim se As clsRunScript
        Dim VBN_script_name As String = ""
        Dim th As Threading.Thread = Nothing
        Dim VbNS As ScriptNetItems
        Dim VbNS_found As Boolean
        Dim script_result As Object = Nothing

        ' While catching up after a powerfail, PowerfailNoScripts suppresses every script and the
        ' call returns Nothing.
        If gCatchingUp Then
            If PowerfailNoScripts Then Return (Nothing)
        End If

        If (scr.StartsWith("&n") And scr.TrimEnd.EndsWith(";") = False) Then
            Dim thiscmd As String
            If scr.StartsWith("&n") Then
                ' Example: "&n1+2" gives the command "1+2", which the generated file wraps as
                ' result=1+2 inside Function Main.
                thiscmd = scr.Substring(2)
            Else
                thiscmd = scr.Substring(1)
            End If

            'look for the matching value
            SyncLock (immediate_script_table.SyncRoot)
                'look to see if we have this value in the immediate scripts
                'and if so get the name... otherwise we need to create a new one
                For Each dent In immediate_script_table
                    ' The table is searched by command text, so the same immediate command run
                    ' twice reuses the file created for it the first time.
                    If dent.Value = thiscmd Then
                        foundit = True
                        Exit For
                    End If
                Next
            End SyncLock

            If foundit Then
                ' dent still holds the matching entry because Exit For left the loop on it.
                scr = gExePath & "\temp\" & dent.Key.ToString & ".vb"
            End If

            ' A new file is written when no file exists at scr: for a command not in the table scr
            ' is still the raw "&n" text, which names no file, so this covers new commands and
            ' table entries whose temp file was deleted. Example: with index 7 the file is
            ' temp\K7.vb and the table gets "K7".
            If File.Exists(FixPath(scr)) = False Then
                scr = gExePath & "\temp\K" & immediate_script_index.ToString & ".vb"
                Dim s As New StringBuilder
                s.Append("Function Main(parm as object)" & vbCrLf)
                s.Append("dim result as object" & vbCrLf)
                s.Append("result=" & thiscmd & vbCrLf)
                s.Append("return(result)" & vbCrLf)
                s.Append("End Function")
                File.WriteAllText(FixPath(scr), s.ToString)

                SyncLock (immediate_script_table.SyncRoot)
                    immediate_script_table.Add("K" & immediate_script_index.ToString, thiscmd)
                    immediate_script_index = immediate_script_index + 1
                    ' After adding K49 the index reaches 50, so it restarts at 0 and the table is
                    ' emptied; the next new command is numbered K0.
                    If immediate_script_index >= MAX_VBNET_SCRIPTS Then
                        immediate_script_index = 0
                        immediate_script_table.Clear()
                    End If
                End SyncLock
            End If

            ' Immediate commands always wait so their result can be returned to the caller.
            wait_here = True
        End If

        ' Reached by "&" text not rewritten above, including "&n" text that ends with ";".
        If scr.StartsWith("&") Then
            If single_instance And CheckScriptRunning(scr) Then
                Dim scrname As String = ""
                Dim groupname As String = ""
                ' With no event ref to name in the warning, control jumps to trigger_run and the
                ' text goes on as a file-script name.
                If evref = 0 Then GoTo trigger_run
                scrname = EventName(evref)
                groupname = Event_Info_Real(evref).GroupName
                WriteMon("Warning", "Not running script since its already running: " & scr & " Single instance option enabled in event properties. Name: " & scrname & " Group: " & groupname, "", 0, "", 0, DoSetEvent)
                Return (Nothing)
            End If
            'NOTE: C# scripts MUST end with ";" for now...
            If (scr.TrimEnd.EndsWith(";")) Then
                Dim scs As New clsRunScriptCSharp
                scs._evref = evref
                scs._name = scr
                scs._func = ""
                scs._parm1 = ""
                scs._state = Nothing
                scs._phone_line = phone_line
                scs._host = host
                ' Runs synchronously on the caller's thread, so the result is ready when the call
                ' returns.
                scs.RunHSScript()
                Return (scs._result)
            End If

            se = New clsRunScript
            se._evref = evref
            se._name = scr
            se._func = ""
            se._parm1 = ""
            se._state = Nothing
            se._phone_line = phone_line
            se._host = host
            se._allow_ui = True
            se._Threaded = False
            ' Inline scripts get a 30000 ms timeout unless gNoScriptTimeout sets -1, and always
            ' run on the caller's thread.
            If gNoScriptTimeout Then se._timeout = -1 Else se._timeout = 30000
            se.RunHSScript()
            Return (se._result)
        End If

' Target of the GoTo above; every call not already handled as immediate or inline text also
' arrives here.
trigger_run:

        Try
            VBN_script_name = scr

            ' loc is the position of the first known extension, and the search for "(" starts
            ' there so a parenthesis in a folder name before the extension is not taken as the
            ' argument list. With no known extension loc stays -1, IndexOf with a negative start
            ' throws, and the outer Catch logs it and the call returns Nothing.
            Dim loc As Integer = VBN_script_name.ToLower.IndexOf(".txt")
            If loc = -1 Then
                loc = VBN_script_name.ToLower.IndexOf(".vb")
                If loc = -1 Then
                    loc = VBN_script_name.ToLower.IndexOf(".vben")
                    If loc = -1 Then
                        loc = VBN_script_name.ToLower.IndexOf(".cs")
                        If loc = -1 Then
                            loc = VBN_script_name.ToLower.IndexOf(".js")
                        End If
                    End If
                End If
            End If

            Dim locb As Integer = VBN_script_name.IndexOf("(", loc)

            If locb >= 0 Then
                VBN_script_name = VBN_script_name.Substring(0, locb)
                Dim param As String = scr.Substring(locb)
                param = param.Trim

                ' Example: myscript.vb("Main","abc") gives the name myscript.vb, the function Main
                ' and the parameter abc. Without a comma, myscript.vb("Main") gives the function
                ' Main and leaves the parameter as passed in. Text that does not end in ")" keeps
                ' the name cut at "(" but parses neither.
                If param.EndsWith(")") Then

                    passedfunc = param.Substring(1)
                    Dim loc2 As Integer = passedfunc.IndexOf(",")
                    If loc2 >= 0 Then
                        passedfunc = passedfunc.Substring(0, loc2)
                        passedfunc = passedfunc.Replace(Chr(34), "")
                        ' The parameter starts after the first comma, so commas inside it are
                        ' kept: ("f","a,b") gives the parameter a,b.
                        param = param.Substring(param.IndexOf(",") + 1)
                        param = param.TrimStart(Chr(34))
                        param = param.TrimEnd(")")
                        param = param.TrimEnd(Chr(34))
                        passedparam = param
                    Else
                        param = passedfunc.TrimStart(Chr(34))
                        param = param.TrimEnd(")")
                        param = param.TrimEnd(Chr(34))
                        passedfunc = param
                    End If

                End If
            End If

            ' Nothing becomes "" so the engines always receive strings.
            If passedparam Is Nothing Then passedparam = ""
            If passedfunc Is Nothing Then passedfunc = ""

            ' Checked against the bare file name; a script already running makes the call return
            ' Nothing.
            If single_instance And CheckScriptRunning(VBN_script_name) Then
                WriteMon("Warning", "Not running script since its already running: " & VBN_script_name & " Single instance option enabled in event properties", "", 0, "", 0, DoSetEvent)
                Exit Function
            End If

            If IsVBNetScript(VBN_script_name) Then

                VbNS = Nothing
                VbNS_found = False

                ' Cached engines are keyed by file name alone, without folder and ignoring case,
                ' so scripts with the same file name in different folders share a cache key.
                Dim vbnet_sfn As String = ExtractVBNetFileName(VBN_script_name)
                If gScriptNetEngines IsNot Nothing Then
                    SyncLock (gScriptNetEnginesLock)
                        ' The array always ends with one unused slot, because new entries are
                        ' written at the old last index before the array grows by one, so scans
                        ' stop at UBound - 1.
                        For i As Integer = 0 To UBound(gScriptNetEngines) - 1
                            VbNS = gScriptNetEngines(i)
                            If VbNS IsNot Nothing Then
                                ' An engine whose thread was aborted is marked invalid so it is
                                ' neither reused nor matched again.
                                If VbNS.valid = True And VbNS.th.ThreadState = ThreadState.Aborted Then
                                    VbNS.valid = False
                                End If

                                If VbNS.valid And Not VbNS.se.running AndAlso VbNS.sc_name.ToLower = vbnet_sfn.ToLower Then
                                    ' A script file newer than the compiled copy makes the cached
                                    ' engine stop: abort_now is set and MREV_Run wakes its thread
                                    ' so it can see the flag, and the slot is freed for the fresh
                                    ' compile below.
                                    If FileDateTime(VbNS.se.fpath) > VbNS.se.file_date Then
                                        VbNS.se.abort_now = True
                                        VbNS.se.MREV_Run.Set()
                                        VbNS.valid = False
                                        Exit For
                                    End If
                                    VbNS_found = True
                                    Exit For
                                End If
                            End If
                        Next
                    End SyncLock
                End If

                ' Compiles a new engine when no idle valid one exists for this file; when Init
                ' leaves compiled False, nothing runs and the call returns Nothing.
                If VbNS_found = False Then

                    Dim tse As New clsRunVBNetScript

                    tse._evref = evref
                    tse._func = passedfunc
                    tse._host = host
                    tse._name = FixPath(VBN_script_name)
                    tse._parm1 = passedparam
                    tse._phone_line = phone_line
                    tse._state = Nothing

                    tse.Init()

                    If tse.compiled Then

                        SyncLock (gScriptNetEnginesLock)
                            Dim i As Integer
                            VbNS_found = False
                            If gScriptNetEngines Is Nothing Then
                                ' First use: a one-slot array; the append below writes the new
                                ' engine into slot 0 and grows the array to two slots.
                                ReDim gScriptNetEngines(0)
                                gScriptNetEngines(0) = New ScriptNetItems
                            Else
                                For i = 0 To (UBound(gScriptNetEngines) - 1)
                                    If (gScriptNetEngines(i).valid = False) Then
                                        VbNS_found = True
                                        Exit For
                                    End If
                                Next
                            End If

                            ' An invalid slot found by the scan is reused in place; otherwise a
                            ' new item is appended.
                            If VbNS_found Then
                                VbNS = gScriptNetEngines(i)
                            Else
                                VbNS = New ScriptNetItems
                            End If

                            VbNS.sc_name = vbnet_sfn
                            VbNS.se = tse
                            VbNS.valid = True

                            If VbNS_found = False Then
                                i = UBound(gScriptNetEngines)
                                ReDim Preserve gScriptNetEngines(i + 1)
                                gScriptNetEngines(i) = VbNS
                            End If
                        End SyncLock

                        ' Each compiled engine owns a thread running ExecuteScript; the item keeps
                        ' that thread so later calls can check, resume or invalidate it.
                        th = New Thread(AddressOf tse.ExecuteScript)
                        th.Priority = ThreadPriority.Normal
                        th.Name = "Script.NET_" & GTS() & "_" & vbnet_sfn
                        VbNS.th = th

                        ' Reset before Start so the wait below can be released only by this run's
                        ' completion.
                        tse.MREV_Done.Reset()
                        th.Start()

                        If wait_here Then
                            ' A waiting caller blocks for at most 120 seconds and then reads
                            ' whatever _result holds.
                            tse.MREV_Done.WaitOne(120000, False)
                            script_result = tse._result
                        End If

                    End If

                Else

                    Dim se2 As clsRunVBNetScript = VbNS.se

                    ' The scan picks only engines that were not running, but one may have started
                    ' since; the call then waits, without a time limit, for that run to end.
                    If (se2.running = True) Then
                        'update the command to run ... only useful in this case (which probably shouldn't happen anyway, if its possible to step on
                        'itself ...
                        WriteMon("Script", "Script " & VBN_script_name & " is currently running, waiting for it complete before its run again", "", 0, "", 0, DoSetEvent)
                        se2.MREV_Done.WaitOne()
                    End If

                    ' An engine thread left suspended is resumed so it can receive the run signal.
                    If (VbNS.th.ThreadState And ThreadState.Suspended) = ThreadState.Suspended Then
                        VbNS.th.Resume()
                    End If

                    se2._name = FixPath(VBN_script_name)
                    se2._func = passedfunc
                    se2._parm1 = passedparam
                    se2._evref = evref

                    If wait_here = False Then
                        ' Done is reset before Run is set; in the opposite order a Done still
                        ' signalled from the previous run could release the wait below at once
                        ' with the old result.
                        se2.MREV_Done.Reset()
                        se2.MREV_Run.Set()
                    Else
                        se2.MREV_Done.Reset()
                        se2.MREV_Run.Set()
                        ' Unlike a freshly compiled engine, a cached one is waited for with no
                        ' time limit.
                        se2.MREV_Done.WaitOne()
                        script_result = se2._result
                    End If

                End If

            ElseIf (IsCSharpScript(VBN_script_name)) Then
                ' C# scripts use the same caching scheme with the separate array and lock held by
                ' clsRunScriptCSharp.
                VbNS = Nothing
                VbNS_found = False

                Dim vbnet_sfn As String = ExtractVBNetFileName(VBN_script_name)

                SyncLock (clsRunScriptCSharp.gScriptNetEnginesLock)
                    If (clsRunScriptCSharp.gScriptNetEngines IsNot Nothing) Then
                        ' This scan covers every slot, including the unused last one, which the
                        ' IsNot Nothing test skips; it stops at the first valid idle entry with
                        ' the file name, whether that entry is reused or invalidated because the
                        ' file changed.
                        For i As Integer = 0 To (clsRunScriptCSharp.gScriptNetEngines.Count() - 1)
                            VbNS = clsRunScriptCSharp.gScriptNetEngines(i)
                            If (VbNS IsNot Nothing) Then
                                Try
                                    If VbNS.valid AndAlso VbNS.th.ThreadState = ThreadState.Aborted Then
                                        VbNS.valid = False
                                    End If

                                    If VbNS.valid AndAlso Not VbNS.sec.running AndAlso VbNS.sc_name.ToLower() = vbnet_sfn.ToLower() Then
                                        If (FileDateTime(VbNS.sec.fpath) > VbNS.sec.file_date) Then
                                            VbNS.sec.abort_now = True
                                            VbNS.sec.MREV_Run.Set()
                                            VbNS.valid = False
                                        Else
                                            VbNS_found = True
                                        End If
                                        Exit For
                                    End If
                                Catch e As Exception
                                    ' An error on one cached entry is logged and the scan goes on
                                    ' with the next slot.
                                    WriteMon("Error", "Running script from cache: " & e.Message, "", 0, "", 0, DoSetEvent)
                                End Try
                            End If
                        Next
                    End If
                End SyncLock

                If Not VbNS_found Then
                    Dim tse As New clsRunScriptCSharp

                    tse._evref = evref
                    tse._func = passedfunc
                    tse._host = host
                    tse._name = FixPath(VBN_script_name)
                    tse._parm1 = passedparam
                    tse._phone_line = phone_line
                    tse._state = Nothing

                    tse.Init()

                    If (tse.compiled = True) Then
                        Dim tsi1 As ScriptNetItems
                        SyncLock (clsRunScriptCSharp.gScriptNetEnginesLock)
                            VbNS_found = False
                            Dim i As Integer
                            If clsRunScriptCSharp.gScriptNetEngines Is Nothing Then
                                ReDim clsRunScriptCSharp.gScriptNetEngines(0)
                                clsRunScriptCSharp.gScriptNetEngines(0) = New ScriptNetItems()
                            Else
                                ' Finds the first invalid slot to reuse; i keeps its index for the
                                ' assignment below.
                                For t As Integer = 0 To (clsRunScriptCSharp.gScriptNetEngines.Count() - 1)
                                    VbNS = clsRunScriptCSharp.gScriptNetEngines(t)
                                    If (VbNS IsNot Nothing) Then
                                        If (VbNS.valid = False) Then
                                            VbNS_found = True
                                            i = t
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If

                            If (VbNS_found) Then
                                tsi1 = clsRunScriptCSharp.gScriptNetEngines(i)
                            Else
                                tsi1 = New ScriptNetItems
                            End If

                            tsi1.sc_name = vbnet_sfn
                            tsi1.sec = tse
                            tsi1.valid = True

                            If (VbNS_found = False) Then
                                ' Same append as for VB.NET: the new item goes into the old last
                                ' slot and the array grows by one, keeping an unused slot at the
                                ' end.
                                i = UBound(clsRunScriptCSharp.gScriptNetEngines)
                                ReDim Preserve clsRunScriptCSharp.gScriptNetEngines(i + 1)
                                clsRunScriptCSharp.gScriptNetEngines(i) = tsi1
                            End If
                        End SyncLock

                        th = New Thread(AddressOf tse.ExecuteScript)
                        th.Priority = ThreadPriority.Normal
                        th.Name = "Script.NET_" & GTS() & "_" & vbnet_sfn
                        tsi1.th = th

                        tse.MREV_Done.Reset()
                        th.Start()

                        If (wait_here) Then
                            tse.MREV_Done.WaitOne(120000, False)
                            script_result = tse._result
                        End If
                    End If
                Else
                    Dim sese As clsRunScriptCSharp = VbNS.sec

                    If (sese.running) Then
                        WriteMon("Script", "Script " & VBN_script_name & " is currently running, waiting for it complete before its run again", "", 0, "", 0, DoSetEvent)
                        sese.MREV_Done.WaitOne()
                    End If

                    If ((VbNS.th.ThreadState And ThreadState.Suspended) = ThreadState.Suspended) Then
                        VbNS.th.Resume()
                    End If

                    sese._name = FixPath(VBN_script_name)
                    sese._func = passedfunc
                    sese._parm1 = passedparam
                    sese._evref = evref

                    If (wait_here = False) Then
                        sese.MREV_Done.Reset()
                        sese.MREV_Run.Set()
                    Else
                        sese.MREV_Done.Reset()
                        sese.MREV_Run.Set()
                        sese.MREV_Done.WaitOne()
                        script_result = sese._result
                    End If
                End If
            Else
                ' Scripts of other kinds are not cached: each call builds a new runner, with the
                ' 30000 ms timeout unless gNoScriptTimeout gives -1.
                se = New clsRunScript
                se._evref = evref
                se._name = VBN_script_name
                se._func = passedfunc
                se._parm1 = passedparam
                se._state = Nothing
                se._phone_line = phone_line
                se._host = host
                se._allow_ui = True

                If gNoScriptTimeout Then se._timeout = -1 Else se._timeout = 30000

                If (wait_here = False) Then
                    se._Threaded = True
                    fDEBUG_THREADPOOL("Launching thread from TriggerRunScript script: " & scr)
                    ' Without waiting the runner goes to the thread pool and the call returns
                    ' Nothing at once.
                    ThreadPool.QueueUserWorkItem(AddressOf se.RunScriptProc)
                Else
                    se._Threaded = False
                    se.RunHSScript()
                    script_result = se._result
                End If
            End If
        Catch ex As Exception
            ' The log line includes the stack trace; the call returns whatever script_result held
            ' when the error happened.
            WriteMon("Error", "Running script: " & ex.Message & "->" & ex.StackTrace, "", 0, "", 0, DoSetEvent)
        End Try

        Return (script_result)
    End Function

    Private Function ExtractVBNetFileName(ByVal script_name As String) As String
        'examines the script name passed, and extracts the filename portion of it.
        'this file name is then used in the script caching logic for vbnet type scripts.
        'there should be a filename, if not, in the event of an error, just return 
        'the original script name (to minimize problems)
        Dim tmp As String
        ' Example: C:\scripts\light.vb gives light.vb; a name ending in a folder separator gives
        ' "" and the original name is returned instead.
        tmp = Path.GetFileName(script_name)
        If tmp <> "" Then
            Return (tmp)
        Else
            Return (script_name)
        End If
    End Function

    Public Sub InitScripting()
    End Sub

    Public Sub ShutdownScripting()
    End Sub

    ''' <summary>
    ''' Looks the event up by ref and forwards it to the overload that builds the delayed event; a
    ''' delay under one second or a missing event does nothing.
    ''' </summary>
    Public Sub DelayTriggerLocal(ByVal secs As Integer, ByVal evRef As Integer)
        Dim Dev_ev As EventClass = Nothing

        If (secs < 1) Then Exit Sub

        Try
            Dev_ev = EventManager.GetEvent(evRef)
        Catch ex As Exception
            Dev_ev = Nothing
        End Try

        If Dev_ev Is Nothing Then Exit Sub

        DelayTriggerLocal(secs, Dev_ev)

    End Sub

    ''' <summary>
    ''' Builds a one-shot event that runs evToRun after secs seconds: a time trigger at Now plus
    ''' secs, one run-event action pointing at evToRun, and the DEL_AFTER_TRIG and DELAYED_ACTION
    ''' flags, so EventProcess deletes it after its run. Example: secs 30 at 14:05:10 sets the
    ''' trigger time to 14:05:40.
    ''' </summary>
    Public Sub DelayTriggerLocal(ByVal secs As Integer, ByVal evToRun As Classes.EventClass)
        Dim EvTrigger_NEW As Classes.EvTrig_TIME 'this is the classes.XXX data structure that will store array info
        Dim evAction_NEW As Classes.EvACT_RUN_EVENT 'data defn.
        Dim newev As Classes.EventClass 'this is an actual event
        Dim d1 As DateTime
        Dim evgroup1 As Classes.EventGroup = Nothing

        If secs < 1 Then Exit Sub
        If evToRun Is Nothing Then Exit Sub

        evAction_NEW = New Classes.EvACT_RUN_EVENT
        newev = New Classes.EventClass
        newev.evRef = EventManager.GenEvRef

        EvTrigger_NEW = New Classes.EvTrig_TIME
        d1 = Now.AddSeconds(secs)
        EvTrigger_NEW.TriggerSubType = TRIGGER_TIME_Types.tt_Time
        EvTrigger_NEW.ev_time = d1
        newev.Triggers.Add(EvTrigger_NEW, 0)

        newev.Misc_Set(Classes.evMISC.DEL_AFTER_TRIG)
        newev.Misc_Set(Classes.evMISC.DELAYED_ACTION)
        ' Created during catch-up, the event gets INCLUDE_PF, so the evaluator still considers it
        ' while gCatchingUp is set, and HandleTimeChange's catch-up cleanup, which removes only
        ' delayed events without that flag, leaves it alone.
        If gCatchingUp Then newev.Misc_Set(evMISC.INCLUDE_PF)

        evgroup1 = Nothing
        Try
            ' All delayed events share the group "Delayed Actions", created with a fresh unique ID
            ' when it does not exist yet.
            evgroup1 = EventManager.GetEvGroup("Delayed Actions")
        Catch ex As Exception
            evgroup1 = Nothing
        End Try
        If evgroup1 Is Nothing Then
            evgroup1 = New Classes.EventGroup
            evgroup1.Group = "Delayed Actions"
            evgroup1.Ref = EventManager.GetUniqueEvGroupID
        End If

        Try
            ' Called whether or not the group already existed; an exception here is ignored and
            ' the new event is still attached to the group below.
            EventManager.AddGroup(evgroup1)
        Catch ex As Exception
        End Try

        newev.SetEvGroup = evgroup1.Ref
        newev.EvGroup.Group = "Delayed Actions"

        ' The name is "<original name> (Delayed Event)", made unique so several pending delays of
        ' the same event can coexist.
        newev.Name = EventManager.MakeNameUnique(evToRun.Name & " (Delayed Event)")
        evAction_NEW.Action_Order = 0
        ' Action_Order 0 makes this the event's first and only action; run_event_ref points at the
        ' event to run when the delay expires.
        evAction_NEW.run_event_ref = evToRun.evRef

        newev.Actions.Add(evAction_NEW)

        EventManager.AddEvent(newev)
        ' Announces the new event with the manager's current event count and the new ref.
        SetConfigChangeEvent(ConfigChangeType.change_event, EventManager.Count, newev.evRef, Classes.Delete_Add_Change.Add, "Event Added")

    End Sub

    ''' <summary>
    ''' Triggers an event by ref from outside trigger evaluation and reports whether it was queued
    ''' or, with wait set, whether it finished. It refuses missing events and those RetriggerChkOK
    ''' rejects at the current time, then queues with force_retrigger True so ProcessEventItem does
    ''' not test the retrigger again. The reason logged is the given reason, or "External Trigger"
    ''' when empty, followed by the event's name in parentheses.
    ''' </summary>
    Public Function TriggerEvent_local(ByVal evRef As Integer, _
                                       Optional ByVal reason As String = "", _
                                       Optional ByVal line As Short = 0, _
                                       Optional ByVal voice_command As String = "", _
                                       Optional ByVal wait As Boolean = False) As Boolean

        Dim ev As EventClass = Nothing
        Dim Groupname As String

        Try
            ev = EventManager.GetEvent(evRef)
        Catch ex As Exception
            ev = Nothing
        End Try

        If ev Is Nothing Then Return (False)
        Groupname = ""

        If (ev.RetriggerChkOK(Now) = False) Then Return (False)

        Try
            If (Not reason = "") Then
                Groupname = reason
            Else
                Groupname = "External Trigger"
            End If
            ev.Triggered = False 'Used to 'wait' for event to finish if necessary
            ' Triggered was cleared before queueing because a priority event runs inside
            ' EventEnqueue and may set Triggered before the call returns, which clearing
            ' afterwards would wipe out.
            EventEnqueue(ev, Groupname & " (" & EventName(ev) & ")", Now(), "", line, voice_command, True)
            If wait Then
                Dim ws As DateTime
                WriteMon("Event", "START WAIT")
                ws = Now()
                ' Polls every 10 ms for up to 60 seconds, calling Application.DoEvents so a caller
                ' on the UI thread keeps processing messages; returns False if EventProcess has
                ' not set Triggered by then.
                Do
                    If ev.Triggered Then Exit Do
                    Application.DoEvents()
                    Thread.Sleep(10)
                Loop While (DateDiff(DateInterval.Second, ws, Now) < 60)
                WriteMon("Event", "DONE WAIT")
                If Not ev.Triggered Then Return (False)
            End If
            Return (True)
        Catch
        End Try

        Return (False)

    End Function

    ''' <summary>
    ''' Does everything tied to one second of clock time: queues a TIME record for the evaluator,
    ''' updates timer devices, audits clock jumps and, during catch-up, removes stale delayed
    ''' events. At second 0 of each minute it also runs scheduled housekeeping, starting the slow
    ''' parts on pool threads. SchedulerThreadProc calls it once per second and CatchUp once per
    ''' replayed minute.
    ''' </summary>
    Private Sub HandleTimeChange(ByVal timeval As DateTime)
        'HandleTimeChange watches for changes to certain elements that are triggers 

        TriggerEvalEnqueue(New clsEventTriggerEval_TIME With {.TimeVal = timeval}, False)
        ' Date/day triggers used as the main trigger are tested once a day, at midnight.
        If timeval.TimeOfDay = TimeSpan.Zero Then TriggerEvalEnqueue(New clsEventTriggerEval_DATE_DAY With {.TimeVal = timeval}, False)
        ' Called for every handled second, replayed ones included.
        EventManager.UpdateTimerDevices()

        Dim ev As EventClass = Nothing
        Dim timevalue As DateTime
        Dim NL_Diff As Integer
        Dim nlkey As String
        Dim nlobj As New Classes.clsNoLog
        Dim evAll As List(Of EventClass)
        Dim BaseT As EvTrig_BASE

        Dim SpecialProc As enumSpecialProcessing = enumSpecialProcessing.No_Processing

        If Not gCatchingUp Then
            ' Outside catch-up, a timeval that is not exactly one second after the previous one is
            ' logged as a clock change, for example 10:00:05 followed by 10:20:06.
            If (DateAdd(DateInterval.Second, 1, gAuditTime)) <> timeval Then
                WriteMon("System", "System clock changed from: " & gAuditTime & " to: " & timeval)
            End If
        End If
        ' Updated in every case, catch-up included, so the next second is compared with this one.
        gAuditTime = timeval

        If gCatchingUp Then
            'If we are catching up with events, we may have to run some events here that were
            'scheduled so that they run "every second" or something (ie. the delayed events)
            'This may seem somewhat contradictory, since a delayed event may NOT want to run 
            'every second, however, because we catchup right now by delaying the start of normal events 
            'until we are caught up, it is necessary for delayed events to run honoring that strategy 
            'so that the sequence that we catch up in is honored
            'ie. cur event trigger -> event actions creating a 2nd event 1 minute later -> the 
            '2nd event then being triggered properly 
            Dim evALLstrip As List(Of EventClass) = Nothing
            ' Delayed events (DEL_AFTER_TRIG without INCLUDE_PF) whose time trigger and group
            ' match the replayed second are collected here and then deleted instead of run; while
            ' gCatchingUp is set the evaluator ignores them anyway for lacking INCLUDE_PF. They
            ' are collected first and removed in a second loop, so nothing is removed while the
            ' first loop is still walking the list.
            Dim evRUNLIST As New List(Of EventClass)
            Dim TimerEvalTime As clsEventTriggerEval_TIME

            TimerEvalTime = New clsEventTriggerEval_TIME
            TimerEvalTime.TimeVal = timeval
            evALLstrip = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_TIME)

            If evALLstrip IsNot Nothing Then
                If evALLstrip.Count > 0 Then
                    For Each ev In evALLstrip
                        If ev Is Nothing Then Continue For
                        If (ev.MiscCheck(evMISC.DEL_AFTER_TRIG) = True) AndAlso (ev.MiscCheck(evMISC.INCLUDE_PF) = False) Then
                            Dim etA() As EvTrig_BASE = ev.Triggers.GetAllMains
                            If etA Is Nothing Then Continue For
                            If etA.Count < 1 Then Continue For

                            For Each EBase As EvTrig_BASE In etA
                                If EBase Is Nothing Then Continue For
                                If (EBase.TriggerType = TRIGGER_TYPE.TYPE_TIME) Then
                                    Dim thisTT As EvTrig_TIME = Nothing
                                    Try
                                        thisTT = CType(EBase, EvTrig_TIME)
                                    Catch ex As Exception
                                        thisTT = Nothing
                                    End Try
                                    If thisTT IsNot Nothing Then
                                        If thisTT.TriggerConfigured Then
                                            If thisTT.TriggerTrue(TimerEvalTime.TimeVal) Then
                                                If TriggerEval_REMAINING(TimerEvalTime.TimeVal, ev, thisTT.TriggerGroupID) Then
                                                    evRUNLIST.Add(ev)
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If

            If evRUNLIST IsNot Nothing Then
                If evRUNLIST.Count > 0 Then
                    For Each ev In evRUNLIST
                        If ev IsNot Nothing Then
                            If ev.MiscCheck(evMISC.EVNO_LOG) = False Then
                                WriteMon("Warning", "Removing delayed event that did not get run perhaps due to HomeSeer being shut down: " & EventName(ev))
                            End If
                            ' Removed from the database first and then from the event manager.
                            DoDBConfigItem(DBDoWhat.DeleteEvent, Nothing, ev.evRef)
                            EventManager.RemoveEvent(ev.evRef)
                        End If
                    Next
                End If
            End If
        End If

        'This subroutine prunes items in the no_log collection that exceed the 1 hour timeout
        If (Minute(Now) Mod 10 = 0) And (Second(Now()) = MAX_VBNET_SCRIPTS) Then
            ' Keys are queued during enumeration and removed afterwards, because changing the
            ' collection while its enumerator is in use invalidates the enumerator.
            If gcolNoLog.Count > 0 Then
                Try
                    Dim myEnumerator As IDictionaryEnumerator = gcolNoLog.GetEnumerator()
                    Dim deque As New Queue
                    Dim thiskey As String = ""

                    While myEnumerator.MoveNext()

                        nlobj = CType(myEnumerator.Value, Classes.clsNoLog)
                        ' Absolute value, so entries dated more than an hour in the future are
                        ' pruned as well.
                        NL_Diff = Math.Abs(DateDiff(DateInterval.Hour, nlobj.dteDate, Now))
                        If NL_Diff > 1 Then
                            thiskey = CType(myEnumerator.Key, String)
                            deque.Enqueue(thiskey)
                        End If
                    End While

                    Do While deque.Count > 0
                        nlkey = CType(deque.Dequeue, String)
                        gcolNoLog.Remove(nlkey)
                    Loop

                Catch ex As Exception

                End Try
            End If
        End If

        ' Runs once per handled minute, at second 0.
        If (timeval.Second) = 0 Then
            ' write the last time an event ocurred
            If Not gCatchingUp Then
                ' Saved only for real time, not during catch-up, in the "Settings" section of
                ' powerfail.ini.
                SaveSettingWithFile("Settings", "last_event_time", Global_Utils.DateToStringHSFormat(timeval), "powerfail.ini")

                ' At 03:00 MyHSStartStop on gPISC_Ref is called with False and then True, one
                ' second apart. This holds the clock thread for at least a second, so its next
                ' poll sees a gap and replays the missed seconds.
                If (timeval.Minute = 0) AndAlso (timeval.Hour = 3) Then
                    gPISC_Ref.MyHSStartStop(False)
                    Thread.Sleep(1000)
                    gPISC_Ref.MyHSStartStop(True)
                End If

            End If

            ' get SUN Rise/Set at 1:00 and 4:00 am
            Try
                ' Sunrise and sunset are fetched at 01:00 and 04:00, during catch-up as well as in
                ' real time.
                If ((timeval.Minute = 0) AndAlso ((timeval.Hour = 1) OrElse timeval.Hour = 4)) Then
                    Global_Utils.GetSunRiseSunSet()
                End If
            Catch ex As Exception
                WriteMon("Error", "HandleTimeChange 1:00/4:00 Section: " & ex.Message)
            End Try

            ' we need to call this slow function on a thread so it does not block event processing
            If ((timeval.Minute Mod 5) = 0) Then
                ' Checked at every fifth minute, 0, 5, 10 and so on; DBLogNeedsPrune decides
                ' whether a prune is queued.
                If (DBLogNeedsPrune) Then
                    Try
                        fDEBUG_THREADPOOL("Launching thread from HandleTimeChange Prune HS Log")
                        ThreadPool.QueueUserWorkItem(Sub() PruneHSLog())
                    Catch ex As Exception
                        WriteMon("Log Error", "Failed to launch log pruning procedure from HTC: " & ex.Message)
                    End Try
                End If
            End If

            '
            'Clean out and compact the Energy DB every 4 hours
            If HSDBEnergy IsNot Nothing Then
                ' Minute 6 of hours 1, 5, 9, 13, 17 and 21, and only when an energy database is
                ' open.
                If timeval.Minute = 6 Then
                    If timeval.Hour = 1 OrElse timeval.Hour = 5 OrElse timeval.Hour = 9 OrElse timeval.Hour = 13 OrElse timeval.Hour = 17 OrElse timeval.Hour = 21 Then
                        Try
                            fDEBUG_THREADPOOL("Launching thread from HandleTimeChange Compact Energy DB")
                            ThreadPool.QueueUserWorkItem(Sub() Global_Utils.CompactEnergyDatabase)
                        Catch ex As Exception
                            WriteMon("Energy Error", "Failed to launch Energy database compaction procedure from HTC: " & ex.Message)
                        End Try
                    End If
                End If
            End If
            '
            'Also clean out Energy DB data greater than the size of the DB (EnergySizeMB)
            'every 5 minutes at 2 minutes past (ie.  2,7,12,17,22,27 and 32.... after the hour)
            'And this event only occurs if there is an imposed max size (if user specified a max size)
            If (timeval.Minute - 2) Mod 5 = 0 AndAlso gEnergySizeMB <> 0 Then
                ' VB's Mod keeps the sign of the dividend, so minute 0 gives -2 and minute 1 gives
                ' -1, neither equal to 0, while minute 57 gives 55 Mod 5 = 0.
                If DBEnergyNeedsPrune() Then
                    Try
                        fDEBUG_THREADPOOL("Launching thread from HandleTimeChange Prune Energy DB Log")
                        ThreadPool.QueueUserWorkItem(Sub() PruneEnergyDatabase())
                    Catch ex As Exception
                        WriteMon("Energy Error", "Failed to launch Energy database pruning procedure from HTC: " & ex.Message)
                    End Try
                End If
            End If

            ' (Hour + 2) Mod 3 = 0 selects hours 1, 4, 7, 10, 13, 16, 19 and 22, at minute 15.
            If (timeval.Hour + 2) Mod 3 = 0 AndAlso timeval.Minute = 15 Then
                Try
                    If DBLogNeedsPrune() Then
                        ' LastLogPrune is moved two hours back before the prune is queued.
                        LastLogPrune = Now.AddHours(-2)
                        ThreadPool.QueueUserWorkItem(Sub() PruneHSLog())
                    End If
                    If myhs IsNot Nothing Then
                        If myhs.MyHSConnection IsNot Nothing Then
                            ' SubscriptionRequest(False) is sent on the same schedule only when
                            ' myhs and its connection exist; an exception here is logged with the
                            ' log-pruning message.
                            myhs.MyHSConnection.SubscriptionRequest(False)
                        End If
                    End If
                Catch ex As Exception
                    WriteMon("Log Error", "Failed to launch log pruning procedure from HTC: " & ex.Message)
                End Try
            End If

            '********************************************************
            'NOON AND MIDNIGHT CHECK
            'TO CHECK FOR VACATION TIME CHANGES
            If TimeSpan.Equals(timeval.TimeOfDay, New TimeSpan(0, 0, 0)) Then
                ' Midnight selects the Morning pass and noon the Noon pass; every other minute
                ' skips the block.
                SpecialProc = enumSpecialProcessing.Morning
            ElseIf TimeSpan.Equals(timeval.TimeOfDay, New TimeSpan(12, 0, 0)) Then
                SpecialProc = enumSpecialProcessing.Noon
            Else
                SpecialProc = enumSpecialProcessing.No_Processing
            End If

            If SpecialProc = enumSpecialProcessing.Morning Or SpecialProc = enumSpecialProcessing.Noon Then
                'get all the events
                Try
                    evAll = EventManager.GetEvents("All Groups", "All Types")
                    Try
                        For Each ev In evAll
                            If ev Is Nothing Then Continue For
                            ' Only events flagged SECURITY are examined.
                            If ev.MiscCheck(evMISC.SECURITY) = False Then Continue For
                            'check the member triggers of this event
                            For Each BaseT In ev.Triggers.GetAll
                                If BaseT Is Nothing Then Continue For
                                Select Case BaseT.TriggerType
                                    Case TRIGGER_TYPE.TYPE_TIME
                                        Dim bts As EvTrig_TIME = CType(BaseT, EvTrig_TIME)
                                        Try
                                            timevalue = bts.ev_time

                                            If (SpecialProc = enumSpecialProcessing.Morning) Then

                                                ' At midnight, time triggers set between 6:00 AM and
                                                ' 5:59 PM get SetSecOffset; at noon, those at 6:00
                                                ' PM or later or at 5:59 AM or earlier. CDate of a
                                                ' time-only string gives that time on 1 January of
                                                ' year 1, and the comparison uses the whole
                                                ' DateTime, so ev_time values stored with another
                                                ' date compare by date first.
                                                If (timevalue >= CDate("6:00 AM")) And (timevalue <= CDate("5:59 PM")) Then
                                                    SetSecOffset(bts)
                                                End If

                                            ElseIf (SpecialProc = enumSpecialProcessing.Noon) Then

                                                If (timevalue >= CDate("6:00 PM")) Or (timevalue <= CDate("5:59 AM")) Then
                                                    SetSecOffset(bts)
                                                End If

                                            End If

                                        Catch ex As Exception
                                            ' An error on one trigger is logged and the next
                                            ' trigger is handled.
                                            WriteMon("Warning", "Possible exception on 12M/TIME section of HandleTimeChange: " & ex.Message)
                                        End Try
                                End Select
                            Next
                        Next
                    Catch ex As Exception
                        WriteMon("Warning", "Possible exception on 12AM/PM section of HandleTimeChange: " & ex.Message)
                    End Try
                Catch ex As Exception
                    WriteMon("Error", "HandleTimeChange error (EE-2), " & ex.Message)
                End Try

            End If
            'NOON AND MIDNIGHT CHECK END 
            '********************************************************

            BackupManager.CheckTimeToBackup(timeval)

        End If

    End Sub

    ''' <summary>
    ''' Replays the last PowerfailHours hours minute by minute through HandleTimeChange with
    ''' gCatchingUp set, so evaluation passes skip events without INCLUDE_PF and the scheduler
    ''' thread stays idle meanwhile.
    ''' </summary>
    Public Sub CatchUp(ByVal old_time As Date)
        Dim cur_time As DateTime = old_time
        Dim n As Date
        Dim minutesBehind As Int64

        gCatchingUp = True
        Try
            n = Now
            n = n.AddTicks(-(n.Ticks Mod TimeSpan.TicksPerSecond))

            ' Example: PowerfailHours 2 at 10:30:15.6 starts at 08:30:15 and steps 08:31:15,
            ' 08:32:15 and so on until less than a minute separates the replay from now. The
            ' replayed times keep the start's seconds, so HandleTimeChange's second-0 work and its
            ' midnight DATE_DAY record run during the replay only when the start fell on second 0.
            cur_time = DateAdd(DateInterval.Hour, -PowerfailHours, n)
            WriteMon("System", "Synchronizing events from " & cur_time.ToString & " until now")

            minutesBehind = 0
            Do
                ' DoEvents keeps a UI thread responsive during a long replay.
                Application.DoEvents()
                ' HandleTimeChange only queues the TIME records; the evaluator handles them on its
                ' own thread and reads gCatchingUp when it dequeues each one.
                HandleTimeChange(cur_time)
                cur_time = cur_time.AddMinutes(1)
                minutesBehind = DateDiff(DateInterval.Minute, cur_time, Now)
            Loop While (minutesBehind > 0)
        Catch ex As Exception
            WriteMon("Error", "Event CatchUp, " & ex.Message & " at " & ex.StackTrace)
        End Try
        ' Outside the Try, so the flag is cleared whether or not the replay failed.
        gCatchingUp = False
    End Sub

    ''' <summary>
    ''' Holds the context of one event run (time, host, voice command, phone line) and runs the
    ''' event's actions through EventProcess; ProcessEventItem creates one per run and calls
    ''' EventProcess either directly or on a new thread.
    ''' </summary>
    Class EventHandlerObject
        Public evToRun As EventClass = Nothing
        Private msg As String = ""
        Private host As String = ""
        Private ev_time As Date = Nothing
        Private voice_command As String = ""
        Private Phone_Line As Integer = 0

        Public Sub New(ByVal EventTime As Date, ByVal RunMsg As String, ByVal FromHost As String, ByVal VoiceCMD As String, ByVal PhoneLine As Integer)
            msg = RunMsg
            If msg Is Nothing Then msg = ""
            host = FromHost
            If host Is Nothing Then host = ""

            ' A default or maximum date is replaced by Now, as in EventEnqueue.
            If EventTime = Nothing Then EventTime = Now
            If EventTime = Date.MaxValue Then EventTime = Now
            ev_time = EventTime

            voice_command = VoiceCMD
            If voice_command Is Nothing Then voice_command = ""

            Phone_Line = PhoneLine
        End Sub

        ''' <summary>
        ''' Runs one event: records it as the last triggered event, runs each action in order
        ''' through EventActionExec, sets Triggered for TriggerEvent_local's wait, deletes one-shot
        ''' events, and removes the thread's entry from gEventThreads. An ordinary exception in an
        ''' action ends the remaining actions but still reaches the steps after the loop.
        ''' </summary>
        Public Sub EventProcess()
            Dim acto As EvAct_BASE
            Dim egroup As String = ""
            Dim reasonmsg As String

            Try

                ' The previous last-event values are copied to the PRE variables before being
                ' overwritten with this event's name, time and group-and-name text.
                gPRELastEventTriggered = gLastEventTriggeredFull
                gPRELastEventTriggeredTime = gLastEventTriggeredTime
                gLastEventTriggered = evToRun.Name
                gLastEventTriggeredTime = ev_time
                ' Example: group "Lights" and event "Porch On" give "Lights Porch On"; an event
                ' without a group gives just its name.
                gLastEventTriggeredFull = If(evToRun.EvGroup Is Nothing, "", evToRun.EvGroup.Group & " ") & evToRun.Name

                If gPRELastEventTriggered Is Nothing Or gPRELastEventTriggered = "" Then
                    SetLastEventVariables(gPRELastEventTriggered, gPRELastEventTriggeredTime)
                End If

                ' Last_Trigger_Time is the queued reference time, not the time the actions start.
                evToRun.Last_Trigger_Time = ev_time

                If evToRun.MiscCheck(evMISC.EVNO_LOG) = False Then
                    WriteMon("Event", "Event Trigger """ & Global_Utils.EventName(evToRun.evRef) & """")
                    If (gDebug And DEBUG_EVENTS) <> 0 Then
                        fDEBUG_EVENTS("Event Trigger Event " & evToRun.Name)
                    End If
                End If

                Dim eA() As EvAct_BASE = evToRun.Actions.GetAll
                If eA.Count > 0 Then
                    For Each acto In eA
                        If acto IsNot Nothing Then
                            Select Case acto.Action_Type
                            End Select
                            Try
                                ' The runtime raises a ThreadAbortException again at the end of
                                ' its catch block unless the abort is reset, so after the cancel
                                ' message it reaches the outer handler, which leaves the method
                                ' without setting Triggered, deleting the event or removing the
                                ' thread's entry.
                                EventActionExec(evToRun, acto, host, ev_time, voice_command, "Event: " & evToRun.Name, "SYSTEM", Phone_Line, 2, False)
                            Catch ex As Threading.ThreadAbortException
                                WriteMon("Event", "Event " & evToRun.Name & " cancelled by request")
                            Catch ex As Exception
                                WriteMon("Event", "Event " & evToRun.Name & " cancelled due to error: " & ex.Message)
                                ' Any other error stops the remaining actions, but Triggered is
                                ' still set and a one-shot event still deleted below.
                                Exit For
                            End Try
                        End If
                    Next
                End If

                evToRun.Triggered = True 'Used to 'wait' for event to finish if necessary
                ' One-shot events, such as those DelayTriggerLocal creates, are deleted from the
                ' database and the manager after their actions; EvLog's result decides whether the
                ' deletion is logged.
                If evToRun.MiscCheck(evMISC.DEL_AFTER_TRIG) = True Then
                    Dim reason As Boolean 'True = there is a reason to report this
                    reason = EvLog(evToRun)
                    ' The group-and-name text is built before the event is removed.
                    egroup = If(evToRun.EvGroup Is Nothing, "", evToRun.EvGroup.Group & " ") & evToRun.Name

                    DoDBConfigItem(DBDoWhat.DeleteEvent, evToRun, evToRun.evRef)
                    EventManager.RemoveEvent(evToRun.evRef)

                    If reason = True Then
                        WriteMon("Event", "Deleting event after run: """ & egroup & """")
                    End If
                End If

                Try
                    ' Removes the entry ProcessEventItem added under this thread's name; when the
                    ' current thread's name is not a key, nothing is removed, and errors here are
                    ' ignored.
                    SyncLock gEventThreadsLock
                        If System.Threading.Thread.CurrentThread.Name IsNot Nothing Then
                            If (gEventThreads.ContainsKey(System.Threading.Thread.CurrentThread.Name)) Then
                                gEventThreads.Remove(System.Threading.Thread.CurrentThread.Name)
                            End If
                        End If
                    End SyncLock
                Catch ex As Exception
                End Try

            Catch ex00 As Threading.ThreadAbortException
                Exit Sub
            Catch async As Exception
                reasonmsg = gLastEventTriggered & " Exception " & async.Message
                WriteMon("Error", reasonmsg & " at " & async.StackTrace)
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Selects the extra pass HandleTimeChange makes at 00:00 (Morning) and 12:00 (Noon).
    ''' </summary>
    Private Enum enumSpecialProcessing
        No_Processing = 0
        Morning = 1
        Noon = 2
    End Enum

End Module
