' Carries out one configured action of a scheduled event, chosen by the action's type, and hands
' most of the work to global services for speech, phone lines, email, scripts, plugins, devices
' and Z-Wave. Delayed run-event and device actions are not waited out. Neither are phone dial or
' ring actions that find the line busy. Each of these becomes a new single-action timed event in
' the "Delayed Actions" group, which the remove-delayed actions later find by name and device
' reference. Z-Wave actions are not run on the caller's thread: they go onto a synchronized queue
' that one background worker drains, waking on an AutoResetEvent or every five seconds. Wait
' actions and phone dialing or ringing block the calling thread for their whole duration.
#Region "Imports"
Imports System.Threading
Imports System.Windows
Imports System.Net.Sockets
Imports System.Net
Imports Scheduler.Classes
Imports System.Reflection
#End Region

''' <summary>
''' EventActionExec is the entry point, and the other Private subs are its per-type helpers. For
''' Z-Wave they also include the queue, worker thread and executor that run those actions off the
''' caller's thread. EventActionExec_ZWave_Real is Friend, so code elsewhere in the assembly can
''' also call it directly to run a Z-Wave action synchronously.
''' </summary>
Module EventAction

#Region "Variables"

    ''' <summary>
    ''' Backing queue for pending Z-Wave actions. It is only read and written through the
    ''' synchronized wrapper in zwEventActionQ, so the enqueuing callers and the worker thread can
    ''' share it.
    ''' </summary>
    Private zwEventActionQ_real As New Queue
    ''' <summary>
    ''' Synchronized wrapper over zwEventActionQ_real, created by the first Z-Wave action and reused
    ''' afterwards. Until then it is Nothing, which the worker loop checks before dequeuing.
    ''' </summary>
    Private zwEventActionQ As Queue
    ''' <summary>
    ''' Wakes the worker as soon as an item is queued. Because it resets automatically, one Set
    ''' releases one wait, and the worker also wakes on its own after five seconds.
    ''' </summary>
    Private AREV_ZWEA As New AutoResetEvent(False)
    ''' <summary>
    ''' The single Z-Wave worker thread. A new one is started whenever this is Nothing or the
    ''' previous thread is no longer alive.
    ''' </summary>
    Private ZWEA_Thread As Thread
    ''' <summary>
    ''' Guards the check-and-start of ZWEA_Thread, so two callers queuing at the same moment cannot
    ''' both start a worker.
    ''' </summary>
    Private ZWEA_ThreadLock As New Object

#End Region

#Region "Event Action Execute"

    ''' <summary>
    ''' Dispatches on eva.action_type and runs the action on the calling thread, except Z-Wave
    ''' actions, which are only queued. ev is the event that owns the action. host, ref_time and
    ''' voice_command are passed on to speech, device, script and run-event handling, while
    ''' CalledFrom, UName and URights reach only the script call. Several types catch their own
    ''' failures and write them to the monitor. The sound, speak-message, wave, wait and script
    ''' calls are not wrapped here. An action type not listed does nothing.
    ''' </summary>
    Public Sub EventActionExec(ByRef ev As EventClass, ByRef eva As EventActionClass, ByVal host As String, ByVal ref_time As DateTime, ByVal voice_command As String, _
Optional ByRef CalledFrom As String = "", Optional ByRef UName As String = "", Optional ByRef URights As Integer = -1)
        Dim ilogcount As Integer
        Dim IPAddressString As String = ""
        Dim strLine As String = ""
        Dim i As Integer
        Dim dd As Scheduler.Classes.DeviceClass = Nothing
        Dim IName As String = ""
        Dim IDesc As String = ""
        Dim evnew As EventClass = Nothing
        Dim evr As EventClass
        Select Case eva.action_type
            Case Scheduler.Classes.action_type_value.ACTION_PHONE
                EventActionExec_Phone(ev, eva, voice_command, host)
            Case Scheduler.Classes.action_type_value.ACTION_LAUNCH_APP
                Try
                    ' The application is started at below-normal priority. A launch failure writes
                    ' only a monitor line naming the event and the application, without the
                    ' exception text.
                    LaunchApp(eva.launch_application, eva.launch_application_params, "", ProcessPriorityClass.BelowNormal)
                Catch ex As Exception
                    WriteMon("Error", "Event " & ev.Name & " failed to launch " & eva.launch_application & ", see the log for more information.")
                End Try
            Case Scheduler.Classes.action_type_value.ACTION_SOUND_PAUSE
                ' The four sound cases forward eva.audio_host to the matching gSpeech call, with
                ' no local error handling.
                gSpeech.PauseAudio(eva.audio_host)
            Case Scheduler.Classes.action_type_value.ACTION_SOUND_UNPAUSE
                gSpeech.UnPauseAudio(eva.audio_host)
            Case Scheduler.Classes.action_type_value.ACTION_SOUND_MUTE
                gSpeech.MuteAudio(eva.audio_host)
            Case Scheduler.Classes.action_type_value.ACTION_SOUND_UNMUTE
                gSpeech.UnMuteAudio(eva.audio_host)
            Case Scheduler.Classes.action_type_value.ACTION_PLUGIN
                Try
                    ' pi_actions holds several plugin action strings joined by Chr(3). Each
                    ' non-empty piece is triggered in order, so "a", Chr(3), "b" triggers a then
                    ' b, and the empty pieces left by doubled separators are skipped. An exception
                    ' from one trigger ends the loop, so the pieces after it are not sent.
                    If eva.pi_actions <> "" Then
                        Dim iu As Integer
                        Dim uarry() As String = Split(eva.pi_actions, Chr(3))
                        For iu = 0 To UBound(uarry)
                            If uarry(iu) <> "" Then gHSPI.TriggerAction(uarry(iu))
                        Next
                    End If
                Catch ex As Exception
                    WriteMon("Error", "Event " & ev.Name & " plugin action failed:" & ex.Message)
                End Try
            Case Scheduler.Classes.action_type_value.ACTION_SPEAK_MESSAGE
                ' Sends the configured message text to the audio host through gSpeech.SendMessage.
                gSpeech.SendMessage(eva.speaker_message, eva.audio_host)
            Case Scheduler.Classes.action_type_value.ACTION_CANCEL_EVENT
                Try
                Catch ex As Exception
                    WriteMon("Error", "Event " & ev.Name & " action 'cancel event' (" & eva.cancel_event_name & ") failed: " & ex.Message)
                End Try
            Case Scheduler.Classes.action_type_value.ACTION_THERMOSTAT
                ' The thermostat helper sets Done when the device or its script cannot be found.
                ' The run-event, remove-delayed and device helpers use the same flag, and this
                ' method returns as soon as it is set.
                Dim Done As Boolean = False
                EventActionExec_Thermostat(eva, Done)
                If Done = True Then Exit Sub
            Case Scheduler.Classes.action_type_value.ACTION_SOUND_PLay_WAVE
                ' Plays the configured wave file on the audio host, passing eva.audio_wait through
                ' and leaving the two optional arguments between them at their defaults.
                gSpeech.PlayWavFile(eva.wave_file, eva.audio_host, , , eva.audio_wait)
            Case Scheduler.Classes.action_type_value.ACTION_EMAIL
                Try
                    Dim esubj As String = ""
                    Dim ebody As String = ""
                    Dim eTo As String = ""
                    Dim eFrom As String = ""
                    esubj = eva.email_subject
                    ' An empty subject or body falls back to the global defaults gSMTPDefSubj and
                    ' gSMTPDefMess. An empty recipient or sender falls back to gSMTPTo or
                    ' gSMTPFrom, so an action can leave any of the four blank.
                    If esubj = "" Then esubj = gSMTPDefSubj
                    ebody = eva.email_body
                    If ebody = "" Then ebody = gSMTPDefMess
                    ' Only when the body contains $ip is the local host name resolved through DNS.
                    ' Its InterNetwork (IPv4) address, trimmed, then replaces the token. If the
                    ' lookup throws, the Catch below logs it and the message is not queued.
                    If InStr(1, ebody, "$ip") <> 0 Then
                        Dim ip As IPHostEntry = System.Net.Dns.GetHostEntry(Net.Dns.GetHostName)
                        IPAddressString = GetIPv4_6(ip, Net.Sockets.AddressFamily.InterNetwork).ToString
                        IPAddressString = Trim(IPAddressString)
                        ebody = FindReplace(ebody, "$ip", IPAddressString, 1)
                    End If
                    If eva.email_to = "" Then eTo = gSMTPTo Else eTo = eva.email_to
                    If eva.email_from = "" Then eFrom = gSMTPFrom Else eFrom = eva.email_from
                    ' gSendEmail.aq receives the finished recipient, sender, subject and body, two
                    ' empty arguments, and the action's attachment last.
                    gSendEmail.aq(eTo, eFrom, esubj, ebody, "", "", eva.email_attachment)
                Catch ex As Exception
                    WriteMon("Error", "Event " & ev.Name & " failed to send email: " & ex.Message)
                End Try
            Case Scheduler.Classes.action_type_value.ACTION_INFRARED
                ' The infrared command is logged before sending when the event logs, and
                ' voice_command is passed as the third argument. A send failure is reported
                ' without the exception text.
                If EvLog(ev) Then WriteMon("Event", "Sending infrared command: " & eva.infrared)
                Try
                    ir.SendIRCommand(eva.infrared, , voice_command)
                Catch ex As Exception
                    WriteMon("ERROR", "Failed to send infrared command " & eva.infrared)
                End Try
            Case Scheduler.Classes.action_type_value.ACTION_WAIT
                ' The three wait parts are summed into milliseconds. For example, 1 minute, 30
                ' seconds and 250 ms gives 60000 + 30000 + 250 = 90250, and the calling thread
                ' sleeps for that whole time. A total of zero or less skips the sleep.
                Dim iwait As Integer = 0
                If EvLog(ev) Then WriteMon("Event", "Waiting " & eva.wait_minutes & " minute(s) " & eva.wait_seconds & " second(s) " & eva.wait_ms & " millisecond(s)")
                If eva.wait_minutes <> 0 Then iwait += (eva.wait_minutes * 60000)
                If eva.wait_seconds <> 0 Then iwait += (eva.wait_seconds * 1000)
                If eva.wait_ms <> 0 Then iwait += eva.wait_ms
                If iwait > 0 Then System.Threading.Thread.Sleep(iwait)
                Exit Select
            Case Scheduler.Classes.action_type_value.ACTION_SCRIPT
                ' The log line reflects how the script will run. With script_wait set it is waited
                ' for. A script whose first character is & is reported as a statement run
                ' immediately, and anything else as a background run.
                If EvLog(ev) Then
                    If eva.script_wait Then
                        WriteMon("Event", "Running script and waiting: " & eva.script)
                    ElseIf Mid(eva.script, 1, 1) = "&" Then
                        WriteMon("Event", "Running script statement immediately: " & eva.script)
                    Else
                        WriteMon("Event", "Running script in background: " & eva.script)
                    End If
                End If
                ' TriggerRunScript receives the script with its single-instance and wait flags,
                ' the event's source line and evref, the host, and the caller's name and rights.
                Dim ulret As Object = TriggerRunScript(eva.script, eva.script_single_instance, ev.source_line, host, eva.script_wait, CalledFrom, UName, URights, "", Nothing, ev.evref)
            Case Scheduler.Classes.action_type_value.ACTION_SPEAK
                ' Speech goes to the phone only when the event came from a line (source_line not
                ' zero) and the action asks for it. Otherwise it is spoken through gSpeech on the
                ' audio host as device 0.
                If ev.source_line <> 0 And eva.speak_to_phone Then
                    Try
                        gPhoneApp.Speak(ev.source_line, eva.speak_string, eva.audio_wait)
                    Catch ex As Exception
                        WriteMon("Error", "In EventAction Speak: " & ex.Message)
                    End Try
                Else
                    gSpeech.speakdev(0, eva.speak_string, eva.audio_wait, eva.audio_host)
                End If
            Case Scheduler.Classes.action_type_value.ACTION_RUN_EVENT
                Dim Done As Boolean = False
                ' Run-event, remove-delayed and device helpers report a missing target through
                ' Done, as the thermostat helper does.
                EventActionExec_RunEvent(ev, eva, voice_command, host, ref_time, Done)
                If Done = True Then Exit Sub
            Case Scheduler.Classes.action_type_value.ACTION_REMOVE_DELAYED_EV
                Dim Done As Boolean = False
                EventActionExec_RemoveDelayedEV(ev, eva, Done)
                If Done = True Then Exit Sub
            Case Scheduler.Classes.action_type_value.ACTION_DEVICE
                Dim Done As Boolean = False
                EventActionExec_Device(ev, eva, voice_command, host, Done)
                If Done = True Then Exit Sub
            Case Scheduler.Classes.action_type_value.ACTION_ZWAVE
                ' Z-Wave actions are only queued here. The worker thread runs them later, so this
                ' returns before the device has been addressed.
                EventActionExec_ZWave(eva, ev)
            Case Scheduler.Classes.action_type_value.ACTION_REMOVE_DELAYED_DV
                Dim Done As Boolean = False
                EventActionExec_RemoveDelayedDV(ev, eva, Done)
                If Done = True Then Exit Sub
            Case Scheduler.Classes.action_type_value.ACTION_DUN_DIAL
                Try
                    ' Dialing is skipped entirely while gCatchingUp is set. The dialer is created
                    ' on first use and kept in gDialer for later dial and hang-up actions. A False
                    ' result from DialConnection is logged as an error.
                    If Not gCatchingUp Then
                        If gDialer Is Nothing Then
                            gDialer = New clsDialer
                        End If
                        If Not gDialer.DialConnection(eva.dial_connection_name) Then
                            WriteMon("Error", "Unable to dial Internet connection: " & eva.dial_connection_name)
                        End If
                    End If
                Catch ex As Exception
                    WriteMon("Error", "Event " & ev.Name & " action to dial an Internet connection failed: " & ex.Message)
                End Try

            Case Scheduler.Classes.action_type_value.ACTION_DUN_HANGUP
                Try
                    ' Hang-up does nothing until a dial action has created gDialer.
                    If gDialer Is Nothing Then
                    Else
                        gDialer.Disconnect(eva.dial_connection_name)
                    End If
                Catch ex As Exception
                    WriteMon("Error", "Event " & ev.Name & " action to disconnect an Internet connection failed: " & ex.Message)
                End Try

        End Select
        Exit Sub
    End Sub

    ''' <summary>
    ''' Drives a thermostat through the script that GetThermScript returns for the device's type
    ''' string. It calls a named function in that script with a parameter made of the device's hc
    ''' and dc, usually followed by a colon and a value. The script runs without UI and with a
    ''' timeout of 60000. The device is looked up by K plus eva.device_refs. If that lookup throws,
    ''' or the device has no script, Done is set and nothing runs.
    ''' </summary>
    Private Sub EventActionExec_Thermostat(ByRef eva As EventActionClass, ByRef Done As Boolean)

        Dim dd As DeviceClass = Nothing
        Dim tscript As String = ""
        Dim rscr As New clsRunScript
        Try
            dd = DeviceListSL("K" & eva.device_refs.ToString)
        Catch ex As Exception
            WriteMon("Error", "Device not found in thermostat action")
            Done = True
            Exit Sub
        End Try
        tscript = GetThermScript(dd.dev_type_string)
        If tscript = "" Then
            WriteMon("Error", "No thermostat script associated with device")
            Done = True
            Exit Sub
        End If
        rscr._name = tscript
        rscr._allow_ui = False
        rscr._timeout = 60000
        ' Mode actions send fixed values: auto 0, heat 1, cool 2, off 3. The fan sends 1 for on
        ' and 0 for auto. With hc A and dc 5, mode cool calls SetMode with A5:2.
        Select Case eva.therm_action
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_FAN_ON
                rscr._parm1 = dd.hc & dd.dc & ":1"
                rscr._func = "SetFan"
                rscr.RunHSScript()
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_FAN_AUTO
                rscr._parm1 = dd.hc & dd.dc & ":0"
                rscr._func = "SetFan"
                rscr.RunHSScript()
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_MODE_OFF
                rscr._parm1 = dd.hc & dd.dc & ":3"
                rscr._func = "SetMode"
                rscr.RunHSScript()
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_MODE_COOL
                rscr._parm1 = dd.hc & dd.dc & ":2"
                rscr._func = "SetMode"
                rscr.RunHSScript()
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_MODE_HEAT
                rscr._parm1 = dd.hc & dd.dc & ":1"
                rscr._func = "SetMode"
                rscr.RunHSScript()
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_MODE_AUTO
                rscr._parm1 = dd.hc & dd.dc & ":0"
                rscr._func = "SetMode"
                rscr.RunHSScript()
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_COOL_TEMP_SETPOINT
                ' Setpoints are sent as configured after trimming, so a cool setpoint of 74 calls
                ' SetCoolSetPoint with A5:74.
                rscr._parm1 = dd.hc & dd.dc & ":" & Trim(eva.therm_cool_setpoint)
                rscr._func = "SetCoolSetPoint"
                rscr.RunHSScript()
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_HEAT_TEMP_SETPOINT
                rscr._parm1 = dd.hc & dd.dc & ":" & Trim(eva.therm_heat_setpoint)
                rscr._func = "SetSetPoint"
                rscr.RunHSScript()
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_HEAT_TEMP_UP
                ' Relative changes first read the current setpoint with only hc and dc as the
                ' parameter, then write it back one higher or lower through the same rscr object.
                ' A read result of 70 makes SetSetPoint get A5:71. A result of -1 means the read
                ' failed, and nothing is written.
                rscr._parm1 = dd.hc & dd.dc
                rscr._func = "GetSetPoint"
                rscr.RunHSScript()
                Dim newheattemp As Object = rscr._result
                If newheattemp <> -1 Then
                    newheattemp = newheattemp + 1
                    rscr._parm1 = dd.hc & dd.dc & ":" & Trim(newheattemp)
                    rscr._func = "SetSetPoint"
                    rscr.RunHSScript()
                End If
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_HEAT_TEMP_DOWN
                ' Same read-adjust-write sequence, lowering the heat setpoint by one.
                rscr._parm1 = dd.hc & dd.dc
                rscr._func = "GetSetPoint"
                rscr.RunHSScript()
                Dim newheattemp As Object = rscr._result
                If newheattemp <> -1 Then
                    newheattemp = newheattemp - 1
                    rscr._parm1 = dd.hc & dd.dc & ":" & Trim(newheattemp)
                    rscr._func = "SetSetPoint"
                    rscr.RunHSScript()
                End If
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_COOL_TEMP_UP
                ' Cool setpoint counterpart, using GetCoolSetPoint to read and SetCoolSetPoint to
                ' write.
                rscr._parm1 = dd.hc & dd.dc
                rscr._func = "GetCoolSetPoint"
                rscr.RunHSScript()
                Dim newcooltemp As Object = rscr._result
                If newcooltemp <> -1 Then
                    newcooltemp = newcooltemp + 1
                    rscr._parm1 = dd.hc & dd.dc & ":" & Trim(newcooltemp)
                    rscr._func = "SetCoolSetPoint"
                    rscr.RunHSScript()
                End If
            Case Scheduler.Classes.action_thermostat_value.ACTION_THERM_COOL_TEMP_DOWN
                ' Lowers the cool setpoint by one, with the same -1 guard.
                rscr._parm1 = dd.hc & dd.dc
                rscr._func = "GetCoolSetPoint"
                rscr.RunHSScript()
                Dim newcooltemp As Object = rscr._result
                If newcooltemp <> -1 Then
                    newcooltemp = newcooltemp - 1
                    rscr._parm1 = dd.hc & dd.dc & ":" & Trim(newcooltemp)
                    rscr._func = "SetCoolSetPoint"
                    rscr.RunHSScript()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Performs phone-line actions on the modem that gPhoneApp maps from eva.phone_line_number. It
    ''' can set the ring count or TTS prompt, dial out and speak a message, or ring internal phones
    ''' and speak a message. When the line is connected or its handset is off hook, dial and ring
    ''' actions are retried through a copy of this action scheduled as a new event 60 seconds later.
    ''' Any exception is logged with the event name.
    ''' </summary>
    Private Sub EventActionExec_Phone(ByRef ev As EventClass, ByRef eva As EventActionClass, ByRef voice_command As String, ByRef host As String)
        Dim evnew As EventClass = Nothing
        Dim ea2 As EventActionClass = Nothing
        Dim dnow As DateTime
        Try
            ' lineindex is resolved once and used to index gModems in every branch. Any exception
            ' from the lookup or from the modem calls ends in the Catch at the end.
            Dim lineindex As Integer = gPhoneApp.LineIndex(eva.phone_line_number)
            Select Case eva.phone_action
                Case Scheduler.Classes.phone_action_values.PHONE_SET_NUM_RINGS
                    ' Ring count and prompt are only stored on the line's modem object; nothing is
                    ' sent to the line here.
                    gPhoneApp.gModems(lineindex).gNumRings = eva.phone_ring_count
                Case Scheduler.Classes.phone_action_values.PHONE_TTS_PROMPT
                    gPhoneApp.gModems(lineindex).gExtTTSPrompt = eva.phone_greeting
                Case Scheduler.Classes.phone_action_values.PHONE_DIAL
                    ' Dialing proceeds only when the line is not connected and the handset is on
                    ' hook. Otherwise the retry branch below runs.
                    If gPhoneApp.gModems(lineindex).gLineStatus <> hspLine.line_status_values.LINE_CONNECTED And Not gPhoneApp.gModems(lineindex).gHandsetOffHook Then
                        gPhoneApp.gModems(lineindex).DialNumber(eva.phone_dial_number)
                        'speak the tts material here
                        Dim mrepeat As Integer = GetConfigSetting("AutoHome", "Settings", "dial_speak_repeat", 4)
                        ' mrepeat and mwait come from the Settings section of the config, with
                        ' defaults of 4 and 12 seconds.
                        Dim mwait As Double = GetConfigSetting("AutoHome", "Settings", "dial_wait", 12) 'seconds

                        ' The call is given mwait seconds before the first message is spoken.
                        Wait(mwait)
                        ' j runs from 0 to mrepeat, so the default speaks the message up to five
                        ' times. Each time it waits for speech to finish and then 4 seconds more.
                        ' The loop stops early once the line status is idle.
                        For j As Integer = 0 To mrepeat
                            If gPhoneApp.gModems(lineindex).gLineStatus = hspLine.line_status_values.LINE_IDLE Then Exit For
                            gPhoneApp.gModems(lineindex).Speak(eva.phone_dial_speak)
                            gPhoneApp.gModems(lineindex).SpeakWait()
                            Wait(4)
                        Next
                        ' The line is always hung up through the driver and then
                        ' force-disconnected, whether the loop ran out or the line went idle.
                        gPhoneApp.gModems(lineindex).gdriver.HangUp()
                        gPhoneApp.gModems(lineindex).ForceDisconnect()

                    Else
                        WriteMon("Event", "Unable to dial call, line is busy or handset off hook, scheduling for later")
                        ' Retry: a new event with a fresh evref carries one phone action that
                        ' copies only the dial fields (line, number, spoken text). It keeps the
                        ' original event's days and source line, goes in the Delayed Actions group
                        ' with misc and misc2 set to 16, and fires 60 seconds from now. Any
                        ' earlier (delayed action) text is removed from the name before the suffix
                        ' is added, so "Call" becomes "Call (delayed action)". The event goes to
                        ' the live list through EV_Request, and no SaveConfigItem call follows.
                        evnew = New EventClass
                        evnew.evref = GenEvRef()
                        ea2 = New EventActionClass
                        ea2.action_type = action_type_value.ACTION_PHONE
                        ea2.phone_action = eva.phone_action
                        ea2.phone_line_number = eva.phone_line_number
                        ea2.phone_dial_speak = eva.phone_dial_speak
                        ea2.phone_dial_number = eva.phone_dial_number
                        evnew.actions = New Collection
                        ea2.evref = evnew.evref
                        ea2.action_order = 1
                        evnew.actions.Add(ea2)
                        evnew.source_line = ev.source_line
                        evnew.ev_abs_time = trigger_type_values.TYPE_TIME
                        evnew.ev_days = ev.ev_days
                        ' add delay time minutes
                        dnow = DateAdd("s", 60, Now)
                        ' Time and date are stored as separate strings in the current culture's
                        ' long time and short date formats. If the retry is made at 23:59:30, it
                        ' gets 00:00:30 with the next day's date.
                        evnew.ev_time = Format(dnow, "T")
                        evnew.ev_date = FormatDateTime(dnow, DateFormat.ShortDate)
                        evnew.misc = 16
                        evnew.misc2 = 16
                        evnew.group = "Delayed Actions"
                        evnew.Name = MakeNameUnique(Replace(ev.Name, "(delayed action)", "") & " (delayed action)")
                        EV_Request(EventList_Request.Add_Event, evnew)
                    End If
                Case Scheduler.Classes.phone_action_values.PHONE_RING
                    ' Rings internal phones only when the line is free and the handset is on hook.
                    ' The configured ring on and off times are sent to the line driver first, then
                    ' fixed driver commands.
                    If gPhoneApp.gModems(lineindex).gLineStatus <> hspLine.line_status_values.LINE_CONNECTED And Not gPhoneApp.gModems(lineindex).gHandsetOffHook Then
                        WriteMon("Event", "Dialing internal phones...")
                        gPhoneApp.gModems(lineindex).gdriver.w2c.SendCommand(&H97, eva.phone_ring_on_time)
                        gPhoneApp.gModems(lineindex).gdriver.w2c.SendCommand(&H87, eva.phone_ring_off_time)
                        gPhoneApp.gModems(lineindex).gdriver.w2c.SendCommand(10, 0)
                        gPhoneApp.gModems(lineindex).gdriver.w2c.SendCommand(20, 0)

                        ' Each pass sends two driver commands and pauses 2 seconds before each one
                        ' while the handset stays on hook. The timeout is checked before the
                        ' handset, so with a phone_ring_timeout of 30, the first pass that finds
                        ' more than 30 seconds since ring_start sends one more command and exits,
                        ' even if the handset was just lifted. A lifted handset is answered
                        ' locally, and after one second the ring message is spoken and waited for.
                        Dim ring_start As DateTime = Now
                        While True
                            If gPhoneApp.gModems(lineindex).gHandsetOffHook = False Then Wait(2)
                            gPhoneApp.gModems(lineindex).gdriver.w2c.SendCommand(4, 0)
                            If gPhoneApp.gModems(lineindex).gHandsetOffHook = False Then Wait(2)
                            gPhoneApp.gModems(lineindex).gdriver.w2c.SendCommand(20, 0)
                            If DateDiff("s", ring_start, Now) > eva.phone_ring_timeout Then
                                gPhoneApp.gModems(lineindex).gdriver.w2c.SendCommand(4, 0)
                                Exit While
                            End If
                            If gPhoneApp.gModems(lineindex).gHandsetOffHook Then
                                gPhoneApp.gModems(lineindex).gdriver.w2c.SendCommand(4, 0)
                                gPhoneApp.gModems(lineindex).gdriver.w2c.SendCommand(10, 0)
                                gPhoneApp.gModems(lineindex).AnswerLocal()
                                System.Threading.Thread.Sleep(1000)
                                gPhoneApp.gModems(lineindex).Speak(eva.phone_ring_speak)
                                gPhoneApp.gModems(lineindex).SpeakWait()
                                Exit While
                            End If
                        End While
                        ' LineReset runs after both the timeout exit and the answered exit.
                        gPhoneApp.gModems(lineindex).LineReset()
                    Else
                        WriteMon("Event", "Unable to dial call, line is busy or handset is off hook, scheduling for later")
                        ' Same retry as for dialing, but it copies the ring timing, timeout and
                        ' message instead of the dial fields. The time is formatted with
                        ' ToLongTimeString, the same long time pattern as Format with T.
                        evnew = New EventClass
                        evnew.evref = GenEvRef()
                        ea2 = New EventActionClass
                        ea2.action_type = action_type_value.ACTION_PHONE
                        ea2.phone_action = eva.phone_action
                        ea2.phone_line_number = eva.phone_line_number
                        ea2.phone_ring_off_time = eva.phone_ring_off_time
                        ea2.phone_ring_on_time = eva.phone_ring_on_time
                        ea2.phone_ring_timeout = eva.phone_ring_timeout
                        ea2.phone_ring_speak = eva.phone_ring_speak
                        evnew.actions = New Collection
                        ea2.evref = evnew.evref
                        ea2.action_order = 1
                        evnew.actions.Add(ea2)
                        evnew.source_line = ev.source_line
                        evnew.ev_abs_time = trigger_type_values.TYPE_TIME
                        evnew.ev_days = ev.ev_days
                        dnow = DateAdd("s", 60, Now)
                        evnew.ev_time = dnow.ToLongTimeString
                        evnew.ev_date = FormatDateTime(dnow, DateFormat.ShortDate)

                        evnew.misc = 16
                        evnew.misc2 = 16
                        evnew.group = "Delayed Actions"
                        evnew.Name = MakeNameUnique(Replace(ev.Name, "(delayed action)", "") & " (delayed action)")
                        EV_Request(EventList_Request.Add_Event, evnew)
                    End If
            End Select
        Catch ex As Exception
            WriteMon("Error", "Event " & ev.Name & " failed to execute phone action, phone may not be configured: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs another event, found by K plus eva.run_event_ref, either now or after a delay. With any
    ''' delay, it creates a new timed event whose single action runs the same target with no delay,
    ''' so when that event fires it takes the immediate branch. The new event is named after the
    ''' target plus (delayed event), which RemoveDelayedEV matches. Without delay, the target is
    ''' processed at once through an EventHandlerObject that carries this event's evref, host, voice
    ''' command and ref_time.
    ''' </summary>
    Private Sub EventActionExec_RunEvent(ByRef ev As EventClass, ByRef eva As EventActionClass, ByRef voice_command As String, ByRef host As String, ByRef ref_time As DateTime, ByRef Done As Boolean)
        Dim evnew As EventClass = Nothing
        Dim evr As EventClass = Nothing
        Dim ea2 As EventActionClass = Nothing
        Dim ev_found As Boolean = False
        Dim dnow As DateTime
        Try
            ' A lookup that throws and one that returns Nothing both count as not found, which
            ' sets Done.
            evr = EventListSL("K" & eva.run_event_ref)
            If Not evr Is Nothing Then ev_found = True
        Catch ex As Exception
            ev_found = False
        End Try
        If ev_found = False Then
            WriteMon("Error", "Running event: " & ev.Name & ".  Event to be run was not found: " & eva.run_event_ref)
            Done = True
            Exit Sub
        End If
        Try
            ' The three delay fields are summed, so any positive total schedules the run. They are
            ' applied as hours, then minutes, then seconds: 1, 30 and 15 from 14:00:00 gives
            ' 15:30:15.
            If eva.delay_hours + eva.delay_minutes + eva.delay_seconds > 0 Then
                evnew = New EventClass    'create a new event
                evnew.evref = GenEvRef()  'with a new evref
                ea2 = New EventActionClass    'create a new event action object
                evnew.actions = New Collection
                evnew.ev_abs_time = trigger_type_values.TYPE_TIME
                evnew.ev_days = ev.ev_days
                dnow = DateAdd(DateInterval.Hour, eva.delay_hours, Now)
                dnow = DateAdd(DateInterval.Minute, eva.delay_minutes, dnow)
                dnow = DateAdd(DateInterval.Second, eva.delay_seconds, dnow)
                evnew.ev_time = dnow.ToLongTimeString
                evnew.ev_date = FormatDateTime(dnow, DateFormat.ShortDate)
                ' misc starts at 16 and inherits bit 16384 from the triggering event. misc2 starts
                ' at 16 and adds 128 while gCatchingUp is set. Below, misc2 also inherits bit 4,
                ' which decides whether conditions are rechecked when the delayed event later runs
                ' this branch as the caller.
                evnew.misc = 16
                If (ev.misc And 16384) Then evnew.misc = evnew.misc + 16384
                evnew.misc2 = 16
                If gCatchingUp Then evnew.misc2 = evnew.misc2 + 128
                evnew.group = "Delayed Actions"
                evnew.Name = MakeNameUnique(evr.Name & " (delayed event)")
                ' An empty condition list is attached, so the delayed event has no conditions of
                ' its own. A recheck uses the target's conditions.
                evnew.ev_conditions = New ArrayListSync
                If (ev.misc2 And 4) <> 0 Then evnew.misc2 = evnew.misc2 + 4
                ea2.action_type = Scheduler.Classes.action_type_value.ACTION_RUN_EVENT 'change to run event
                ea2.run_event_ref = evr.evref
                ea2.evref = evnew.evref
                ea2.action_order = 1
                evnew.actions.Add(ea2)
                ' The delayed event is added to the live list and also saved with SaveConfigItem.
                EV_Request(EventList_Request.Add_Event, evnew)  'add the new delayed event schedule to the list
                SaveConfigItem(DBSaveWhat.Events, evnew)
            Else
                ' When the calling event has misc2 bit 4 set and the target is not manual, the
                ' target runs only if three things hold: its conditions pass for ref_time,
                ' CheckDay accepts its days, and bit 32 of its misc is clear. If any fails, the
                ' skip is logged. Manual targets, and callers without bit 4, run without these
                ' checks.
                If (ev.misc2 And 4) = 4 And evr.ev_abs_time <> trigger_type_values.TYPE_MANUAL Then   'need to check the conditions again for this one
                    If CheckConditions(evr, ref_time) And CheckDay(evr.ev_days) And (evr.misc And 32) = 0 Then
                        ' The handler gets the target event together with this event's evref, host
                        ' and voice command, and ref_time as its time. EventProcess is then called
                        ' directly.
                        Dim gEvHandlerObj As New EventHandlerObject
                        gEvHandlerObj.ev = evr
                        gEvHandlerObj.ev_time = ref_time
                        gEvHandlerObj.evref = ev.evref
                        gEvHandlerObj.host = host
                        gEvHandlerObj.msg = ""
                        gEvHandlerObj.voice_command = voice_command
                        gEvHandlerObj.EventProcess()
                    Else
                        If EvLog(ev) Then WriteMon("Event", "Delayed event execution skipped, the conditions applied were not met: " & evr.group & ":" & evr.Name)
                    End If
                Else
                    Dim gEvHandlerObj2 As New EventHandlerObject
                    gEvHandlerObj2.ev = evr
                    gEvHandlerObj2.ev_time = ref_time
                    gEvHandlerObj2.evref = ev.evref
                    gEvHandlerObj2.host = host
                    gEvHandlerObj2.msg = ""
                    gEvHandlerObj2.voice_command = voice_command
                    gEvHandlerObj2.EventProcess()
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Event " & ev.Name & " action to run an event failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Controls the devices listed in eva.device_refs, a comma-separated list of device references.
    ''' With any delay, each device gets its own delayed single-action event. Otherwise every device
    ''' is looked up, and the command goes once to a combined device when the devices allow it, or
    ''' to each device separately. An empty device_refs does nothing. Exceptions are logged with the
    ''' event name.
    ''' </summary>
    Private Sub EventActionExec_Device(ByRef ev As EventClass, ByRef eva As EventActionClass, ByRef voice_command As String, ByRef host As String, ByRef Done As Boolean)
        Dim dd As DeviceClass = Nothing
        Dim ea2 As EventActionClass = Nothing
        Dim dnow As DateTime = Nothing
        Dim dlist As Collection
        Dim cvx As Integer
        Dim evnew As EventClass
        Try
            'deal with device reference here first
            Dim devc() As String = Nothing
            Dim i As Integer
            Dim dref As Integer
            If eva.device_refs <> "" Then
                ' A single reference is trimmed into a one-element array, so both cases share the
                ' loops below. List items keep the spacing left by Split, which Val ignores.
                If InStr(eva.device_refs, ",") > 0 Then  'have a list, not a single device, fudge here a bit
                    devc = Split(eva.device_refs, ",")
                Else
                    ReDim devc(0)
                    devc(0) = Trim(eva.device_refs)
                End If
            End If
            If eva.device_refs <> "" Then
                ' Each device gets a separate delayed event whose action names only that device,
                ' so RemoveDelayedDV, which matches only single-device actions, can find and
                ' cancel it. The event copies the command, value, dim settings and string, follows
                ' the misc and misc2 rules of the delayed run-event, and is named after the device
                ' plus (delayed action). For refs 12,15 and a 5-minute delay, two events are added
                ' and saved, each due five minutes from now.
                If eva.delay_hours <> 0 Or eva.delay_minutes <> 0 Or eva.delay_seconds <> 0 Then      'actually has a delay time
                    For i = 0 To UBound(devc)
                        evnew = New EventClass
                        ea2 = New EventActionClass
                        dref = Val(devc(i))     'get the device object
                        ' The device is looked up only for its name. A lookup that throws goes to
                        ' the outer Catch, so devices before it already have delayed events and
                        ' the ones after it get none.
                        dd = DeviceListSL("K" & dref.ToString)
                        evnew.evref = GenEvRef()
                        evnew.source_line = ev.source_line
                        evnew.actions = New Collection
                        evnew.ev_abs_time = trigger_type_values.TYPE_TIME
                        evnew.ev_days = ev.ev_days
                        dnow = DateAdd(DateInterval.Hour, eva.delay_hours, Now)
                        dnow = DateAdd(DateInterval.Minute, eva.delay_minutes, dnow)
                        dnow = DateAdd(DateInterval.Second, eva.delay_seconds, dnow)
                        evnew.ev_time = Format(dnow, "T")
                        evnew.ev_date = FormatDateTime(dnow, DateFormat.ShortDate)
                        evnew.misc = 16
                        If (ev.misc And 16384) > 0 Then evnew.misc = evnew.misc + 16384
                        evnew.misc2 = 16
                        If gCatchingUp Then evnew.misc2 = evnew.misc2 + 128
                        ea2.device_refs = dref.ToString
                        ea2.device_command = eva.device_command
                        ea2.device_value = eva.device_value
                        ea2.device_dimto = eva.device_dimto
                        ea2.device_dimval = eva.device_dimval
                        ea2.device_command = eva.device_command
                        ea2.device_string = eva.device_string
                        ea2.action_type = action_type_value.ACTION_DEVICE
                        ea2.evref = evnew.evref
                        ea2.action_order = 1
                        evnew.actions.Add(ea2)
                        evnew.group = "Delayed Actions"
                        evnew.Name = MakeNameUnique(dd.Name & " (delayed action)")
                        evnew.ev_conditions = New ArrayListSync
                        EV_Request(EventList_Request.Add_Event, evnew)
                        SaveConfigItem(DBSaveWhat.Events, evnew)
                    Next
                Else
                    ' On the immediate path every device must be found. One missing device sets
                    ' Done and returns before any command is sent.
                    dlist = New Collection
                    For i = 0 To UBound(devc)
                        dref = Val(devc(i).Trim)     'get the device object
                        Try
                            dd = DeviceListSL("K" & dref.ToString)
                            dlist.Add(dd)
                        Catch ex As Exception
                            WriteMon("Error", "Device not found in device action")
                            Done = True
                            Exit Sub
                        End Try
                    Next
                    ' dlist is a 1-based Collection. The first device supplies hc and the
                    ' reference value. The dc codes of all devices are joined with + in list
                    ' order, so dc values 3, 7 and 9 become 3+7+9 for a combined command.
                    If dlist.Count <> 0 Then
                        Dim hc As String = ""
                        Dim dc As String = ""
                        Dim sendseparate As Boolean = False
                        hc = dlist(1).hc
                        dc = dlist(1).dc
                        Dim devval As Integer = GetDeviceValue(dlist(1).hc, dlist(1).dc)
                        For cvx = 2 To dlist.Count
                            ' Separate sending is forced when a device's hc differs from the first
                            ' device's, or when its misc differs from the first device's in any
                            ' bit of the &H3003 mask.
                            If dlist(cvx).hc <> hc Or (CInt(dlist(cvx).misc) And &H3003) <> (CInt(dlist(1).misc) And &H3003) Then sendseparate = True
                            ' For device_command 4 or 5 with an absolute dim target strictly
                            ' between 0 and 100, a device whose current value differs from the
                            ' first device's also forces separate sending. At 0 or 100, or when
                            ' the values already match, one combined command still goes out.
                            If eva.device_command = 4 Or eva.device_command = 5 Then         'check to see we can send just one dim command, saves lots of time on zwave
                                If GetDeviceValue(dlist(cvx).hc, dlist(cvx).dc) <> devval And eva.device_dimto = Scheduler.Classes.device_dimto_value.DIMTO_ABSOLUTE Then    'only if the dims are not already set this way
                                    If eva.device_dimval > 0 And eva.device_dimval < 100 Then sendseparate = True
                                End If
                            End If
                            dc = dc & "+" & dlist(cvx).dc
                        Next
                        ' A single device always takes the separate path. For device_command 19,
                        ' 20 or 24, the action's device_value is sent in place of device_dimval.
                        If sendseparate = True Or dlist.Count = 1 Then   'have zwave includes, send separately
                            Dim devdimval As Integer = eva.device_dimval
                            If eva.device_command = 19 Or eva.device_command = 20 Or eva.device_command = 24 Then
                                devdimval = eva.device_value
                            End If
                            For cvx = 1 To dlist.Count
                                ExecCommand.ControlDevice(dlist(cvx), eva.device_command, devdimval, eva.device_dimto, voice_command)
                            Next
                        Else
                            ' Combined path: a temporary DeviceClass copied from the first device,
                            ' with change callbacks suppressed, gets the shared hc and the joined
                            ' dc, so one ControlDevice call covers every device. Unlike the
                            ' separate path, this call also passes host.
                            Dim dv As New DeviceClass(hsiface)
                            dv.suppress_change_callbacks = True
                            CopyDeviceClass(dv, dlist(1))
                            dv.hc = hc
                            dv.dc = dc
                            Dim devdimval As Integer = eva.device_dimval
                            If eva.device_command = 19 Or eva.device_command = 20 Or eva.device_command = 24 Then
                                devdimval = eva.device_value
                            End If
                            ExecCommand.ControlDevice(dv, eva.device_command, devdimval, eva.device_dimto, voice_command, host)
                        End If
                    End If
                    ' The device string is applied after the command, and CLEAR in any letter case
                    ' sets it empty. dd here holds the device last looked up in the loop above,
                    ' which for a list is the final one.
                    If eva.device_string <> "" Then    'want to set device string value as well
                        If UCase(eva.device_string) = "CLEAR" Then
                            SetDevString(dd.hc, dd.dc, "")
                        Else
                            SetDevString(dd.hc, dd.dc, eva.device_string)
                        End If
                    End If
                End If
            End If
            Exit Sub
        Catch ex As Exception
            WriteMon("Error", "Event " & ev.Name & " action to control a device failed: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Cancels every pending delayed run of the event named by eva.run_event_ref. The target is
    ''' looked up only for its name, and if it can't be found, Done is set and nothing is removed.
    ''' Matches are collected during the walk over the event list and deleted only after it ends.
    ''' Each one is deleted from the saved configuration and from the live lists. Groups and the
    ''' event list display are refreshed once at the end, only if anything was removed.
    ''' </summary>
    Private Sub EventActionExec_RemoveDelayedEV(ByRef ev As EventClass, ByRef eva As EventActionClass, ByRef Done As Boolean)
        Dim evout As EventClass = Nothing
        Dim evenum As clsEventEnumeration = Nothing
        Dim evname As String = ""
        Dim remsome As Boolean = False
        Dim cc As New Collection
        Try
            evout = EventListSL("K" & eva.run_event_ref)
            evname = evout.Name
        Catch ex As Exception
            evout = Nothing
        End Try
        If evout Is Nothing Then
            WriteMon("Error", "Running event. Event not found")
            Done = True
            Exit Sub
        End If
        Try
            ' EV_Request with Get_Enumerator returns a clsEventEnumeration, and GetNext is called
            ' until Finished. Entries that come back as Nothing are skipped.
            evenum = CType(EV_Request(EventList_Request.Get_Enumerator), clsEventEnumeration)
            Do While Not evenum.Finished
                evout = evenum.GetNext
                If Not evout Is Nothing Then
                    ' The target itself is never removed, even if its own name begins with the
                    ' delayed prefix.
                    If evout.evref <> eva.run_event_ref Then    'go through the list and delete all delayed instances
                        ' An event matches when it is not the target itself and its name, ignoring
                        ' case, starts with the target's name and " (delayed event)", so cancelling
                        ' "Lights" removes "Lights (delayed event)" and "Lights (delayed event) (1)"
                        ' but not "Porch Lights (delayed event)".
                        If evout.Name.ToLower.StartsWith(evname.ToLower & " (delayed event)") Then
                            cc.Add(evout)
                        End If
                    End If
                End If
            Loop
        Catch ex As Exception
            ' An error during the walk keeps the matches collected before it, and those are still
            ' removed below.
            WriteMon("Error", "EAE REMOVE_DELAYED_EV error-2, " & ex.Message & ", " & ex.Source)
        End Try

        If cc.Count > 0 Then    'we found one or more
            For Each evout In cc
                ' Deletion needs only the evref. The saved copy is removed first, then EV_Request
                ' drops the event from the in-memory lists.
                SaveConfigItem(DBSaveWhat.DeleteEvent, , , evout.evref)    'only need a good ref
                EV_Request(EventList_Request.Delete_Event_ByRef, evout.evref)            'update all lists
                If EvLog(ev) Then WriteMon("Event", "Delayed Trigger Event Removed: " & evout.Name)
            Next
            remsome = True
        End If
        cc = Nothing
        If remsome = True Then
            SetGroupsList()
            UpdateEventList()
        End If
    End Sub
    ''' <summary>
    ''' Cancels pending delayed device actions for one device. It acts only when eva.device_refs
    ''' names a single device. A list, an unknown reference, or a lookup that throws sets Done and
    ''' logs that the device was not found. It then collects events whose name contains (delayed
    ''' action) in any letter case and whose first action targets exactly that device. These are
    ''' deleted the same way RemoveDelayedEV deletes its matches.
    ''' </summary>
    Private Sub EventActionExec_RemoveDelayedDV(ByRef ev As EventClass, ByRef eva As EventActionClass, ByRef Done As Boolean)
        Dim remsome As Boolean = False  'set to true if have to reset groups, etc at end of this sub
        Dim cc As New Collection
        Dim dd As DeviceClass = Nothing
        Dim evout As EventClass = Nothing
        Dim evenum As clsEventEnumeration = Nothing
        If eva.device_refs <> "" Then
            If InStr(eva.device_refs, ",") = 0 Then 'single device
                Try
                    ' The device is looked up only for a single trimmed reference. With a comma in
                    ' device_refs, dd stays Nothing and the action reports the device as not
                    ' found.
                    dd = DeviceListSL("K" & Trim(eva.device_refs))
                Catch ex As Exception
                    dd = Nothing
                End Try
            End If
        End If
        If eva.device_refs <> "" Then                     'it has a delayed on/off id associated with it
            If dd Is Nothing Then
                WriteMon("Error", "Device not found in device (remove delayed) action")
                Done = True
                Exit Sub
            Else
                Try
                    evenum = CType(EV_Request(EventList_Request.Get_Enumerator), clsEventEnumeration)
                    Do While Not evenum.Finished
                        evout = evenum.GetNext
                        If Not evout Is Nothing Then
                            ' Only the first action is inspected, which is the single action the
                            ' delayed events in this module carry. Delayed phone retries also
                            ' carry the suffix, but this module gives their action no device
                            ' reference.
                            If InStr(1, evout.Name.ToLower, "(delayed action)") <> 0 Then
                                eva = Nothing
                                eva = CType(evout.actions(1), EventActionClass)
                                If Not eva Is Nothing Then
                                    If eva.device_refs <> "" Then
                                        If InStr(eva.device_refs, ",") = 0 Then 'single device
                                            ' References are compared as trimmed text against the
                                            ' device's ref, so a stored 12 matches device 12.
                                            If Trim(eva.device_refs) = dd.ref.ToString Then
                                                cc.Add(evout)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Loop
                Catch ex As Exception
                    WriteMon("Error", "EAE REMOVE_DELAYED_DV error, " & ex.Message & ", " & ex.Source)
                End Try
                If cc.Count > 0 Then    'we found one or more
                    For Each evout In cc
                        SaveConfigItem(DBSaveWhat.DeleteEvent, , , evout.evref)    'only need a good ref
                        EV_Request(EventList_Request.Delete_Event_ByRef, evout.evref)            'update all lists
                        ' The log line names the device by its two location fields and its name.
                        If EvLog(ev) Then WriteMon("Event", "Delayed Device Action Removed: " & dd.location & " " & dd.location2 & " " & dd.Name)
                    Next
                    remsome = True
                End If
            End If
        End If
        cc = Nothing
        If remsome = True Then
            SetGroupsList() 'update all groups lists
            UpdateEventList() 'update the event list display
        End If
    End Sub
    ''' <summary>
    ''' Queues a Z-Wave action for the background worker instead of running it. Nothing is queued
    ''' when gZwave is Nothing or either argument is Nothing; these cases go to the event debug log,
    ''' not the monitor. After queuing, the wake event is set. Then, under ZWEA_ThreadLock, a worker
    ''' is started if none exists or the last one has ended. Callers return at once and do not learn
    ''' whether the action succeeded.
    ''' </summary>
    Private Sub EventActionExec_ZWave(ByRef eva As EventActionClass, ByRef ev As EventClass)
        'do zwave.......
        If gZwave Is Nothing Then
            fDEBUG_EVENTS("Z-Wave Event action cannot be carried out because Z-Wave is not enabled or not working at this time. (" & ev.group & " " & ev.Name & ")")
            Exit Sub
        End If
        If ev Is Nothing Then
            fDEBUG_EVENTS("Z-Wave Event action cannot be carried out because the event class passed to EventActionExec_ZWave is NOTHING.")
            Exit Sub
        End If
        If eva Is Nothing Then
            fDEBUG_EVENTS("Z-Wave Event action cannot be carried out because the event action class passed to EventActionExec_ZWave is NOTHING. (" & ev.group & " " & ev.Name & ")")
            Exit Sub
        End If

        ' The synchronized wrapper is created on the first call, and later calls reuse it.
        If zwEventActionQ Is Nothing Then zwEventActionQ = Queue.Synchronized(zwEventActionQ_real)

        ' zwEventAction is a Structure, so the queue holds a boxed copy of the pair. The event and
        ' action objects inside it are still the same references.
        Dim zwea As zwEventAction
        zwea.ev = ev
        zwea.eva = eva

        Try
            zwEventActionQ.Enqueue(zwea)
        Catch ex2 As Exception
            fDEBUG_EVENTS("Z-Wave Event action cannot be carried out because of an exception adding the command to the queue. (" & ev.group & " " & ev.Name & "): " & ex2.Message)
        End Try

        ' Set is called even if the enqueue failed. An extra wake only costs the worker one empty
        ' pass.
        If AREV_ZWEA Is Nothing Then AREV_ZWEA = New AutoResetEvent(False)
        AREV_ZWEA.Set()

        SyncLock ZWEA_ThreadLock
        Dim bCreateTheThread As Boolean = False
        If ZWEA_Thread Is Nothing Then bCreateTheThread = True
        If bCreateTheThread = False Then
            If Not ZWEA_Thread.IsAlive Then bCreateTheThread = True
        End If
        If bCreateTheThread = True Then
            ZWEA_Thread = New Thread(AddressOf EventActionExec_Proc)
            ' IsBackground is left at its default of False.
            ZWEA_Thread.Name = "EventActionExec_ZWave_" & GTS()
            ZWEA_Thread.Start()
        End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Pairs an event with one of its actions, the unit of work on the Z-Wave queue.
    ''' </summary>
    Private Structure zwEventAction
        Dim ev As Scheduler.Classes.EventClass
        Dim eva As Scheduler.Classes.EventActionClass
    End Structure

    ''' <summary>
    ''' Body of the Z-Wave worker thread. Each pass dequeues at most one action and runs it through
    ''' EventActionExec_ZWave_Real, logging and swallowing any exception so one failing action does
    ''' not stop the worker. When the queue is empty, it waits up to 5000 ms on AREV_ZWEA, so a new
    ''' item is picked up when signalled and otherwise about every five seconds. The loop has no
    ''' exit. The thread ends only on an exception: ThreadAbortException is ignored silently and any
    ''' other is written to the monitor.
    ''' </summary>
    Private Sub EventActionExec_Proc()
        ' With ThreadLogging on, the thread registers itself through AddSystemThread when its name
        ' is Nothing or blank. An exception while checking the name also leads to registration,
        ' and the outer Catch hides any failure of registration itself.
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
            Catch ex As Exception
            End Try
        End If

        Try
            Do
                If zwEventActionQ IsNot Nothing Then
                    If zwEventActionQ.Count > 0 Then
                        fDEBUG_ZW_EXEC("Handling Event Action")
                        fDEBUG_EVENTS("Handling Event Action for Z-Wave in EventAction/EventActionExec_Proc")
                        Dim zwea As zwEventAction
                        zwea = New zwEventAction
                        ' Dequeue returns Object, which is unboxed into the structure. Both fields
                        ' must be set for the action to run; otherwise it is dropped without a log
                        ' line.
                        zwea = zwEventActionQ.Dequeue
                        If zwea.ev IsNot Nothing And zwea.eva IsNot Nothing Then
                            Try
                                EventActionExec_ZWave_Real(zwea.eva, zwea.ev)
                            Catch ex As Exception
                                fDEBUG_ZW("Exception executing Z-Wave Event Action: " & ex.Message)
                                fDEBUG_EVENTS("Exception executing Z-Wave Event Action for " & zwea.ev.group & " " & zwea.ev.Name & ": " & ex.Message)
                            End Try
                        End If
                    End If
                End If

                ' Application.DoEvents processes any pending window messages on this thread
                ' between actions.
                Application.DoEvents()
                ' The wait is entered only when nothing is left, so a backlog is worked through
                ' back to back. A signal raised while an action was running remains set, so the
                ' next wait returns at once.
                If zwEventActionQ.Count = 0 Then AREV_ZWEA.WaitOne(5000, False)
            Loop
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            WriteMon("Error", "Exception in EventActionExec for Z-Wave: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs one Z-Wave action synchronously, chosen by eva.zwave_action_subtype. Subtype 7 resets
    ''' meter data and 6 polls a node. Subtypes 1 and 2 call Set_SwitchAll_Real with True and False,
    ''' 3 and 4 run a scene on and off, 100 and 101 set indicator LEDs on and off, 102 and 103 send
    ''' alarm reports with True and False, and 5 sets protection. Other subtypes do nothing. The
    ''' device comes from eva.zwave_action_ref; a ref of zero or less, or a lookup that throws,
    ''' leaves it Nothing. Validation failures go to both the Z-Wave debug log and the monitor and
    ''' end the action, and exceptions are reported the same way at the end.
    ''' </summary>
    Friend Sub EventActionExec_ZWave_Real(ByRef eva As EventActionClass, ByRef ev As EventClass)
        Dim dd As Scheduler.Classes.DeviceClass = Nothing
        Dim evname As String = ""
        Try
            If eva.zwave_action_ref > 0 Then
                Try
                    dd = Scheduler.DeviceListSL("K" & eva.zwave_action_ref.ToString)
                Catch ex As Exception
                    dd = Nothing
                End Try
            End If
            ' ev may be Nothing when this is called directly, so the label falls back to the
            ' action's evref.
            If ev Is Nothing Then
                evname = "(Unknown, Ref=" & eva.evref.ToString & ")"
            Else
                evname = ev.group & " " & ev.Name
            End If
            Select Case eva.zwave_action_subtype
                ' A meter reset needs a found device that is flagged as a root device by bit
                ' &H1000 of misc and supports the Meter command class. Each failed check is
                ' reported with its own message.
                Case 7
                    If dd Is Nothing Then
                        fDEBUG_ZW("ERROR: Cannot execute Reset Meter event action in event " & evname & " because the specified device was not found.")
                        WriteMon("Event Action", "Error: Event " & evname & " cannot Reset Accumulated Meter data because the device specified to reset was not found.")
                        Exit Sub
                    End If
                    If (dd.misc And &H1000) <> 0 Then 'root device
                    Else
                        fDEBUG_ZW("ERROR: Cannot execute Reset Meter event action in event " & evname & " because the specified device is not the root device.")
                        WriteMon("Event Action", "Error: Event " & evname & " cannot Reset Accumulated Meter data because the device specified to reset was not the root device.")
                        Exit Sub
                    End If
                    If dd.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.Meter) = False Then
                        fDEBUG_ZW("ERROR: Cannot execute Reset Meter event action in event " & evname & " because the specified device does not support the METER command class.")
                        WriteMon("Event Action", "Error: Event " & evname & " cannot Reset Accumulated Meter data because the device specified to reset does not support the METER command class.")
                        Exit Sub
                    End If
                    If Not gZwave.Reset_Meter_Real(dd, False) Then
                        WriteMon("Device Control", "Device " & Global_Utils.DeviceName(dd) & " had its accumulated meter data RESET by event " & evname)
                    End If
                ' Polling is validated in two shapes. A root device that is a listener and has
                ' status support passes directly. Any other root device needs at least one
                ' associated device with status support, and if it has no associated devices it is
                ' reported as not a listening node. A child device (bit &H40000) passes only if
                ' its parent is found and is a listener, and the child itself has status support.
                ' Anything else is rejected.
                Case 6
                    If dd Is Nothing Then
                        fDEBUG_ZW("ERROR: Cannot execute POLL NODE event action in event " & evname & " because the specified device was not found.")
                        WriteMon("Event Action", "Error: Event " & evname & " cannot POLL NODE because the device specified to be polled was not found.")
                        Exit Sub
                    End If
                    If (dd.misc And &H1000) <> 0 Then 'root device
                        If gZwave.IsListener(dd) = False Or dd.status_support = False Then
                            Dim ada As Scheduler.Classes.DeviceClass()
                            Try
                                ada = clsZwave.Find_Associated_Devices(dd.zwave_nodeid, dd)
                            Catch ex As Exception
                                ada = Nothing
                            End Try
                            Dim associated_device_error As Boolean = False
                            If ada Is Nothing Then
                                associated_device_error = True
                            Else
                                If ada.Length < 1 Then
                                    associated_device_error = True
                                End If
                            End If

                            Dim associated_has_status_support As Boolean = False
                            If ada IsNot Nothing Then
                            For Each dx As Scheduler.Classes.DeviceClass In ada
                                If dx IsNot Nothing Then
                                    If dx.status_support Then
                                        associated_has_status_support = True
                                        Exit For
                                    End If
                                End If
                            Next
                            End If
                            ' An associated list that was found but lacks status support is
                            ' reported first. The not-listening message is kept for an empty or
                            ' failed lookup.
                            If associated_has_status_support = False And Not associated_device_error Then
                                fDEBUG_ZW("ERROR: Cannot execute POLL NODE event action in event " & evname & " because the specified device's children do not support status updates.")
                                WriteMon("Event Action", "Error: Event " & evname & " cannot POLL NODE because the specified device's children do not support status updates.")
                                Exit Sub
                            End If

                            If associated_device_error Then
                                fDEBUG_ZW("ERROR: Cannot execute POLL NODE event action in event " & evname & " because the specified device is not a listening (always awake) Z-Wave node.")
                                WriteMon("Event Action", "Error: Event " & evname & " cannot POLL NODE because the device specified to be polled is not a listening (always awake) Z-Wave node.")
                                Exit Sub
                            End If
                        End If
                    Else
                        If (dd.misc And &H40000) <> 0 Then 'child device
                            Dim dparent As Scheduler.Classes.DeviceClass = Nothing
                            Try
                                dparent = ZWave_Utils.Get_ZWave_Parent(dd)
                            Catch ex As Exception
                                dparent = Nothing
                            End Try
                            If dparent Is Nothing Then
                                fDEBUG_ZW("ERROR: Cannot execute POLL NODE event action in event " & evname & " because the specified device's parent was not found.")
                                WriteMon("Event Action", "Error: Event " & evname & " cannot POLL NODE because the parent device to the device specified to be polled was not found.")
                                Exit Sub
                            End If
                            If gZwave.IsListener(dparent) = False Then
                                fDEBUG_ZW("ERROR: Cannot execute POLL NODE event action in event " & evname & " because the parent device of the specified device to be polled is not a listening (always awake) Z-Wave node.")
                                WriteMon("Event Action", "Error: Event " & evname & " cannot POLL NODE because the parent device of the device specified to be polled is not a listening (always awake) Z-Wave node.")
                                Exit Sub
                            End If
                            If dd.status_support = False Then
                                fDEBUG_ZW("ERROR: Cannot execute POLL NODE event action in event " & evname & " because the specified device does not support status updates.")
                                WriteMon("Event Action", "Error: Event " & evname & " cannot POLL NODE because the device specified to poll does not support status updates.")
                                Exit Sub
                            End If
                        Else
                            fDEBUG_ZW("ERROR: Cannot execute POLL NODE event action in event " & evname & " because the specified device is not a Z-Wave parent or child device.")
                            WriteMon("Event Action", "Error: Event " & evname & " cannot POLL NODE because the device specified to be polled is not a Z-Wave parent or child device.")
                            Exit Sub
                        End If
                    End If
                    ' A root device is polled with GetAllLevels without waiting, and the poll is
                    ' announced on the monitor unless the event has bit 16384 of misc set. A child
                    ' is polled through its parent's node id, limited to the child's command class
                    ' and instance.
                    If (dd.misc And &H1000) <> 0 Then 'root device
                        If ev Is Nothing = False Then
                            If (ev.misc And 16384) <> 0 Then
                            Else
                                WriteMon("Event Action", "Event " & evname & " is polling " & Global_Utils.DeviceName(dd))
                            End If
                        End If
                        gZwave.GetAllLevels(dd, clsZwave.eWaitOrNot.DoNotWait)
                    Else
                        Dim dparent As Scheduler.Classes.DeviceClass = Nothing
                        Try
                            dparent = ZWave_Utils.Get_ZWave_Parent(dd)
                        Catch ex As Exception
                            dparent = Nothing
                        End Try
                        gZwave.GetAllLevels_Process(dparent.zwave_nodeid, clsZwave.eWaitOrNot.DoNotWait, dd.ZWave_CommandClass, dd.ZWave_CommandClass_Instance, dd)
                    End If
                    Exit Sub
                ' zwave_action_string may hold parts joined by [//]. With exactly two parts, both
                ' go to NodeList_ClassMatch for the SwitchAll class; otherwise the first part is
                ' paired with All. X[//]Y matches X and Y, while X[//]Y[//]Z matches only X and
                ' All. An empty string matches All and All and passes True as the last argument.
                ' An empty or Nothing match sends nothing. A Nothing string is replaced by an
                ' empty one on the action object itself.
                Case 1
                    Dim onoff As String = ""
                    If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                    If eva.zwave_action_string.Trim <> "" Then
                        Dim parr() As String = Split(eva.zwave_action_string, "[//]")
                        If parr.Length = 2 Then
                            onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.SwitchAll, parr(0), parr(1))
                        Else
                            onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.SwitchAll, parr(0), "All")
                        End If
                        If onoff Is Nothing Then
                            onoff = ""
                        End If
                        If onoff.Length > 0 Then
                            gZwave.Set_SwitchAll_Real(onoff, True, False)
                        End If
                    Else
                        onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.SwitchAll, "All", "All")
                        If Not String.IsNullOrEmpty(onoff) Then
                            If onoff.Length > 0 Then
                                gZwave.Set_SwitchAll_Real(onoff, True, True)
                            End If
                        End If
                    End If
                ' Same selection as case 1, but Set_SwitchAll_Real receives False as its second
                ' argument.
                Case 2
                    Dim onoff As String = ""
                    If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                    If eva.zwave_action_string.Trim <> "" Then
                        Dim parr() As String = Split(eva.zwave_action_string, "[//]")
                        If parr.Length = 2 Then
                            onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.SwitchAll, parr(0), parr(1))
                        Else
                            onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.SwitchAll, parr(0), "All")
                        End If
                        If onoff Is Nothing Then
                            onoff = ""
                        End If
                        If onoff.Length > 0 Then
                            gZwave.Set_SwitchAll_Real(onoff, False, False)
                        End If
                    Else
                        onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.SwitchAll, "All", "All")
                        If Not String.IsNullOrEmpty(onoff) Then
                            If onoff.Length > 0 Then
                                gZwave.Set_SwitchAll_Real(onoff, False, True)
                            End If
                        End If
                    End If
                ' With a device found, the device must be a scene controller button, and its scene
                ' type decides what happens. Type 0 is reported as undeterminable, and any other
                ' type outside 1 to 4 reports missing event data. Types 1 to 4 run the controller
                ' scene, with True for subtype 3 and False for 4. A device that is not a scene
                ' controller button gets no action and no message.
                Case 3, 4   'Cooper aspire scene
                    If dd Is Nothing = False Then
                        fDEBUG_ZW("Scene On/Off: Valid DVA")
                        If clsZwave.IsSceneControllerButton(dd) Then
                            fDEBUG_ZW("Scene On/Off: IsSceneController")
                            Dim scn As Global_Enums.ZWave_Scene_Type = GetDeviceZWaveSceneType(dd)
                            fDEBUG_ZW("Scene On/Off: SceneType=" & scn.ToString)
                            Select Case scn
                                Case 0 'unknown
                                    WriteMon("Warning", "Scene specified for Z-Wave Scene action is invalid: Type could not be determined.")
                                Case 1, 2, 3, 4 'Aspire
                                    Dim controller_return_value As Integer
                                    controller_return_value = 0
                                    fDEBUG_ZW("Scene On/Off: Execute Controller Scene")
                                    Dim controller_scene_success As Boolean = False

                                    ' A nonzero return value or a False result is logged as a
                                    ' warning, but the device status is still updated below.
                                    controller_scene_success = ZWave_Utils.Execute_ZWave_Controller_Scene(dd, IIf(eva.zwave_action_subtype = 3, True, False), CLng(5), controller_return_value, False)

                                    If controller_return_value <> 0 Or controller_scene_success = False Then
                                        WriteMon("Warning", "Executing Controller scene for " & Global_Utils.DeviceName(dd) & " was unsuccessful - return is " & controller_return_value.ToString)
                                    End If

                                    'Set the status of this device since 'ON' can represent multiple buttons, 'OFF' represents all off.
                                    If eva.zwave_action_subtype = 3 Then
                                        ' Subtype 3 stores status 2 with value 100, and subtype 4
                                        ' stores status 3 with value 0. Both commit at once,
                                        ' whatever the controller answered.
                                        Global_Utils.UpdateValueStatusArray(dd.hc, dd.dc, 2, 100, 0, True)
                                    Else
                                        Global_Utils.UpdateValueStatusArray(dd.hc, dd.dc, 3, 0, 0, True)
                                    End If
                                    Global_Utils.CommitDeviceStatusNow()

                                Case Else
                                    WriteMon("Warning", "Could not execute Controller scene for " & Global_Utils.DeviceName(dd) & ": Information is missing in the event data.")
                            End Select
                        End If
                    Else
                        ' Without a device, zwave_action_string names a saved scene, looked up
                        ' with GetZWaveScene, and a lookup that throws counts as not found. An
                        ' empty string, an unknown scene and a failed run each log their own
                        ' warning.
                        fDEBUG_ZW("Scene On/Off: No DVA")
                        If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                        If eva.zwave_action_string.Trim <> "" Then
                            Dim scn As clsZWScene = Nothing
                            Try
                                scn = Global_Utils.GetZWaveScene(eva.zwave_action_string)
                            Catch ex As Exception
                                scn = Nothing
                            End Try
                            If scn Is Nothing = False Then
                                fDEBUG_ZW("Scene On/Off: Got a Scene, Execute Saved Scene")
                                Dim scene_success As Boolean = False

                                scene_success = ZWave_Utils.Execute_ZWave_Saved_Scene(scn, IIf(eva.zwave_action_subtype = 3, True, False), CLng(5), False)

                                If scene_success = False Then
                                    WriteMon("Warning", "Failed to execute saved/Aspire scene: " & eva.zwave_action_string & ", Unknown error - please check the log for more details.")
                                End If
                            Else
                                WriteMon("Warning", "Could not activate Aspire or Saved Scene: " & eva.zwave_action_string & ", Could not find the saved scene.")
                            End If
                        Else
                            WriteMon("Warning", "Could not activate Aspire or Saved Scene: Could not find the saved scene, event data is empty.")
                        End If
                    End If
                ' zwave_action_int selects all LEDs when it is less than 1, or one LED numbered
                ' from 1. Nothing happens unless the node supports command class &H87. A scene
                ' controller has its current indicator read and changed bit by bit, while any
                ' other node is given a plain level. A negative read is reported and nothing is
                ' written.
                Case 100, 101   'Cooper AspireRF Controller SCENE LED via CC0x87 - NOT ROUTINE IN NORMAL ZWAVE OPERATION
                    Dim onoff As Integer
                    If dd Is Nothing Then
                        WriteMon("Warning", "Could not find the device referenced for Cooper AspireRF Controller LED operation - event action was not carried out.")
                    Else
                        If eva.zwave_action_int < 1 Then
                            If gZwave.NodeSupportsClass(dd, &H87) Then
                                If clsZwave.IsCooperSceneController(dd) Then
                                    onoff = gZwave.Get_Indicator_Real(dd.zwave_nodeid, clsZwave.eWaitOrNot.Wait)
                                    If onoff < 0 Then
                                        WriteMon("Warning", "LED Indicator action for " & DeviceName(dd) & " in event " & ev.Name & " could not be completed because the current state of the indicator could not be determined.")
                                    Else
                                        ' For all LEDs, subtype 100 sets the low five bits (&H1F)
                                        ' and 101 clears them, leaving higher bits as read. For
                                        ' on, a read of 4 becomes 31. For off, 36 becomes 32.
                                        If eva.zwave_action_subtype = 100 Then
                                            onoff = onoff Or &H1F
                                        Else
                                            onoff = onoff And Not &H1F
                                        End If
                                        gZwave.Set_Indicator_Real(dd.zwave_nodeid, onoff)
                                        ' After writing, associated devices of command class 45
                                        ' are marked on (status 2, value 100) or off (status 3,
                                        ' value 0) through ChangeDeviceStatus_NoTrigger. Only
                                        ' devices whose status differs are changed.
                                        Dim dev_assoc() As Scheduler.Classes.DeviceClass = Nothing
                                        Try
                                            dev_assoc = clsZwave.Find_Associated_Devices(dd.zwave_nodeid, dd)
                                        Catch ex As Exception
                                            dev_assoc = Nothing
                                        End Try
                                        If dev_assoc Is Nothing = False Then
                                            If dev_assoc.Length > 0 Then
                                                For Each d1 As Scheduler.Classes.DeviceClass In dev_assoc
                                                    If d1.ZWave_CommandClass = 45 Then 'scene - set the buttons
                                                        If eva.zwave_action_subtype = 100 Then
                                                            If GetDeviceStatus(d1.hc, d1.dc) <> 2 Then 'on
                                                                UpdateValueStatusArray(d1.hc, d1.dc, 2, 100, 0)
                                                                ChangeDeviceStatus_NoTrigger(d1)
                                                            End If
                                                        Else
                                                            If GetDeviceStatus(d1.hc, d1.dc) <> 3 Then 'off
                                                                UpdateValueStatusArray(d1.hc, d1.dc, 3, 0, 0)
                                                                ChangeDeviceStatus_NoTrigger(d1)
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                Else
                                    ' For a node that is not a scene controller, on uses the
                                    ' number in zwave_action_string, and a value of 0 or an
                                    ' unparseable one becomes 99. Off uses 0. The device's own
                                    ' status is then set to off, or to on with value 99, when it
                                    ' differs.
                                    If eva.zwave_action_subtype = 100 Then
                                        If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                                        Try
                                            onoff = Val(eva.zwave_action_string.Trim)
                                        Catch ex As Exception
                                            onoff = 99
                                        End Try
                                        If onoff = 0 Then onoff = 99
                                    Else
                                        onoff = 0
                                    End If
                                    gZwave.Set_Indicator_Real(dd.zwave_nodeid, onoff)
                                    If onoff = 0 Then
                                        If GetDeviceStatus(dd.hc, dd.dc) <> 3 Then 'off
                                            UpdateValueStatusArray(dd.hc, dd.dc, 3, 0, 0)
                                            ChangeDeviceStatus_NoTrigger(dd)
                                        End If
                                    Else
                                        If GetDeviceStatus(dd.hc, dd.dc) <> 2 Then 'on
                                            UpdateValueStatusArray(dd.hc, dd.dc, 2, 99, 0)
                                            ChangeDeviceStatus_NoTrigger(dd)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            If gZwave.NodeSupportsClass(dd, &H87) Then
                                If clsZwave.IsCooperSceneController(dd) Then
                                    onoff = gZwave.Get_Indicator_Real(dd.zwave_nodeid, clsZwave.eWaitOrNot.Wait)
                                    If onoff < 0 Then
                                        WriteMon("Warning", "LED Indicator action for " & DeviceName(dd) & " in event " & ev.Name & " could not be completed because the current state of the indicator could not be determined.")
                                    Else
                                        ' For one LED, the mask is 2 raised to zwave_action_int
                                        ' minus 1, so LED 3 gives 4 and only that bit changes.
                                        ' From LED 17 on, the value (65536) overflows UInt16, and
                                        ' the Catch turns it into a mask of 0, leaving the
                                        ' indicator as read.
                                        Dim mask_int As UInt16
                                        Try
                                            mask_int = 2 ^ (eva.zwave_action_int - 1)
                                        Catch ex As Exception
                                            mask_int = 0
                                        End Try
                                        If eva.zwave_action_subtype = 100 Then
                                            onoff = onoff Or mask_int
                                        Else
                                            onoff = onoff And Not mask_int
                                        End If
                                        gZwave.Set_Indicator_Real(dd.zwave_nodeid, onoff)
                                        Dim dev_assoc() As Scheduler.Classes.DeviceClass = Nothing
                                        Try
                                            dev_assoc = clsZwave.Find_Associated_Devices(dd.zwave_nodeid, dd)
                                        Catch ex As Exception
                                            dev_assoc = Nothing
                                        End Try
                                        If dev_assoc Is Nothing = False Then
                                            If dev_assoc.Length > 0 Then
                                                For Each d1 As Scheduler.Classes.DeviceClass In dev_assoc
                                                    If d1.ZWave_CommandClass = 45 Then 'scene - set the buttons
                                                        ' Only the associated scene-button device whose
                                                        ' zwave_scene_button equals the chosen LED number is
                                                        ' updated.
                                                        If d1.zwave_scene_button = eva.zwave_action_int Then
                                                            If eva.zwave_action_subtype = 100 Then
                                                                If GetDeviceStatus(d1.hc, d1.dc) <> 2 Then 'on
                                                                    UpdateValueStatusArray(d1.hc, d1.dc, 2, 100, 0)
                                                                    ChangeDeviceStatus_NoTrigger(d1)
                                                                End If
                                                            Else
                                                                If GetDeviceStatus(d1.hc, d1.dc) <> 3 Then 'off
                                                                    UpdateValueStatusArray(d1.hc, d1.dc, 3, 0, 0)
                                                                    ChangeDeviceStatus_NoTrigger(d1)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                Else
                                    ' A node that is not a scene controller is handled as in the
                                    ' all-LED branch, ignoring the LED number.
                                    If eva.zwave_action_subtype = 100 Then
                                        If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                                        Try
                                            onoff = Val(eva.zwave_action_string.Trim)
                                        Catch ex As Exception
                                            onoff = 99
                                        End Try
                                        If onoff = 0 Then onoff = 99
                                    Else
                                        onoff = 0
                                    End If
                                    gZwave.Set_Indicator_Real(dd.zwave_nodeid, onoff)
                                    If onoff = 0 Then
                                        If GetDeviceStatus(dd.hc, dd.dc) <> 3 Then 'off
                                            UpdateValueStatusArray(dd.hc, dd.dc, 3, 0, 0)
                                            ChangeDeviceStatus_NoTrigger(dd)
                                        End If
                                    Else
                                        If GetDeviceStatus(dd.hc, dd.dc) <> 2 Then 'on
                                            UpdateValueStatusArray(dd.hc, dd.dc, 2, 99, 0)
                                            ChangeDeviceStatus_NoTrigger(dd)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                ' Alarm reports use the same [//] selection as cases 1 and 2, against the
                ' AlarmReport class. Case 102 passes True as the second argument of
                ' Send_Alarm_Report_Real, and the third argument is True only for the empty-string
                ' All case.
                Case 102    'set alarm nodes to on
                    Dim onoff As String = ""
                    If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                    If eva.zwave_action_string.Trim <> "" Then
                        Dim parr() As String = Split(eva.zwave_action_string, "[//]")
                        If parr.Length = 2 Then
                            onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.AlarmReport, parr(0), parr(1))
                        Else
                            onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.AlarmReport, parr(0), "All")
                        End If
                        If onoff Is Nothing Then onoff = ""
                        If onoff.Length > 0 Then
                            gZwave.Send_Alarm_Report_Real(onoff, True, False)
                        End If
                    Else
                        onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.AlarmReport, "All", "All")
                        If onoff Is Nothing Then onoff = ""
                        If onoff.Length > 0 Then
                            gZwave.Send_Alarm_Report_Real(onoff, True, True)
                        End If
                    End If
                ' Counterpart of case 102, passing False as the second argument.
                Case 103    'set alarm nodes to off
                    Dim onoff As String = ""
                    If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                    If eva.zwave_action_string.Trim <> "" Then
                        Dim parr() As String = Split(eva.zwave_action_string, "[//]")
                        If parr.Length = 2 Then
                            onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.AlarmReport, parr(0), parr(1))
                        Else
                            onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.AlarmReport, parr(0), "All")
                        End If
                        If onoff Is Nothing Then onoff = ""
                        If onoff.Length > 0 Then
                            gZwave.Send_Alarm_Report_Real(onoff, False, False)
                        End If
                    Else
                        onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.AlarmReport, "All", "All")
                        If onoff Is Nothing Then onoff = ""
                        If onoff.Length > 0 Then
                            gZwave.Send_Alarm_Report_Real(onoff, False, True)
                        End If
                    End If
                ' Protection uses the same [//] selection against the Protection class, with
                ' zwave_action_int as the value. Any value above 2 is replaced by 0, so 3 sends 0
                ' while 1 is kept. Values below 0 pass through unchanged.
                Case 5
                    Dim onoff As String = ""
                    If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                    If eva.zwave_action_string.Trim <> "" Then
                        Dim parr() As String = Split(eva.zwave_action_string, "[//]")
                        If parr.Length = 2 Then
                            onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.Protection, parr(0), parr(1))
                        Else
                            onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.Protection, parr(0), "All")
                        End If
                        If onoff Is Nothing Then onoff = ""
                        If onoff.Length > 0 Then
                            Dim protval As Integer = eva.zwave_action_int
                            If protval > 2 Then protval = 0
                            gZwave.Set_Protection_Real(onoff, protval, False)
                        End If
                    Else
                        onoff = Global_Utils.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.Protection, "All", "All")
                        If onoff Is Nothing Then onoff = ""
                        If onoff.Length > 0 Then
                            Dim protval As Integer = eva.zwave_action_int
                            If protval > 2 Then protval = 0
                            gZwave.Set_Protection_Real(onoff, protval, True)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' The exception report includes the device name only when a device was resolved before
            ' the failure.
            If dd Is Nothing = False Then
                fDEBUG_ZW("Exception in Z-Wave Event Action for event " & evname & ", action=" & eva.zwave_action_subtype.ToString & " for device " & Global_Utils.DeviceName(dd) & " (" & Erl.ToString & "): " & ex.Message)
                WriteMon("Z-Wave Error", "Exception in Z-Wave Event Action for event " & evname & ", action=" & eva.zwave_action_subtype.ToString & " for device " & Global_Utils.DeviceName(dd) & " (" & Erl.ToString & "): " & ex.Message)
            Else
                fDEBUG_ZW("Exception in Z-Wave Event Action for event " & evname & ", action=" & eva.zwave_action_subtype.ToString & " (" & Erl.ToString & "): " & ex.Message)
                WriteMon("Z-Wave Error", "Exception in Z-Wave Event Action for event " & evname & ", action=" & eva.zwave_action_subtype.ToString & " (" & Erl.ToString & "): " & ex.Message)
            End If
        End Try
    End Sub

#End Region

End Module
