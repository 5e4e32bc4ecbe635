' Runs device commands on one background worker thread. Exec copies a request into a ClsExecQ
' record, appends it to a synchronized queue and wakes ExecThread. ExecThread peeks each entry,
' runs it through ExecWork, and removes it only after the work and a status commit finish.
' ExecWait is a synchronous path that updates status and dispatches directly to Z-Wave, an IO
' interface or X10 without using the queue. ControlDevice turns high-level control codes (on, off,
' dim, set, increment) into one or more queued Exec calls plus monitor log lines, and
' ControlDeviceLocal calls it with a fixed dimming mode. InitExecThread must run first, because
' Exec quietly skips enqueuing while ExecQ is Nothing.
Imports System
Imports System.threading

Public Module ExecCommand
    ''' <summary>
    ''' Worker started by InitExecThread; it is replaced by a new thread when the worker restarts
    ''' itself after an unexpected abort.
    ''' </summary>
    Public gExecThread As Thread
    ''' <summary>
    ''' Wakes the worker as soon as Exec queues something. The worker also wakes every 200 ms on its
    ''' own, so a lost signal only delays work.
    ''' </summary>
    Public AREV_EXEC_EV As New AutoResetEvent(False)
    ''' <summary>
    ''' Exec resets it and the worker sets it, both under lockobj, so a waiter never sees it set
    ''' while an entry is still in the queue.
    ''' </summary>
    Public MREV_ExecDone_EV As New ManualResetEvent(False) ' true when exec queue is empty
    ''' <summary>
    ''' Pairs each enqueue with its event reset, and the worker's empty check with its event set, so
    ''' the two cannot interleave.
    ''' </summary>
    Private lockobj As New Object
    ''' <summary>
    ''' Backing store for ExecQ; other code reaches it through the synchronized wrapper.
    ''' </summary>
    Public ExecQ_real As Queue
    ''' <summary>
    ''' Thread-safe wrapper holding ClsExecQ records from Exec, and also enumerable entries that the
    ''' worker hands off separately.
    ''' </summary>
    Public ExecQ As Queue

    ''' <summary>
    ''' Holds one Exec call's arguments so the worker can replay them into ExecWork later, in
    ''' arrival order.
    ''' </summary>
    Private Class ClsExecQ
        Public dv As Classes.DeviceClass
        Public housecode As String = ""
        Public devicecode As String = ""
        Public command As Short
        Public brightness As Integer
        Public data1 As Short
        Public data2 As Short
        Public send_raw As Boolean
        Public do_update As Boolean
        ''' <summary>
        ''' Stored as text: Exec's integer converts on assignment and converts back to an integer
        ''' when passed to ExecWork.
        ''' </summary>
        Public out_interface As String = ""
        Public voice_command As String = ""
        Public host As String = ""
    End Class

    ''' <summary>
    ''' Creates a fresh empty queue and its wrapper, then starts the worker. Failures only print to
    ''' debug output, and ExecQ may stay Nothing, in which case Exec drops requests.
    ''' </summary>
    Public Sub InitExecThread()
        Try
            ExecQ_real = New Queue
            ExecQ = Queue.Synchronized(ExecQ_real)
            gExecThread = New Thread(AddressOf ExecThread)
            ' The timestamp to ten-thousandths of a second gives every started worker, restarts
            ' included, its own name.
            gExecThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Interface Executive"
            ' Culture-sensitive formatting on the worker uses HSCulture rather than the thread
            ' default.
            gExecThread.CurrentCulture = HSCulture
            gExecThread.Start()
        Catch ex As Exception
            Debug.Print("IET:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns as soon as the request is queued; the device action runs later on the worker. Errors
    ''' are written to the monitor log, not raised.
    ''' </summary>
    Public Sub Exec(ByRef dv As Classes.DeviceClass, ByVal housecode As String, ByVal devicecode As String, ByVal command As Short, ByVal brightness As Integer, ByVal data1 As Short, ByVal data2 As Short, ByVal send_raw As Boolean, ByVal do_update As Boolean, ByVal out_interface As Integer, Optional ByVal voice_command As String = "", Optional ByVal host As String = "")
        Dim Q As New ClsExecQ
        Try
            If (gDebug And DEBUG_EVENTS) Then
                ' Reading dv.Name here means a Nothing dv throws when event debugging is on, and
                ' the catch then drops the request.
                WriteDebugLog(Format(Now, "hh:mm:ss:ffff") & " Queuing Exec Action " & dv.Name & " Queue size is: " & ExecQ.Count, DEBUG_EVENTS)
            End If
            Q.dv = dv
            Q.housecode = housecode
            Q.devicecode = devicecode
            Q.command = command
            Q.brightness = brightness
            Q.data1 = data1
            Q.data2 = data2
            Q.send_raw = send_raw
            Q.do_update = do_update
            Q.out_interface = out_interface
            Q.voice_command = voice_command
            Q.host = host
            If ExecQ IsNot Nothing Then
                ' Enqueue and reset happen as one step under lockobj, so the worker cannot set the
                ' done event between them.
                SyncLock lockobj
                    ExecQ.Enqueue(Q)
                    MREV_ExecDone_EV.Reset()
                End SyncLock
                ' Signalled outside the lock. The auto-reset event releases one worker wait, which
                ' otherwise times out after 200 ms.
                AREV_EXEC_EV.Set()
            End If
        Catch ex As Exception
            WriteMon("Error", "In Exec:" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Worker loop that processes entries one at a time in FIFO order. It ends on a
    ''' ThreadAbortException or when it finds a Nothing entry.
    ''' </summary>
    Private Sub ExecThread()
        ' Registers this thread when its name is null or blank. A null name makes Trim throw, and
        ' that catch also registers the thread.
        If ThreadLogging Then
            Try
                Try
                    If Thread.CurrentThread.Name Is Nothing Then
                        AddSystemThread(Thread.CurrentThread)
                    End If
                Catch ex As Exception
                    AddSystemThread(Thread.CurrentThread)
                End Try
                Try
                    If Thread.CurrentThread.Name.Trim = "" Then
                        AddSystemThread(Thread.CurrentThread)
                    End If
                Catch ex As Exception
                    AddSystemThread(Thread.CurrentThread)
                End Try
            Catch
            End Try
        End If
        Dim ExecQe As ClsExecQ
        Do While True
            Try
                ' Recreates any shared object found Nothing so the loop keeps running. A recreated
                ' done event starts signalled.
                If ExecQ Is Nothing Then ExecQ = Queue.Synchronized(ExecQ_real)
                If MREV_ExecDone_EV Is Nothing Then MREV_ExecDone_EV = New ManualResetEvent(True)
                If AREV_EXEC_EV Is Nothing Then AREV_EXEC_EV = New AutoResetEvent(False)
                If MREV_CommitBusy_EV Is Nothing Then MREV_CommitBusy_EV = New ManualResetEvent(True)
                ' The emptiness check is repeated inside the lock, so an Exec that enqueued in
                ' between keeps the done event reset.
                If ExecQ.Count = 0 Then
                    SyncLock lockobj
                        If ExecQ.Count = 0 Then MREV_ExecDone_EV.Set()
                    End SyncLock
                    AREV_EXEC_EV.WaitOne(200, False)
                Else
                    ' Waits up to 500 ms for the commit-busy event before each entry. After the
                    ' timeout it goes on anyway, so this only throttles work.
                    MREV_CommitBusy_EV.WaitOne(500, False)
                    ' Enumerable entries skip ExecWork and CommitDeviceStatusNow; they are passed
                    ' on and then removed.
                    If TypeOf ExecQ.Peek Is IEnumerable Then
                        ' Device controls queued for a linked device (Global_Utils.SetDevValue).
                        Global.Scheduler.Exec.ControlDevice(ExecQ.Peek, True)
                        ExecQ.Dequeue()
                        Continue Do
                    End If
                    ' Peek rather than Dequeue: the entry stays queued while it runs, so Count
                    ' stays above zero and the done event stays reset until the work and the
                    ' commit finish.
                    ExecQe = ExecQ.Peek
                    ' A Nothing entry is logged and removed, and the loop then exits, stopping
                    ' this worker.
                    If ExecQe Is Nothing Then
                        WriteMon("Warning", "In Exec: dequeuing device command, bad command in queue")
                        ExecQe = ExecQ.Dequeue
                        Exit Do
                    End If
                    If (gDebug And DEBUG_EVENTS) Then
                        WriteDebugLog(Format(Now, "hh:mm:ss:ffff") & " Executing Exec Action " & ExecQe.dv.Name, DEBUG_EVENTS)
                    End If
                    ExecWork(ExecQe.dv, ExecQe.housecode, ExecQe.devicecode, ExecQe.command, ExecQe.brightness, ExecQe.data1, ExecQe.data2, ExecQe.send_raw, ExecQe.do_update, ExecQe.out_interface, ExecQe.voice_command, ExecQe.host)
                    If (gDebug And DEBUG_EVENTS) Then
                        WriteDebugLog(Format(Now, "hh:mm:ss:ffff") & " Finished Executing Exec Action " & ExecQe.dv.Name, DEBUG_EVENTS)
                    End If
                    ' Device status is committed after every executed action, before its entry
                    ' leaves the queue.
                    CommitDeviceStatusNow()
                    ExecQe = ExecQ.Dequeue
                End If

            Catch ex As Threading.ThreadAbortException
                If gInShutDown = False Then 'if we are not in shutdown, start a new exec thread
                    WriteMon("Warning", "Exec thread aborted unexpectedly, restarting...")
                    InitExecThread()
                    Exit Do
                End If
                Exit Do
            Catch ex As Exception
                WriteMon("Error", "In Exec: " & ex.Message)
            End Try
        Loop 'like forever until we are stopped
    End Sub

    ''' <summary>
    ''' Synchronous counterpart of Exec: it updates status and dispatches on the caller's thread
    ''' without queueing. dv must not be Nothing, because dv.hc is read.
    ''' </summary>
    Public Function ExecWait(ByRef dv As Classes.DeviceClass, ByVal housecode As String, ByVal devicecode As String, ByVal command As Short, Optional ByVal brightness As Short = 0, Optional ByVal data1 As Short = 0, Optional ByVal data2 As Short = 0, Optional ByVal raw As Boolean = False, Optional ByVal update_status As Boolean = False, Optional ByVal [interface] As Short = 0) As Short
        Dim doupdate As Boolean
        Dim loc_dv As Classes.DeviceClass
        Dim Br As Short
        Dim doraw As Boolean
        If IsNothing(update_status) Then
            doupdate = True
        Else
            doupdate = update_status
        End If

        If IsNothing(raw) Then
            doraw = False
        Else
            doraw = raw
        End If

        ' Non-raw commands update the value/status array. Raw commands only set status when an
        ' update is requested.
        If doraw = False Then
            UpdateValueStatusArray(housecode, devicecode, command, brightness, data2, True, True)
        ElseIf doupdate Then
            SetDeviceStatus(housecode, devicecode, command, brightness)
        End If

        ' During catch-up, status is recorded but nothing is sent to hardware.
        If gCatchingUp Then
            Exit Function
        End If

        ' get the device, so it can be updated
        If dv.hc = "" Then
            loc_dv = GetDV(housecode, devicecode)
        Else
            loc_dv = dv
        End If
        ' Z-Wave devices go straight to Exec_ZWave with the unclamped brightness.
        If ((loc_dv IsNot Nothing) AndAlso (loc_dv.misc And dvMISC.ZWAVE)) Then
            gZwave.Exec_ZWave(loc_dv, housecode, devicecode, command, brightness)
            Exit Function
        End If

        If (loc_dv IsNot Nothing) Then
            ' Clamps to the Short range: a value over 32767 becomes 0.
            If brightness > 32767 Then
                Br = 0
            Else
                Br = brightness
            End If
            ' IO house codes, and devices bound to an HSInterface, are handled by SetIO and go no
            ' further.
            If DeviceIsIO(housecode) Or (loc_dv.HSInterface <> "") Then
                gHSPI.SetIO(loc_dv, housecode, devicecode, command, Br, data1, data2)
                brightness = Br
                Exit Function
            End If
        End If

        ' Virtual devices only get the status update above; everything else falls through to X10.
        If DeviceIsVirtual(housecode, devicecode) Then
            Exit Function
        End If
        gHSPI.ExecX10Wait(loc_dv, housecode, devicecode, command, brightness, data1, data2)
    End Function

    ''' <summary>
    ''' Runs one queued request on the worker. It updates status, then routes by out_interface: 1
    ''' goes straight to X10, 2 goes straight to Z-Wave, and any other value picks a route from the
    ''' device's flags. Errors are logged, not raised.
    ''' </summary>
    Private Sub ExecWork(ByRef dv As Classes.DeviceClass, ByVal housecode As String, ByVal devicecode As String, ByVal command As Short, ByVal brightness As Integer, ByVal data1 As Short, ByVal data2 As Short, ByVal send_raw As Boolean, ByVal do_update As Boolean, ByVal out_interface As Integer, ByVal voice_command As String, ByVal host As String)
        Dim br_value As Short
        Dim loc_dv As Classes.DeviceClass = Nothing
        Try
            If send_raw = False Then
                UpdateValueStatusArray(housecode, devicecode, command, brightness, data2, True, True)
            ElseIf do_update Then
                SetDeviceStatus(housecode, devicecode, command, brightness)
            End If
            ' Fits brightness into a Short. For example, 40000 becomes 0 and 255 stays 255. A
            ' value below -32768 would overflow and be logged by the catch.
            If brightness > 32767 Then
                br_value = 0
            Else
                br_value = brightness
            End If
            ' Status was already updated above; only the outgoing send is skipped.
            If gCatchingUp Then
                'We do not send anything out in Lighning Catchup with housecode = send interface. 
                'So this will help in reducing unnecessary traffic
                Exit Sub
            End If
            ' Interface 1 skips the device lookup and the IO and virtual checks, and reaches
            ' ExecX10 with loc_dv still Nothing.
            If out_interface = 1 Then
                'Do nothing. This statement is if the interface is 1-wire and above code does not apply. This is just
                'to bypass the IO check below that is valid to X10 interface.
            ElseIf (out_interface = 2) Then
                If dv Is Nothing Then
                    loc_dv = GetDV(housecode, devicecode)
                Else
                    loc_dv = dv
                End If
                gZwave.Exec_ZWave(loc_dv, housecode, devicecode, command, brightness)
                Exit Sub
            Else 'X10/DMX interface
                ' Reads dv.hc, so dv must be non-Nothing on this route.
                If dv.hc = "" Then
                    loc_dv = GetDV(housecode, devicecode)
                Else
                    loc_dv = dv
                End If
                If loc_dv IsNot Nothing AndAlso ((loc_dv.misc And dvMISC.ZWAVE) Or (loc_dv.misc And dvMISC.ZWAVE_CHILD)) Then
                    ' A controller node goes on only if it supports scene activation or scene
                    ' controller configuration; otherwise nothing is sent.
                    If (loc_dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER) Then
                        If (loc_dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTIVATION) Or loc_dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF)) Then
                            'Skip check for nodeType
                        Else
                            Exit Sub
                        End If
                    End If
                    Dim pdev As Classes.DeviceClass = Nothing
                    ' check to see if this device is supported via a parent node like "Group"
                    If ((loc_dv.misc And dvMISC.ZWAVE_CHILD) Or ZW_Constants.InvalidNode(loc_dv.zwave_nodeid) Or clsZwave.IsSceneControllerButton(loc_dv)) Then
                        Try
                            pdev = Get_ZWave_Parent(loc_dv)
                        Catch ex As Exception
                            pdev = Nothing
                        End Try
                    End If
                    Dim zNodeID As Integer
                    ' The parent's node id is used only for the checks below; Exec_ZWave still
                    ' receives loc_dv.
                    If Not pdev Is Nothing Then
                        zNodeID = pdev.zwave_nodeid
                    Else
                        zNodeID = loc_dv.zwave_nodeid 'backward compatible
                    End If

                    ' Each guard below ends the request. Missing Z-Wave objects are logged, while
                    ' invalid or non-listening nodes end it silently.
                    If ZW_Constants.InvalidNode(zNodeID) Then Exit Sub
                    If gZwave Is Nothing Then
                        WriteMon("Error", "In ExecWork: Cannot handle request - ZWave is not initialized in the system.")
                        Exit Sub
                    End If
                    If gZwave.zwave1 Is Nothing Then
                        WriteMon("Error", "In ExecWork: Cannot handle request - ZWave API is not initialized in the system.")
                        Exit Sub
                    End If

                    If (gZwave.zwave1.ZWNodes(zNodeID) Is Nothing) Then
                        WriteMon("Error", "In ExecWork: Cannot handle request - ZWave API did not initialize properly in the system.")
                        Exit Sub
                    End If

                    If (gZwave.zwave1.ZWNodes(zNodeID).IgnorantNonListener) Then Exit Sub
                    ' A node that is not listening is skipped unless it supports the wake-up
                    ' command class.
                    If ((gZwave.zwave1.IsListening(zNodeID) = False) And (Not loc_dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_WAKE_UP))) Then
                        Exit Sub
                    End If
                    gZwave.Exec_ZWave(loc_dv, housecode, devicecode, command, brightness)
                    Exit Sub
                End If
                If loc_dv IsNot Nothing Then
                    ' IO devices also receive voice_command and host, which ExecWait does not
                    ' pass.
                    If DeviceIsIO(housecode) Or (loc_dv.HSInterface <> "") Then
                        gHSPI.SetIO(loc_dv, housecode, devicecode, command, br_value, data1, data2, voice_command, host)
                        brightness = br_value
                        Exit Sub
                    End If
                End If

                If DeviceIsVirtual(housecode, devicecode) Then
                    Exit Sub
                End If
            End If
            ' Reached by interface 1 and by devices that are not Z-Wave, IO or virtual.
            gHSPI.ExecX10(loc_dv, housecode, devicecode, command, br_value, data1, data2)
            ' Commands 0 to 15 also raise the X10 transmit event. For example, on (2) raises it
            ' and set value (19) does not.
            If command <= 15 Then
                'Set X10TransmitEvent for outgoing X10 triggers
                SetX10TransmitEvent(devicecode, housecode, command, br_value, data1, data2)
            End If
        Catch ex As Exception
            WriteMon("Error", "In ExecWork(" & Erl.ToString & "): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Translates a control code into queued Exec calls and log lines. It returns before any device
    ''' is touched, and calls made in one pass run in the order they were queued.
    ''' </summary>
    Public Sub ControlDevice(ByVal dv1 As Classes.DeviceClass, ByVal cmd As Short, ByVal dimp As Integer, ByVal dimto As Classes.device_dimto_value, ByVal voice_command As String, ByVal host As String, Optional ByVal LogIt As Boolean = True)
        Dim Next_val As Integer
        Dim v1 As Integer
        Dim dv As Classes.DeviceClass = Nothing
        Dim dvname As String = ""
        ' Resume Next covers only this assignment. From the next line on, any error jumps to
        ' AMP_Err and returns quietly; for example, a Nothing dv1 makes the name build throw.
        On Error Resume Next ' dont want to crash out here for one bad device
        dv = dv1
        On Error GoTo AMP_Err
        ' Builds the display name. For example, location Kitchen, location2 Upstairs, name Lamp
        ' and codes A1 with both flags set give "Kitchen Upstairs Lamp (A1)".
        If bLocationFirst Then
            If bUseLocation2 Then
                dvname = dv1.location & " " & dv1.location2 & " " & dv1.Name & " (" & dv1.hc & dv1.dc & ")"
            Else
                dvname = dv1.location & " " & dv1.Name & " (" & dv1.hc & dv1.dc & ")"
            End If
        Else
            dvname = dv1.location2 & " " & dv1.location & " " & dv1.Name & " (" & dv1.hc & dv1.dc & ")"
        End If
        If (gDebug And DEBUG_EVENTS) Then
            WriteDebugLog(Format(Now, "hh:mm:ss:ffff") & " Control Device " & dvname & " cmd:" & cmd.ToString & ", dimp:" & dimp.ToString & ", vc:" & voice_command & ", host:" & host, DEBUG_EVENTS)
        End If
        ' On (2) and off (3) pass straight through; host is not forwarded here.
        If cmd = 2 Or cmd = 3 Then
            Exec(dv, dv.hc, dv.dc, cmd, 0, 0, 0, False, True, 0, voice_command)
            If LogIt Then
                If OKToLog(dv.dc, dv.hc, dv.ref) Then
                    Select Case (cmd - 2)
                        Case 0 'cONTROl_ON'          = 2   ' Device on
                            WriteMon("Device Control", "Device: " & dvname & " ON")
                        Case 1 'COntrol_OFF'         = 3   ' Device off
                            WriteMon("Device Control", "Device: " & dvname & " OFF")
                    End Select ' cmd
                End If
            End If
        ElseIf (cmd = 0) Or (cmd = 1) Or (cmd = 6) Then
            ' House-wide codes send an empty device code. This logging depends only on OKToLog,
            ' not on LogIt.
            Exec(dv, dv.hc, "", cmd, 0, 0, 0, False, True, 0, voice_command)
            If OKToLog(dv.dc, dv.hc, dv.ref) Then
                Select Case cmd
                    Case 0
                        WriteMon("Device Control", "Device: House " & dv.hc & " All Units Off")
                    Case 1
                        WriteMon("Device Control", "Device: House " & dv.hc & " All Lights On")
                    Case 6
                        WriteMon("Device Control", "Device: House " & dv.hc & " All Lights Off")
                End Select
            End If
        ElseIf cmd = 16 Then ' CONTROL_DIMOFF = 16  ' Dim the device until they are off, dimp specifies the rate of the dimming
            ' Dim to off is queued as two actions that run in order: dim by 100, then off.
            Exec(dv, dv.hc, dv.dc, 4, 100, 0, 0, False, True, 0, voice_command, host)
            Exec(dv, dv.hc, dv.dc, 3, 0, 0, 0, False, True, 0, voice_command, host)
            If LogIt Then
                If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Dim to Off")
            End If
        ElseIf cmd = 19 Then 'CONTROl_VALUE'         = 19   ' Set the itdev value to exactly x
            v1 = GetDeviceValue(dv.hc, dv.dc)
            Exec(dv, dv.hc, dv.dc, 19, dimp, 0, 0, False, True, 0, voice_command, host)
            If LogIt Then
                If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Value set to " & dimp.ToString)
            End If

        ElseIf cmd = 20 Then 'CONTROl_VALUE_INCREMENT' = 20   ' Increment the itdev value by x
            ' The increment is computed here from the value read now and queued as set value (19).
            ' For example, current 20 with dimp 5 queues 19 with 25.
            Next_val = GetDeviceValue(dv.hc, dv.dc)
            Next_val = Next_val + dimp
            ' See note below.
            ' If INT code is 19 and data1 is 1, the new value is to be used as
            ' the brightness value.  If data(1) is 2, then the lowest 5 bits of
            ' brightness serve as a "new value" needed for device like a HRT4
            ' thermostat
            Exec(dv, dv.hc, dv.dc, 19, Next_val, 0, 0, False, True, 0, voice_command, host)
            If LogIt Then
                If OKToLog(dv.dc, dv.hc, dv.ref) Then
                    WriteMon("Device Control", "Device: " & dvname & " Value increment by " & dimp.ToString)
                End If
            End If
        ElseIf cmd = 24 Then ' CONTROl_VALUE_DECREMENT = 24  ' Decrement the itdev value by x
            ' Decrement works the same way: current 20 with dimp 5 queues 19 with 15.
            Next_val = GetDeviceValue(dv.hc, dv.dc)
            Next_val = Next_val - dimp
            Exec(dv, dv.hc, dv.dc, 19, Next_val, 0, 0, False, True, 0, voice_command, host)
            If LogIt Then
                If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Value decrement by " & dimp.ToString)
            End If
        ElseIf (cmd = 4) Or (cmd = 5) Or (cmd = 10) Or (cmd = 7) Then
            ' For devices that accept a direct level, absolute-bright is turned into absolute so
            ' one command sets the level.
            If dimto = Classes.device_dimto_value.DIMTO_ABSOLUTE_BRIGHT Then
                If (dv.misc And dvMISC.PRESET_DIM) Or (dv.misc And dvMISC.EXTENDED_DIM) _
                        Or (dv.misc And dvMISC.ZWAVE) Or (dv.misc And dvMISC.DIRECT_DIM) Then
                    dimto = Classes.device_dimto_value.DIMTO_ABSOLUTE
                End If
            End If
            If ((dv.misc And dvMISC.PRESET_DIM) And (dimto = Classes.device_dimto_value.DIMTO_ABSOLUTE)) Then
                ' Preset dim scales the percentage to 0 to 31. For example, 50% gives 15.5, which
                ' rounds to even as 16 when converted to Integer.
                Exec(dv, dv.hc, dv.dc, 10, 31 * (dimp / 100), 0, 0, False, True, 0, voice_command, host)
                If LogIt Then
                    If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dv.location & dv.Name & " Preset Dim Level " & CInt(CStr(31 * (dimp / 100))) & " [" & dimp.ToString & "%]")
                End If
            ElseIf ((dv.misc And dvMISC.EXTENDED_DIM) And (dimto = Classes.device_dimto_value.DIMTO_ABSOLUTE)) Then
                ' Extended dim turns the device off at 0%. Otherwise it scales to 0 to 63, sends
                ' that value as both brightness and data1, and 49 as data2; for example, 50% gives
                ' 31.5, which rounds to 32.
                If dimp = 0 Then
                    Exec(dv, dv.hc, dv.dc, 3, 0, 0, 0, False, True, 0, voice_command, host)
                    If LogIt Then
                        If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Off")
                    End If
                Else
                    Exec(dv, dv.hc, dv.dc, 7, (63 * (dimp / 100)), 63 * (dimp / 100), 49, False, True, 0, voice_command, host)
                    If LogIt Then
                        If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Extended " & 63 * (dimp / 100) & " [" & dimp.ToString & "%]")
                    End If
                End If
            ElseIf ((dv.misc And dvMISC.ZWAVE) > 0) Or ((dv.misc And dvMISC.ZWAVE_CHILD) > 0) Then
                Exec(dv, dv.hc, dv.dc, 4, dimp, 0, 0, False, True, 0, voice_command, host)
                If LogIt Then
                    If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Dim " & dimp.ToString & "%")
                End If
            ElseIf ((dv.misc And dvMISC.DIRECT_DIM) = dvMISC.DIRECT_DIM) Then
                Exec(dv, dv.hc, dv.dc, 4, dimp, 0, 0, False, True, 0, voice_command, host)
                If LogIt Then
                    If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Dim " & dimp.ToString & "%")
                End If
            Else
                ' Devices with none of the flags above are handled by dimto; a value not listed
                ' here sends nothing.
                Select Case dimto
                    Case Classes.device_dimto_value.DIMTO_RELATIVE
                        Exec(dv, dv.hc, dv.dc, cmd, dimp, 0, 0, False, True, 0, voice_command, host)
                        If LogIt Then
                            If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Dim by " & dimp.ToString & "%")
                        End If
                    Case Classes.device_dimto_value.DIMTO_RELATIVE_BRIGHT
                        ' Relative-bright compares the target dimp with the current value v1 and
                        ' sends the difference as a brighten or a dim.
                        v1 = GetDeviceValue(dv.hc, dv.dc)
                        ' Status 3 (off), and status 17 checked next, with value 0 cause a full
                        ' brighten first and count the device as at 100.
                        If v1 = 0 And GetDeviceStatus(dv.hc, dv.dc) = 3 Then '' The lamp is off. Just treat it as 0% brightness
                            '' and send the turn on command to HS.
                            Exec(dv, dv.hc, dv.dc, 5, 100, 0, 0, False, True, 0, voice_command, host)
                            v1 = 100
                        End If
                        If v1 = 0 And GetDeviceStatus(dv.hc, dv.dc) = 17 Then '' The lamp is Fully On with 100% value but not brightening. Just treat it as 0% brightness
                            '' and send the brighten command to HS.
                            Exec(dv, dv.hc, dv.dc, 5, 100, 0, 0, False, True, 0, voice_command, host)
                            If LogIt Then
                                If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Bright by 100%")
                            End If
                            v1 = 100
                        End If
                        'If  new value above the current value, then brighten it
                        If ((dimp > v1) Or ((dimp = 100) And (dimp = v1))) Then
                            If ((InStr(dv.dc, "+")) And (dimp = 100)) Then
                                Exec(dv, dv.hc, dv.dc, 5, 100, 0, 0, False, True, 0, voice_command, host)
                                If LogIt Then
                                    If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Devices: " & dvname & " Bright by 100%")
                                End If
                            Else
                                Exec(dv, dv.hc, dv.dc, 5, dimp - v1, 0, 0, False, True, 0, voice_command, host)
                                If LogIt Then
                                    If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Bright by " & dimp.ToString & "%")
                                End If
                            End If
                            'If new value below the current value, then dim it
                        ElseIf ((dimp < v1) Or ((dimp = 0) And (dimp = v1))) Then
                            If ((InStr(dv.dc, "+")) And (dimp = 0)) Then
                                Exec(dv, dv.hc, dv.dc, 4, 100, 0, 0, False, True, 0, voice_command, host)
                                If LogIt Then
                                    If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Devices: " & dvname & " Dim by 100%")
                                End If
                            Else
                                Exec(dv, dv.hc, dv.dc, 4, v1 - dimp, 0, 0, False, True, 0, voice_command, host)
                                If LogIt Then
                                    If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Dim by " & dimp.ToString & "%")
                                End If
                            End If
                            'If new value same as current value, do nothing
                        End If
                    Case Classes.device_dimto_value.DIMTO_ABSOLUTE_BRIGHT
                        ' Goes to full brightness, then dims down by the remainder. For example,
                        ' dimp 60 brightens by 100 and then dims by 40; dimp 100 only brightens.
                        Exec(dv, dv.hc, dv.dc, 5, 100, 0, 0, False, True, 0, voice_command, host)
                        If LogIt Then
                            If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Bright by 100%")
                        End If
                        If dimp < 100 Then
                            Exec(dv, dv.hc, dv.dc, 4, 100 - dimp, 0, 0, False, True, 0, voice_command, host)
                            If LogIt Then
                                If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Dim by " & 100 - dimp & "%")
                            End If
                        End If
                End Select
            End If
        Else
            ' Any other code passes straight through, with dimp as the brightness.
            Exec(dv, dv.hc, dv.dc, cmd, dimp, 0, 0, False, True, 0, voice_command, host)
            If LogIt Then
                If OKToLog(dv.dc, dv.hc, dv.ref) Then WriteMon("Device Control", "Device: " & dvname & " Set command: " & cmd)
            End If
        End If
        Exit Sub
AMP_Err:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Shortcut for callers with no voice or host context. It fixes dimto to DIMTO_ABSOLUTE_BRIGHT,
    ''' so capable devices get a direct level and the rest brighten and then dim.
    ''' </summary>
    Public Sub ControlDeviceLocal(ByRef dv As Classes.DeviceClass, ByVal cmd As Short, Optional ByVal dimp As Short = 0)
        Dim dimto As Classes.device_dimto_value
        Dim dvname As String = ""

        On Error Resume Next ' dont want to crash out here for one bad device
        ' A Nothing device is ignored. Any later error also returns quietly through AMP_Err.
        If dv Is Nothing Then Exit Sub
        On Error GoTo AMP_Err
        dimto = Classes.device_dimto_value.DIMTO_ABSOLUTE_BRIGHT
        ControlDevice(dv, cmd, dimp, dimto, "", "")
        Exit Sub
AMP_Err:
        Exit Sub
    End Sub


End Module
