' Runs the Z-Wave worker loop until the thread is aborted. Each pass picks at most one unit of
' work from several queues in a fixed priority order and dispatches it to a controller interface,
' or sleeps briefly when there is nothing to do. A round-robin scan over the zwPollQ flag array
' turns pending per-node poll flags into POLL_NODE entries, and about once a second the separate
' poll thread is signalled. Shared flags such as Replicating, RestartingZWI, SyncingNodes,
' PollingSuspended and Optimizing hold work back, and stopwatches force stuck flags clear after
' fixed timeouts. Callers get results through fields on the dequeued zwque_entry, mainly completed
' and the response_* fields, and some commands go back through RequeueCommand for a later pass.
Option Strict Off
Option Explicit On

Imports System.Management
Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Variables"
#Region "Execute Thread"
    ''' <summary>
    ''' Meant as a thread entry point. The While loop below has no exit, so the method ends only
    ''' when an exception escapes it, such as a ThreadAbortException, which .NET raises again after
    ''' its Catch block runs. Each pass handles at most one queue item.
    ''' </summary>
    Public Sub ExecThreadProc()
        '=======================================================
        ' This sub runs on a thread to drain the command queues
        '=======================================================

        If ThreadLogging Then
            ' When thread logging is on, the thread is registered with AddSystemThread if its name
            ' is missing or blank. Calling Name.Trim on a Nothing name throws, and that Catch
            ' registers the thread as well. The outer Try keeps any registration failure from
            ' stopping the worker.
            Try
                Try
                    If System.Threading.Thread.CurrentThread.Name Is Nothing Then AddSystemThread(System.Threading.Thread.CurrentThread)
                Catch ex As Exception
                    AddSystemThread(System.Threading.Thread.CurrentThread)
                End Try
                Try
                    If System.Threading.Thread.CurrentThread.Name.Trim = "" Then AddSystemThread(System.Threading.Thread.CurrentThread)
                Catch ex As Exception
                    AddSystemThread(System.Threading.Thread.CurrentThread)
                End Try
            Catch ex As Exception
            End Try
        End If

        ' These locals are declared outside the loop, so they keep their values from one pass to
        ' the next. PollCommandGenerated carries a poll that was found but not yet served.
        ' nodelevel is passed back into Request_Node_Level_Real on the next read.
        Dim nodelevel As Integer
        Dim CI As clsZWCI_Data
        Dim PollCommandGenerated As Boolean = False
        Dim QueueName As String = ""
        Dim NewCmd As zwque_entry
        Dim zwInterface As ZwaveAPI = Nothing
        Dim LevelData As SetLevelData = Nothing
        ' SWATCH measures how long dispatch has been held back by replication or a controller
        ' restart. SPollWatch measures how long SyncingNodes has been set. SIntPollWatch paces the
        ' once-a-second poll-thread signal.
        Dim SWATCH As Stopwatch = Nothing
        Dim SPollWatch As Stopwatch = Nothing
        Dim SIntPollWatch As Stopwatch = Nothing
        While (True)
            Try
                ' The stopwatches and the indicator queue are created lazily inside the Try. A
                ' failure here is caught, and the next pass tries again instead of the thread
                ' ending.
                If SWATCH Is Nothing Then SWATCH = New Stopwatch
                If SIntPollWatch Is Nothing Then
                    SIntPollWatch = New Stopwatch
                    SIntPollWatch.Start()
                End If
                If Not SIntPollWatch.IsRunning Then SIntPollWatch.Start()
                If SPollWatch Is Nothing Then
                    SPollWatch = New Stopwatch
                End If
                If zwCooperIndicatorQ Is Nothing Then zwCooperIndicatorQ = New Queue
                ' Cleared on every pass so an interface resolved for the previous item is not
                ' reused. The branches below must find one again or fall back to zwave1.
                zwInterface = Nothing
                ' ReDim 233 gives indices 0 to 233. The scans below cover 1 to UBound, so slot 0
                ' is never polled. Each True slot marks a node id whose poll is due.
                If zwPollQ Is Nothing Then ReDim zwPollQ(233)

                ' A poll may have been found on an earlier pass while a higher-priority queue took
                ' that pass. In that case the same PollIndex is kept so the poll is not lost, and
                ' only its range is clamped.
                If PollCommandGenerated Then
                    If PollIndex > UBound(zwPollQ) Then PollIndex = 1
                Else
                    PollCommandGenerated = False
                    ' Round-robin search: scan from just after the last polled node to the end,
                    ' then wrap round from 1 up to the old position. Example: PollIndex was 10 and
                    ' only slots 5 and 40 are True; it becomes 11 and the first loop stops at 40.
                    ' If only slot 5 were True, the first loop finds nothing and the second scans
                    ' 1 to 10 and picks 5.
                    PollIndex = PollIndex + 1
                    If PollIndex > UBound(zwPollQ) Then PollIndex = 1
                    For i As Integer = PollIndex To UBound(zwPollQ)
                        If (i > 0) And (i <= UBound(zwPollQ)) Then
                            If zwPollQ(i) Then
                                PollCommandGenerated = True
                                PollIndex = i
                                Exit For
                            End If
                        End If
                    Next
                    ' The wrap-around scan is skipped when PollIndex is 1, because the forward
                    ' scan has already covered every slot.
                    If Not PollCommandGenerated And PollIndex > 1 Then
                        For i As Integer = 1 To PollIndex - 1
                            If (i > 0) And (i <= UBound(zwPollQ)) Then
                                If zwPollQ(i) Then
                                    PollCommandGenerated = True
                                    PollIndex = i
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                End If

                ' About once a second, and only while none of the blocking flags is set, the poll
                ' thread is checked and then woken through PollThread_AREV. The timer restarts
                ' only after a signal. While a flag blocks the signal, the elapsed time stays
                ' above 1000 ms, so the signal goes out on the first pass after the flag clears.
                If SIntPollWatch.ElapsedMilliseconds > 1000 Then
                    If Not Optimizing And Not PollingSuspended And Not Replicating And Not gInShutDown And Not gloading And Not gStartShutdown Then
                        PollThread_Start_Check()
                        If Not PollThread_AREV Is Nothing Then PollThread_AREV.Set()
                        SIntPollWatch.Stop()
                        SIntPollWatch.Reset()
                        SIntPollWatch.Start()
                    End If
                End If

                ' The empty branch means there is no work; control falls to the delay path. The
                ' indicator queue is part of this test.
                If Not PollCommandGenerated And zwCmdQ.Count < 1 And zwWakeUpQ.Count < 1 And zwCooperIndicatorQ.Count < 1 And zwStatPollQ.Count < 1 And SetLevelQ.Count < 1 Then
                Else
                    ' SWATCH is restarted only when it is stopped. Over consecutive passes that
                    ' wait on replication or a restart it therefore counts the total wait. It is
                    ' stopped once an item reaches dispatch.
                    If Not (SWATCH.IsRunning) Then
                        SWATCH.Reset()
                        SWATCH.Start()
                    End If
                    ' Nothing is dispatched while replication is in progress, and the pass goes to
                    ' the delay path instead. After 300 seconds of continuous waiting, both
                    ' replication indicators are forced to done so the queues can drain again.
                    If zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_STARTED Or Replicating Then
                        Application.DoEvents()
                        ' The Mod 5 test on the current second limits this message to every fifth
                        ' second. Because passes are about 50 ms apart, several messages can still
                        ' be written within that one second.
                        If gDebug And DEBUG_ZWAVE_BIT Then If Microsoft.VisualBasic.DateAndTime.Second(Now) Mod 5 = 0 Then WriteDebugLog("Z-Wave Exec Thread waiting on replication to finish (1)...", DEBUG_ZWAVE_BIT, False, False, False, False, False)
                        Application.DoEvents()
                        ' Reaching 300 seconds is the only way out of this wait other than the
                        ' flags clearing by themselves. After the reset, the same pass goes on
                        ' toward dispatch.
                        If SWATCH.Elapsed.TotalSeconds > 300 Then
                            SWATCH.Stop()
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("StopWatch Safety is resetting the replication flag (1).")
                            WriteMon("Warning", "A Z-Wave Replication flag appears to have been stuck - it is being reset after 5 minutes.", "")
                            zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_DONE
                            Replicating = False
                        Else
                            GoTo FinishedWithDelay
                        End If
                    End If

                    ' SPollWatch runs for as long as SyncingNodes stays set and is cleared as soon
                    ' as the flag drops. Its elapsed time is therefore the length of the current
                    ' sync, which the 899-second checks further down use.
                    If SyncingNodes Then
                        If Not (SPollWatch.IsRunning) Then
                            SPollWatch.Reset()
                            SPollWatch.Start()
                        End If
                    Else
                        If SPollWatch.IsRunning Then
                            SPollWatch.Stop()
                            SPollWatch.Reset()
                        End If
                    End If
                    ' A controller restart blocks dispatch the same way replication does. The
                    ' limit here is 30 seconds, measured by the same SWATCH, after which
                    ' RestartingZWI is cleared.
                    If RestartingZWI Then
                        If gDebug And DEBUG_ZWAVE_BIT Then If Microsoft.VisualBasic.DateAndTime.Second(Now) Mod 5 = 0 Then WriteDebugLog("Z-Wave Exec Thread waiting on Controller Restart...", DEBUG_ZWAVE_BIT, False, False, False, False, False)
                        If SWATCH.Elapsed.TotalSeconds > 30 Then
                            SWATCH.Stop()
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("StopWatch Safety is resetting the RESTART flag.")
                            WriteMon("Warning", "A Z-Wave interface restart flag appears to have been stuck - it is being reset after 30 seconds.", "")
                            RestartingZWI = False
                        Else
                            GoTo FinishedWithDelay
                        End If
                    End If
                    Application.DoEvents()
                    NewCmd = Nothing
                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW_EXEC("Checking Z-Wave Command Queues...")
                    ' Queue priority is: wake-up queue, command queue, indicator queue,
                    ' status-page polls, then the generated round-robin poll. Only one branch runs
                    ' per pass. The wake-up and indicator branches do their work right here and
                    ' leave NewCmd as Nothing, so they skip the dispatch Select below.
                    If zwWakeUpQ.Count > 0 And Not Replicating Then
                        HandleWakeUpQ()
                    ElseIf zwCmdQ.Count > 0 Then
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW_EXEC("Handling COMMAND")
                        If zwCmdQ.Count > 4 Then
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("The Z-Wave command queue has " & zwCmdQ.Count.ToString & " entries.")
                        End If
                        ' Dequeue is wrapped in a Try because the queue may empty between the
                        ' Count check and this call. An empty or failed dequeue ends the pass
                        ' without the sleep.
                        Try
                            NewCmd = zwCmdQ.Dequeue
                        Catch ex As Exception
                            NewCmd = Nothing
                        End Try
                        If NewCmd Is Nothing Then GoTo FinishedWithoutDelay
                        QueueName = "Command"
                        ' These five command types skip the per-node interface lookup. The Select
                        ' runs four of them directly on zwave1 and the multicast one through
                        ' SendRawBytesLocalMulti. The fallback after these branches also sets
                        ' zwInterface to zwave1 for them.
                        If NewCmd.command_type <> command_type_values.ADD_NODE_TO_NETWORK And NewCmd.command_type <> command_type_values.REMOVE_NODE_FROM_NETWORK And NewCmd.command_type <> command_type_values.NODE_STOP And NewCmd.command_type <> command_type_values.SEND_RAW_BYTES_MULTI And NewCmd.command_type <> command_type_values.GET_CONTROLLER_INFO Then
                            ' Interface lookup order is the device's own node id, then the entry's
                            ' nodeid. The primary zwave1 is used only when that nodeid is not
                            ' valid. A valid nodeid whose interface is not operational is reported
                            ' and marked completed instead of falling back.
                            If NewCmd.dv IsNot Nothing Then
                                If ValidNode(NewCmd.dv.zwave_nodeid) Then zwInterface = GetInterfaceZWAPI(NewCmd.dv.zwave_nodeid)
                            End If
                            If zwInterface Is Nothing Then
                                If ValidNode(NewCmd.nodeid) Then
                                    zwInterface = GetInterfaceZWAPI(NewCmd.nodeid)
                                Else
                                    zwInterface = zwave1
                                End If
                            End If
                            If zwInterface Is Nothing Then
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("BravoBex cannot handle a Z-Wave command because the requested Z-Wave interface is not operational. (Command # " & NewCmd.command_type.ToString & ")")
                                WriteMon("Error", "BravoBex cannot handle a Z-Wave command because the requested Z-Wave interface is not operational. (Command # " & NewCmd.command_type.ToString & ")", "")
                                NewCmd.completed = True
                                GoTo FinishedWithoutDelay
                            End If
                        End If
                    ElseIf zwCooperIndicatorQ.Count > 0 Then
                        ' Indicator entries are clsZWCI_Data objects passed straight to
                        ' Recheck_Cooper_Indicators. Errors are only logged, so one bad entry does
                        ' not stop the queue.
                        Try
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW_EXEC("Handling INDICATORS")
                            CI = zwCooperIndicatorQ.Dequeue
                            If Not CI Is Nothing Then
                                Recheck_Cooper_Indicators(CI)
                            End If
                        Catch ex As Exception
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Exception in ExecThreadProc checking indicators: " & ex.Message)
                        End Try
                    ElseIf zwStatPollQ.Count > 0 Then
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW_EXEC("Handling STATUS PAGE POLL item")
                        Try
                            NewCmd = zwStatPollQ.Dequeue
                        Catch ex As Exception
                            NewCmd = Nothing
                        End Try
                        If NewCmd Is Nothing Then GoTo FinishedWithoutDelay
                        ' Status-page polls use the same "Command" queue name. Unlike the command
                        ' queue, there is no fallback to zwave1 here. If neither the device nor
                        ' the nodeid resolves an interface, the entry is marked completed and an
                        ' error is reported.
                        QueueName = "Command"
                        If NewCmd.dv IsNot Nothing Then
                            If ValidNode(NewCmd.dv.zwave_nodeid) Then zwInterface = GetInterfaceZWAPI(NewCmd.dv.zwave_nodeid)
                        End If
                        If zwInterface Is Nothing Then
                            If ValidNode(NewCmd.nodeid) Then
                                zwInterface = GetInterfaceZWAPI(NewCmd.nodeid)
                            End If
                        End If
                        If zwInterface Is Nothing Then
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (poll) initiated from the status page because the requested Z-Wave interface is not operational.")
                            WriteMon("Error", "BravoBex cannot handle a Z-Wave command (poll) initiated from the status page because the requested Z-Wave interface is not operational.", "")
                            NewCmd.completed = True
                            GoTo FinishedWithoutDelay
                        End If
                    ElseIf PollCommandGenerated And Not Replicating Then
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW_EXEC("Handling POLL for node " & PollIndex.ToString)
                        ' The flag is used up here, so the next pass searches again from PollIndex
                        ' + 1. The node's zwPollQ slot stays True until its poll runs. A node with
                        ' no device is therefore skipped now and reached again on a later cycle.
                        PollCommandGenerated = False
                        NewCmd = New zwque_entry
                        Try
                            NewCmd.dv = Find_First_Device_Using_ZWave_NodeID(PollIndex)
                        Catch ex As Exception
                            NewCmd.dv = Nothing
                        End Try
                        If NewCmd.dv Is Nothing Then GoTo FinishedWithoutDelay
                        ' When the node's interface is down, the poll is dropped for this cycle.
                        ' The poll time is stamped, the pending flag is cleared and the device's
                        ' poll timer is reloaded from its poll rate, so the poll is not retried at
                        ' once.
                        zwInterface = GetInterfaceZWAPI(PollIndex)
                        If zwInterface Is Nothing Then
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("BravoBex cannot handle a Z-Wave POLL command for node " & PollIndex.ToString & " because the requested Z-Wave interface is not operational.")
                            WriteMon("Error", "BravoBex cannot handle a Z-Wave POLL command for node " & PollIndex.ToString & " because the requested Z-Wave interface is not operational.", "")
                            zwPollTrans(PollIndex) = Now
                            zwPollQ(PollIndex) = False
                            NewCmd.dv.zwave_polltimer = NewCmd.dv.zwave_pollrate
                            NewCmd.completed = True
                            GoTo FinishedWithoutDelay
                        End If
                        ' The built entry has command_type POLL_NODE. The Select handles it in the
                        ' same Case as Poll_Node, because Visual Basic identifiers are not case
                        ' sensitive.
                        NewCmd.command_type = command_type_values.POLL_NODE
                        NewCmd.nodeid = PollIndex
                        QueueName = "Poll"
                    End If
                    ' Dispatch starts here, so the replication and restart wait timer is stopped.
                    ' A later wait restarts it from zero.
                    SWATCH.Stop()
                    If NewCmd Is Nothing Then
                        GoTo FinishedWithoutDelay
                    End If
                    ' Covers the five types that skipped the lookup above, plus any branch that
                    ' left zwInterface unset.
                    If zwInterface Is Nothing Then zwInterface = zwave1
                    If gDebug And DEBUG_ZWAVE_BIT Then
                        Dim CommandTypeName As String = ""
                        Try
                            ' Enum.GetName returns Nothing for a value with no named member. The
                            ' IsNullOrEmpty test below turns that into a marker string for the
                            ' log.
                            CommandTypeName = [Enum].GetName(GetType(command_type_values), NewCmd.command_type)
                        Catch ex As Exception
                            CommandTypeName = "Unknown"
                        End Try
                        If String.IsNullOrEmpty(CommandTypeName) Then CommandTypeName = "EXCEPTION NULL SCMD"
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Z-Wave is issuing Command type: " & QueueName & ", sub-type=" & CommandTypeName)
                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW_EXEC("Handling COMMAND=" & QueueName & ", sub-type=" & CommandTypeName & " Node=" & NewCmd.nodeid.ToString & " Wait=" & NewCmd.wait.ToString & IIf(Not NewCmd.dv Is Nothing, " Device=" & DeviceName(NewCmd.dv), ""))
                    End If
                    Application.DoEvents()
                    ' Each Case either sets the result fields and completed on the entry, or hands
                    ' the entry to RequeueCommand under QueueName so a later pass retries it. Most
                    ' device-facing cases requeue while Replicating. The neighbor-update and
                    ' level-read cases also requeue while SyncingNodes is set.
                    Select Case NewCmd.command_type
                        Case command_type_values.REMOVE_NODE_FROM_NETWORK
                            NewCmd.response_boolean = zwave1.FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK__NodeAny()
                            NewCmd.completed = True
                        Case command_type_values.NODE_STOP
                            zwave1.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop(False)
                            NewCmd.completed = True
                        Case command_type_values.ADD_NODE_TO_NETWORK
                            NewCmd.response_boolean = zwave1.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeAny()
                            NewCmd.completed = True
                        Case command_type_values.GET_CONTROLLER_INFO
                            zwave1.GetControllerInfo()
                            NewCmd.completed = True
                        Case command_type_values.REMOVE_FAILED_NODE
                            RemoveFailedNodeReal(NewCmd.nodeid)
                            NewCmd.completed = True
                        Case command_type_values.ADD_NODE_TO_NETWORK_REAL
                            ' ADD_NODE_TO_NETWORK_REAL uses the resolved interface rather than
                            ' zwave1. It stores the boolean returned by the NodeStop call as its
                            ' response.
                            NewCmd.response_boolean = zwInterface.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__NodeStop(False)
                            NewCmd.completed = True
                        Case command_type_values.ASSIGN_RETURN_ROUTE
                            If Replicating Then
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                ' Return-route assignment runs twice. The first pass sends with
                                ' SecondTime False, then sets SecondTime and requeues. The
                                ' requeued entry sends again with SecondTime True, and only that
                                ' second return value goes into response_integer before the entry
                                ' is completed.
                                Dim RetVal As ZW_Constants.ARR_Returns = zwInterface.FUNC_ID_ZW_ASSIGN_RETURN_ROUTE(NewCmd.nodeid, NewCmd.dest_nodeid, NewCmd.SecondTime)
                                If NewCmd.SecondTime = False Then
                                    NewCmd.SecondTime = True
                                    RequeueCommand(NewCmd, QueueName)
                                Else
                                    NewCmd.response_integer = RetVal
                                    NewCmd.completed = True
                                End If
                            End If
                        Case command_type_values.DELETE_RETURN_ROUTE
                            If Replicating Then
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                zwInterface.FUNC_ID_ZW_DELETE_RETURN_ROUTE(NewCmd.nodeid)
                                NewCmd.completed = True
                            End If
                        Case command_type_values.Send_NULL
                            ' Send_NULL resolves the interface again from nodeid alone, discarding
                            ' any interface found through the device. It reports False when that
                            ' node's interface is down.
                            zwInterface = GetInterfaceZWAPI(NewCmd.nodeid)
                            If zwInterface Is Nothing Then
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("BravoBex cannot handle a Z-Wave 'Send Null' command because the requested Z-Wave interface is not operational.")
                                WriteMon("Error", "BravoBex cannot handle a Z-Wave 'Send Null' command because the requested Z-Wave interface is not operational.", "")
                                NewCmd.response_boolean = False
                                NewCmd.completed = True
                                GoTo FinishedWithoutDelay
                            End If
                            NewCmd.response_boolean = zwInterface.COMMAND_CLASS_NO_OPERATION(NewCmd.nodeid, NewCmd.TransmitOptions)
                            NewCmd.completed = True
                        Case command_type_values.Get_Controller_Route
                            If Replicating Then
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                ' The routing-table line is read with GetReportBuf(0, 128, False)
                                ' only when the request succeeds. On failure response_bytes keeps
                                ' whatever it held, and the entry is still completed.
                                If zwInterface.FUNC_ID_GET_ROUTING_TABLE_LINE(NewCmd.nodeid, NewCmd.RemoveNonRepeatingNodes) Then
                                    Try
                                        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW_THREAD("Thread GetBuf: " & System.Threading.Thread.CurrentThread.Name & " (" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & ") is calling GetReportBuf from ExecThreadProc.")
                                    Catch ex As Exception
                                    End Try
                                    NewCmd.response_bytes = ZwaveAPI.GetReportBuf(0, 128, False)
                                End If
                                NewCmd.completed = True
                            End If
                        Case command_type_values.GET_NODE_PROTOCOL_INFO
                            If Replicating Then
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                ' PollingSuspended is held True only around the node-info request.
                                ' The Try makes sure the flag is reset to False even when the
                                ' request throws, so polling is not left off.
                                PollingSuspended = True
                                Try
                                    NewCmd.CommandStarted = Now
                                    NewCmd.response_boolean = zwInterface.FUNC_ID_ZW_REQUEST_NODE_INFO(NewCmd.nodeid, False)
                                Catch ex As Exception
                                    NewCmd.response_boolean = False
                                End Try
                                PollingSuspended = False
                                NewCmd.completed = True
                            End If
                        ' Both grouping-limit types share one Case and choose the call by
                        ' command_type. returned_level is -1 when the call throws.
                        Case command_type_values.Get_AG_Max, command_type_values.GET_MULTI_CHANNEL_ASSOCIATION_GROUPINGS_LIMIT
                            If Replicating Then
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                PollingSuspended = True
                                Try
                                    NewCmd.CommandStarted = Now
                                    If NewCmd.command_type = command_type_values.Get_AG_Max Then
                                        NewCmd.returned_level = gZwave.Get_Assoc_Groupings_Limit_Real(NewCmd.dv)
                                    Else
                                        NewCmd.returned_level = gZwave.Get_Multi_Channel_Assoc_Groupings_Limit_Real(NewCmd.dv)
                                    End If
                                Catch ex As Exception
                                    NewCmd.returned_level = -1
                                End Try
                                PollingSuspended = False
                                NewCmd.completed = True
                            End If
                        Case command_type_values.REQUEST_NEIGHBOR_UPDATE_Only
                            If Replicating Or SyncingNodes Then
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                ' Setting PollingSuspended and Optimizing also stops the
                                ' once-a-second poll-thread signal at the top of the loop while
                                ' the call runs. A False response on the first try requeues the
                                ' entry once with SecondTime True. A second failure is completed
                                ' with response_boolean False.
                                PollingSuspended = True
                                Optimizing = True
                                Try
                                    NewCmd.response_boolean = zwInterface.FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE(NewCmd.nodeid, NewCmd.SecondTime)
                                Catch ex As Exception
                                    NewCmd.response_boolean = False
                                End Try
                                If Not NewCmd.response_boolean And Not NewCmd.SecondTime Then
                                    NewCmd.SecondTime = True
                                    RequeueCommand(NewCmd, QueueName)
                                    PollingSuspended = False
                                    Optimizing = False
                                Else
                                    PollingSuspended = False
                                    Optimizing = False
                                    NewCmd.completed = True
                                End If
                            End If
                        Case command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS, command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly, command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS, command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly
                            If Replicating Or SyncingNodes Then
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                Try
                                    Dim RetVal As ZW_Constants.RNNU_ARR_Returns
                                    Dim LastNodeSuccess As Boolean = False
                                    Dim LastNodeARRDone As Boolean = False
                                    Dim RNNU_Success As Boolean = False
                                    ' A node count of 0 is replaced by 120 before the optimize
                                    ' wait time is computed, so the wait is never based on a count
                                    ' of zero.
                                    Dim NumOfNodes As Integer = GetNumberOfNodes()
                                    If NumOfNodes = 0 Then NumOfNodes = 120
                                    Dim OWait As TimeSpan = Get_Optimize_WaitTime(NumOfNodes)
                                    ' The four variants differ in two arguments: the eighth is 0
                                    ' for the FULL forms and 1 for the NoARR forms, and the
                                    ' Quietly forms pass an extra True. The Case admits only these
                                    ' four types, so one of these branches always runs.
                                    If NewCmd.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS Then
                                        RetVal = RequestNodeNeighborUpdate_ProcessNode(NewCmd.dv, NewCmd.response_string, LastNodeSuccess, LastNodeARRDone, RNNU_Success, OWait, True, 0)
                                    ElseIf NewCmd.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly Then
                                        RetVal = RequestNodeNeighborUpdate_ProcessNode(NewCmd.dv, NewCmd.response_string, LastNodeSuccess, LastNodeARRDone, RNNU_Success, OWait, True, 0, True)
                                    ElseIf NewCmd.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS Then
                                        RetVal = RequestNodeNeighborUpdate_ProcessNode(NewCmd.dv, NewCmd.response_string, LastNodeSuccess, LastNodeARRDone, RNNU_Success, OWait, True, 1)
                                    ElseIf NewCmd.command_type = command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly Then
                                        RetVal = RequestNodeNeighborUpdate_ProcessNode(NewCmd.dv, NewCmd.response_string, LastNodeSuccess, LastNodeARRDone, RNNU_Success, OWait, True, 1, True)
                                    End If
                                    NewCmd.returned_level = RetVal
                                    ' Result mapping: success on the last node gives True, and so
                                    ' does a completed return route together with a successful
                                    ' neighbor update. A failed neighbor update also gives True,
                                    ' but with a message in response_string. Example:
                                    ' LastNodeSuccess False, LastNodeARRDone False and
                                    ' RNNU_Success True fall through to False.
                                    If LastNodeSuccess Then
                                        NewCmd.response_boolean = True
                                    ElseIf LastNodeARRDone And RNNU_Success Then
                                        NewCmd.response_boolean = True
                                    ElseIf Not RNNU_Success Then
                                        NewCmd.response_string = "Add Return Route Failed or Not Done"
                                        NewCmd.response_boolean = True
                                    Else
                                        NewCmd.response_boolean = False
                                    End If
                                Catch ex As Exception
                                    NewCmd.response_boolean = False
                                    NewCmd.response_string = "REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS Exception: " & ex.Message
                                End Try
                                NewCmd.completed = True
                            End If
                        Case command_type_values.GET_NODE_LEVEL, command_type_values.Poll_Node
                            If Replicating Or SyncingNodes Then
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                If NewCmd.dv IsNot Nothing Then
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Handling ZW command from the " & QueueName & " queue, command is " & NewCmd.command_type.ToString & " node is " & NewCmd.nodeid.ToString & " (" & NewCmd.dv.location & " " & NewCmd.dv.Name & ").")
                                    ' The poll time is stamped before the read, so zwPollTrans
                                    ' records when the latest poll started, whatever the result.
                                    If ValidNode(NewCmd.nodeid) Then zwPollTrans(NewCmd.nodeid) = Now
                                    If NewCmd.command_type = command_type_values.GET_NODE_LEVEL Then
                                        nodelevel = Request_Node_Level_Real(NewCmd.dv, nodelevel, True, True)
                                        ' Applies only to manufacturer id 5 with a product type
                                        ' above &H4840. Every other device gets a single read.
                                        If NewCmd.dv.zwave_MFG_ID = 5 And NewCmd.dv.zwave_MFG_Prod_Type > &H4840S Then
                                            'Multichannel device (Ensure dealing with proper level)
                                            If nodelevel > 0 Then
                                                ' Reads again up to five times, 0.75 s apart, until
                                                ' two reads in a row agree. Example: a first read of
                                                ' 50 followed by re-reads of 60 and 60 stops the
                                                ' loop at 60 after two waits. If the reads never
                                                ' agree, the fifth re-read is kept, adding at most
                                                ' five waits.
                                                Dim Old_Level As Integer = nodelevel
                                                For i As Integer = 1 To 5
                                                    wait(0.75)
                                                    nodelevel = Request_Node_Level_Real(NewCmd.dv, nodelevel, True, True)
                                                    If nodelevel = Old_Level Then Exit For
                                                    Old_Level = nodelevel
                                                Next
                                            End If
                                        End If
                                        ' Clearing the node's zwPollQ slot ends its pending poll.
                                        ' Reloading zwave_polltimer from zwave_pollrate below
                                        ' restarts the device's poll interval.
                                        If ValidNode(NewCmd.nodeid) Then zwPollQ(NewCmd.nodeid) = False
                                        NewCmd.returned_level = nodelevel
                                    Else
                                        ' Poll_Node reads all of the device's levels and waits for
                                        ' them, instead of returning a single level.
                                        GetAllLevels(NewCmd.dv, eWaitOrNot.Wait, True, True)
                                        If ValidNode(NewCmd.nodeid) Then zwPollQ(NewCmd.nodeid) = False
                                    End If
                                    NewCmd.dv.zwave_polltimer = NewCmd.dv.zwave_pollrate
                                End If
                                ' The entry is completed even when dv is Nothing. In that case
                                ' nothing is read, returned_level keeps its old value, and the
                                ' node's poll flag is left as it was.
                                NewCmd.completed = True
                            End If
                        Case command_type_values.AllLevels
                            ' AllLevels is requeued only during replication, not during node sync.
                            ' It runs the stored hc, dc, command and brightness fields through
                            ' ExecNow_ZWave.
                            If Replicating Then
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                If NewCmd.dv IsNot Nothing Then
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then WriteDebugLog("Handling ZW command from the " & QueueName & " queue, command is " & NewCmd.command_type.ToString & " node is " & NewCmd.nodeid.ToString & " (" & NewCmd.dv.location & " " & NewCmd.dv.Name & ").", DEBUG_ZWAVE_BIT, False, False, False, False, False)
                                    If ValidNode(NewCmd.nodeid) Then zwPollQ(NewCmd.nodeid) = False
                                    Dim DevName As String = DeviceName(NewCmd.dv)
                                    ExecNow_ZWave(NewCmd.dv, NewCmd.hc, NewCmd.dc, NewCmd.command, NewCmd.brightness, True)
                                    NewCmd.dv.zwave_polltimer = NewCmd.dv.zwave_pollrate
                                End If
                                NewCmd.completed = True
                            End If
                        Case command_type_values.SEND_RAW_STRING
                            ' Raw string sends run even during replication. The node's pending
                            ' poll is cleared first, and the reply comes back as a string from
                            ' SendRawLocal.
                            If ValidNode(NewCmd.nodeid) Then zwPollQ(NewCmd.nodeid) = False
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then WriteDebugLog("Handling ZW command from the " & QueueName & " queue, command is " & NewCmd.command_type.ToString & " node is " & NewCmd.nodeid.ToString & " data is:" & NewCmd.data_string, DEBUG_ZWAVE_BIT, False, False, False, False, False)

                            NewCmd.response_string = SendRawLocal(NewCmd.nodeid, NewCmd.data_string, NewCmd.data_length, NewCmd.wait, NewCmd.Func_ID, NewCmd.MoreMatch)
                            NewCmd.completed = True
                        Case command_type_values.SEND_RAW_BYTES_BYTES
                            If ValidNode(NewCmd.nodeid) Then zwPollQ(NewCmd.nodeid) = False
                            NewCmd.response_bytes = zwInterface.API_SendProtocolRaw(NewCmd.data_bytes, NewCmd.data_length, NewCmd.wait, NewCmd.nodeid, NewCmd.Func_ID, NewCmd.MoreMatch, NewCmd.SecondTime)
                            ' A Nothing reply on the first try is retried once by requeueing with
                            ' SecondTime True. The second attempt is completed whatever it
                            ' returns, so response_bytes can still be Nothing.
                            If NewCmd.response_bytes Is Nothing And NewCmd.SecondTime = False Then
                                NewCmd.SecondTime = True
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                NewCmd.completed = True
                            End If
                        Case command_type_values.SEND_RAW_BYTES_ZWAPI
                            If ValidNode(NewCmd.nodeid) Then zwPollQ(NewCmd.nodeid) = False

                            Dim hexString As String = ""
                            hexString = BytesToDebugString(NewCmd.data_bytes)
                            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Handling ZW command from the " & QueueName & " queue, command is " & NewCmd.command_type.ToString & " node is " & NewCmd.nodeid.ToString & ", Func_ID_Return=0x" & Hex(NewCmd.Func_ID) & ", bytes=" & hexString)
                            ' SendRawBytesLocal reports success as a boolean. The entry's
                            ' response_bytes field is passed to it along with the Secure flag.
                            NewCmd.response_boolean = SendRawBytesLocal(NewCmd.response_bytes, NewCmd.nodeid, NewCmd.data_bytes, NewCmd.data_length, NewCmd.wait, NewCmd.Func_ID, NewCmd.MoreMatch, NewCmd.Secure)
                            NewCmd.completed = True
                        Case command_type_values.SEND_RAW_BYTES_MULTI
                            ' A multicast send needs a non-empty data_string and otherwise reports
                            ' False. The brightness field doubles as a flag: 1 is passed as True
                            ' and any other value as False.
                            If Not String.IsNullOrEmpty(NewCmd.data_string) Then
                                Dim hexString As String = ""
                                hexString = BytesToDebugString(NewCmd.data_bytes)
                                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then WriteDebugLog("Handling ZW command from the " & QueueName & " queue, command is " & NewCmd.command_type.ToString & " sending Multicast, bytes=" & hexString, DEBUG_ZWAVE_BIT, False, False, False, False, False)
                                NewCmd.response_boolean = SendRawBytesLocalMulti(NewCmd.data_string, NewCmd.data_bytes, NewCmd.data_length, IIf(NewCmd.brightness = 1, True, False))
                            Else
                                NewCmd.response_boolean = False
                            End If
                            NewCmd.completed = True
                        Case command_type_values.SET_INDICATOR
                            If Replicating Then
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                ' Only the first byte of data_bytes is sent as the indicator
                                ' value, so data_bytes must hold at least one byte.
                                NewCmd.response_boolean = Set_Indicator_Real_Local(NewCmd.nodeid, NewCmd.data_bytes(0))
                                NewCmd.completed = True
                            End If
                        Case command_type_values.GET_INDICATOR
                            If Replicating Then
                                RequeueCommand(NewCmd, QueueName)
                            Else
                                ' The read waits for the reply, and the level goes into
                                ' returned_level.
                                NewCmd.returned_level = Get_Indicator_Real_Local(NewCmd.nodeid, eWaitOrNot.Wait)
                                NewCmd.completed = True
                            End If
                        Case Else
                            ' Unknown types are only logged, and their entry gets no result
                            ' fields.
                            If gDebug And DEBUG_ZWAVE_BIT Then WriteDebugLog("ExecThreadProc processed an unknown command: " & NewCmd.command_type.ToString, DEBUG_ZWAVE_BIT, False, False, False, False, False)
                    End Select
                    ' After each dispatch, a sync lasting more than 899 seconds (just under 15
                    ' minutes) is treated as stuck. SyncingNodes is cleared so commands that
                    ' requeue during a sync can run again.
                    If SyncingNodes Then
                        If SPollWatch.IsRunning Then
                            Application.DoEvents()
                            If SPollWatch.Elapsed.TotalSeconds > 899 Then
                                Application.DoEvents()
                                WriteMon("Z-Wave Warning", "SyncNodes Trap 1: BravoBex thinks it is still synchronizing nodes after 15 minutes - the command queue processing will now be resumed.", "")
                                SyncingNodes = False
                                SPollWatch.Stop()
                                SPollWatch.Reset()
                            End If
                        End If
                    End If
                    ' A pass that handled work goes straight to the next pass without sleeping, so
                    ' a backlog drains back to back.
                    GoTo FinishedWithoutDelay
                End If

FinishedWithDelay:
                ' The same stuck-sync check runs on the idle and waiting path, so the timeout also
                ' fires when nothing is being dispatched.
                If SyncingNodes Then
                    If SPollWatch.IsRunning Then
                        Application.DoEvents()
                        If SPollWatch.Elapsed.TotalSeconds > 899 Then
                            Application.DoEvents()
                            WriteMon("Z-Wave Warning", "SyncNodes Trap 1: BravoBex thinks it is still synchronizing nodes after 15 minutes - the command queue processing will now be resumed.", "")
                            SyncingNodes = False
                            SPollWatch.Stop()
                            SPollWatch.Reset()
                        End If
                    End If
                End If
                Application.DoEvents()
                ' Sleeps 50 ms only when the command queue is empty. If commands arrived in the
                ' meantime, the next pass starts at once.
                If zwCmdQ.Count < 1 Then
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(50)
                End If

            Catch ex As System.Threading.ThreadAbortException
                ' A thread abort after shutdown has started is expected and is not reported.
                ' Either way the abort is raised again after this Catch, which ends the loop.
                If Not gStartShutdown Then
                    WriteMon("Error", "Z-Wave Queue Proc experienced thread abort error " & Err.Number.ToString & ", " & ex.Message & " Line: " & Err.Erl.ToString, "")
                    If gDebug And DEBUG_ZWAVE_BIT Then WriteDebugLog("Z-Wave Queue Proc experienced thread abort error " & Err.Number.ToString & ", " & ex.Message & " Line: " & Err.Erl.ToString, DEBUG_ZWAVE_BIT, False, False, False, False, False)
                End If
            Catch ex As Exception
                ' Any other error is logged and the loop continues with the next pass, without the
                ' sleep. The sync, polling and optimize flags are cleared so a failure in the
                ' middle of a command cannot leave them set and block later work or polling.
                WriteMon("Error", "Z-Wave Queue Proc experienced error " & Err.Number.ToString & ", " & ex.Message & " Line: " & Err.Erl, "")
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Z-Wave Queue Proc experienced error " & Err.Number.ToString & ", " & ex.Message & " Line: " & Err.Erl)
                SyncingNodes = False
                PollingSuspended = False
                Optimizing = False
            End Try
' Target of every GoTo that ends a pass without the 50 ms sleep. The End While that follows begins
' the next pass.
FinishedWithoutDelay:
        End While
    End Sub
#End Region

#End Region 'ClsZwave


End Class
