' Builds the HTML for one table row that describes a single event action, choosing the markup from
' the action's type. FormatAction opens a row and appends a label cell, which AddLink turns into a
' link when a link target is given. It then appends a detail cell filled from the action's fields
' and closes the row. Referenced events and devices are looked up in EventListSL and DeviceListSL
' under keys formed as "K" plus the reference, and most failed lookups are written into the text
' as a not-found message. Global settings such as the default mail recipient, the location labels
' and the plugin interface gHSPI shape parts of the text, and any exception is logged through
' WriteMon while the partly built markup is still returned.
Imports System.Web
Imports Scheduler.Classes


#Region "Remove_this_when_over8k_event_Is_fixed"
Partial Module Web_UI_Events
    ''' <summary>
    ''' Returns the row markup as a string. A non-empty lnk wraps each action's label in a link
    ''' through AddLink, and an empty lnk leaves the label as plain bold text. From ev, the event
    ''' that owns the action, only misc2 (for Run Event actions) and Name (for error logging) are
    ''' read. eva can be changed: several Z-Wave branches replace a Nothing zwave_action_string with
    ''' a default, and that value stays on the action object after the call.
    ''' </summary>
    Public Function FormatAction(ByRef eva As EventActionClass, ByVal lnk As String, ByRef ev As EventClass) As String
        ' this function returns a table row describing the given action, along with a link to the action

        Dim ir As String = ""
        ' d, name and i are shared by branches below: d holds the device being described, name
        ' holds a looked-up value name, and i serves both as the device loop index and, in the
        ' plugin branch, as the position of a Chr(4) separator.
        Dim d As DeviceClass = Nothing
        Dim name As String = ""
        Dim i As Integer
        ' All markup builds up here. The result is read from it after the Try block, so a partly
        ' built row is still returned when an exception is caught.
        Dim sb As New Text.StringBuilder

        FormatAction = ""

        Try
            ' The row is opened before the type switch and closed after it, so an action_type that
            ' matches no Case still produces an empty <tr></tr> line.
            sb.Append("<tr>")
            Select Case eva.action_type

                ' Each Case follows the same two-cell pattern. It starts a label cell with
                ' HTML_StartCellW, whose text goes through AddLink only when lnk is non-empty,
                ' then starts a detail cell with HTML_StartCell and fills it from the action's
                ' fields. Dial and disconnect both show dial_connection_name as the detail and
                ' differ only in the label.
                Case action_type_value.ACT_DIALCON
                    sb.Append(HTML_StartCellW("tablecelldial", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddLink(lnk, "<b>Dial&nbsp;Internet:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append("<b>Dial&nbsp;Internet:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecelldial", 1, 2, False, 0))
                    sb.Append(eva.dial_connection_name)
                    sb.Append("</td>")

                Case action_type_value.ACT_DISCON
                    sb.Append(HTML_StartCellW("tablecelldial", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddLink(lnk, "<b>Disconnect&nbsp;from&nbsp;Internet:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append("<b>Disconnect&nbsp;from&nbsp;Internet:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecelldial", 1, 2, False, 0))
                    sb.Append(eva.dial_connection_name)
                    sb.Append("</td>")

                ' Phone Control labels get nine leading AddNBSP spaces in both the linked and
                ' unlinked forms, so the padding does not depend on lnk.
                Case action_type_value.ACT_PHONE_CONTROL
                    sb.Append(HTML_StartCellW("tablecellphone", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddNBSP(9))
                        sb.Append(AddLink(lnk, "<b>Phone Control:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append(AddNBSP(9) & "<b>Phone Control:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellphone", 1, 2, False, 0))
                    ' Only the four listed phone_action values add text. Any other value leaves
                    ' the detail cell without content.
                    Select Case eva.phone_action
                        Case phone_action_values.PHONE_CONTROL_SET_RINGS
                            sb.Append("Set number of rings to answer to " & eva.phone_ring_count)

                        Case phone_action_values.PHONE_CONTROL_SET_GREETING
                            sb.Append("Set greeting to: <br>" & eva.phone_greeting)

                        Case phone_action_values.PHONE_CONTROL_DIAL
                            sb.Append("Dial number: " & eva.phone_dial_number)
                            ' The "And speak" line is added only when phone_dial_speak is
                            ' non-empty, so a dial action with no spoken text shows just the
                            ' number.
                            If eva.phone_dial_speak <> "" Then sb.Append("<br>And speak: " & eva.phone_dial_speak)

                        Case phone_action_values.PHONE_CONTROL_RING
                            sb.Append("Ring internal phones")
                            sb.Append("<br>Timeout: " & eva.phone_ring_timeout)
                            sb.Append("<br>Ring ON time: " & eva.phone_ring_on_time & " Ring OFF time: " & eva.phone_ring_off_time)
                            sb.Append("<br>Speak: " & eva.phone_ring_speak)

                    End Select

                Case action_type_value.ACT_IR
                    sb.Append(HTML_StartCellW("tablecellir", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddNBSP(9))
                        sb.Append(AddLink(lnk, "<b>Send Infrared:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append(AddNBSP(9) & "<b>Send Infrared:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellir", 1, 2, False, 0))
                    ' The IR string is reformatted for display only. Each ", " first collapses to
                    ' "," and then every comma gains exactly one space, so "A,B, C" becomes "A, B,
                    ' C". Every bracket pair is then wrapped in a bold dark-red font. eva.infrared
                    ' itself is not changed.
                    ir = eva.infrared
                    ir = Replace(ir, ", ", ",")
                    ir = Replace(ir, ",", ", ")
                    ir = Replace(ir, "[", "<b><font color=""#800000"">[")
                    ir = Replace(ir, "]", "]</font></b>")
                    sb.Append(ir)
                    sb.Append("</td>")

                    ' The length test reads the raw eva.infrared, not the formatted ir, so the
                    ' added spaces and font tags do not count. A 255-character string adds the
                    ' extra warning row after the detail cell, while a 254-character string does
                    ' not.
                    If Len(eva.infrared) > 254 Then
                        sb.Append("<tr>")
                        sb.Append(HTML_StartCell("tablecellir", 2, 3, False, 0))
                        sb.Append("<b>" & HTML_StartFont("#FF0000"))
                        sb.Append("The IR signal string is too long (limit 255) and will be truncated when this event is saved.<br>")
                        sb.Append("Please shorten the string or add another Send IR Signal action to this event.")
                        sb.Append("</font></b>")
                        sb.Append("</td>")
                        sb.Append("</tr>" & vbCrLf)
                    End If

                Case action_type_value.ACT_APP

                    ' The Launch Application label has no leading padding, unlike the phone and IR
                    ' labels.
                    sb.Append(HTML_StartCellW("tablecellapp", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddLink(lnk, "<b>Launch&nbsp;Application:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append("<b>Launch&nbsp;Application:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellapp", 1, 2, False, 0))
                    sb.Append(eva.launch_application)
                    sb.Append(" ")
                    ' Only the parameters are HTML-encoded, so a parameter such as a<b shows as
                    ' literal text. launch_application is appended exactly as stored.
                    sb.Append(System.Web.HttpUtility.HtmlEncode(eva.launch_application_params))
                    sb.Append("</td>")

                ' Action types 17 to 20 are matched by number and render the Pause, UnPause, Mute
                ' and UnMute Audio rows. All four use speak_string as the detail and add an "At:"
                ' line with audio_host.
                Case 17
                    sb.Append(HTML_StartCellW("tablecellpauseaudio", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddLink(lnk, "<b>Pause&nbsp;Audio</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append("<b>Pause Audio</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellspeak", 1, 2, False, 0))
                    sb.Append(eva.speak_string)
                    ' The Trim means a host made only of spaces counts as empty, so no "At:" line
                    ' is written for it.
                    If Len(Trim(eva.audio_host)) > 0 Then
                        sb.Append("<br><B>At:</B>")
                        sb.Append(eva.audio_host)
                    End If
                    sb.Append("</td>")

                Case 18
                    sb.Append(HTML_StartCellW("tablecellpauseaudio", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddLink(lnk, "<b>UnPause&nbsp;Audio</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append("<b>UnPause Audio</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellspeak", 1, 2, False, 0))
                    sb.Append(eva.speak_string)
                    If Len(Trim(eva.audio_host)) > 0 Then
                        sb.Append("<br><B>At:</B>")
                        sb.Append(eva.audio_host)
                    End If
                    sb.Append("</td>")

                Case 19
                    sb.Append(HTML_StartCellW("tablecellmuteaudio", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddLink(lnk, "<b>Mute&nbsp;Audio</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append("<b>Mute Audio</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellspeak", 1, 2, False, 0))
                    sb.Append(eva.speak_string)
                    If Len(Trim(eva.audio_host)) > 0 Then
                        sb.Append("<br><B>At:</B>")
                        sb.Append(eva.audio_host)
                    End If
                    sb.Append("</td>")

                Case 20
                    sb.Append(HTML_StartCellW("tablecellmuteaudio", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddLink(lnk, "<b>UnMute&nbsp;Audio</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append("<b>UnMute Audio</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellspeak", 1, 2, False, 0))
                    sb.Append(eva.speak_string)
                    If Len(Trim(eva.audio_host)) > 0 Then
                        sb.Append("<br><B>At:</B>")
                        sb.Append(eva.audio_host)
                    End If
                    sb.Append("</td>")

                Case action_type_value.ACT_EVENT

                    sb.Append(HTML_StartCellW("tablecellevent", 1, 160, 1, True, False))
                    ' trigger_type starts as TYPE_MANUAL. When the referenced event cannot be
                    ' found, the "(Check Conditions)" wording below can therefore never be chosen.
                    Dim trigger_type As trigger_type_values = trigger_type_values.TYPE_MANUAL
                    Dim evs As EventClass = Nothing
                    ' The key is "K" followed by run_event_ref. A failed lookup or cast is caught
                    ' and leaves evs as Nothing, which later prints "(Event Not Found)" in the
                    ' detail cell.
                    Try
                        evs = CType(EventListSL("K" & eva.run_event_ref), EventClass)
                    Catch ex As Exception
                        evs = Nothing
                    End Try
                    If evs IsNot Nothing Then
                        ' The target event's ev_abs_time is the value compared with TYPE_MANUAL
                        ' when choosing the label below.
                        trigger_type = evs.ev_abs_time
                    End If
                    If lnk <> "" Then
                        sb.Append(AddNBSP(13))
                        ' The longer label is used only when bit value 4 is set in the owning
                        ' event's misc2 and the target's value is not TYPE_MANUAL. For example,
                        ' misc2 = 5 gives 5 And 4 = 4, while misc2 = 3 gives 0 and the plain "Run
                        ' Event:" label. The unlinked form below applies the same test.
                        If (ev.misc2 And 4) = 4 And trigger_type <> trigger_type_values.TYPE_MANUAL Then
                            sb.Append(AddLink(lnk, "<b>Run&nbsp;Event&nbsp;(Check&nbsp;Conditions):</b>", Nothing, 0, 0, ""))
                        Else
                            sb.Append(AddLink(lnk, "<b>Run&nbsp;Event:</b>", Nothing, 0, 0, ""))
                        End If
                    Else
                        If (ev.misc2 And 4) = 4 And trigger_type <> trigger_type_values.TYPE_MANUAL Then
                            sb.Append(AddNBSP(13) & "<b>Run&nbsp;Event&nbsp;(Check&nbsp;Conditions):</b>")
                        Else
                            sb.Append(AddNBSP(13) & "<b>Run&nbsp;Event:</b>")
                        End If

                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellevent", 1, 2, False, 0))
                    If evs Is Nothing Then
                        sb.Append("(Event Not Found)")
                    Else
                        sb.Append(evs.Name)
                    End If

                    ' A delay is shown only if at least one of hours, minutes and seconds is
                    ' non-zero. Format pads each part to two digits, so 1 h 5 min 0 s prints "
                    ' Delay: 01:05:00".
                    If eva.delay_hours <> 0 Or eva.delay_minutes <> 0 Or eva.delay_seconds <> 0 Then
                        sb.Append(" Delay: " & Format(eva.delay_hours, "00") & ":" & Format(eva.delay_minutes, "00") & ":" & Format(eva.delay_seconds, "00"))
                    End If

                    sb.Append("</td>")

                Case action_type_value.ACT_REMOVEDELAY ' remove delayed event

                    sb.Append(HTML_StartCellW("tablecellremovedelayev", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddLink(lnk, "<b>Remove&nbsp;Delayed Event&nbsp;Trigger&nbsp;for:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append("<b>Remove&nbsp;Delayed Event&nbsp;Trigger&nbsp;for:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellremovedelayev", 1, 2, False, 0))
                    ' The Catch writes "(Event Not Found)" in place of the name in two cases: the
                    ' lookup throws, or it returns Nothing and reading evt.Name then throws.
                    Try
                        Dim evt As EventClass = CType(EventListSL("K" & eva.run_event_ref), EventClass)
                        sb.Append(evt.Name)
                    Catch ex As Exception
                        sb.Append("(Event Not Found)")
                    End Try
                    sb.Append("</td>")

                Case action_type_value.ACT_EVENTCANCEL ' event cancel
                    sb.Append(HTML_StartCellW("tablecellevcancel", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddNBSP(10))
                        sb.Append(AddLink(lnk, "<b>Cancel&nbsp;Event:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append(AddNBSP(10) & "<b>Cancel&nbsp;Event:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellevcancel", 1, 2, False, 0))
                    ' The single name "*" is shown as cancelling all events. Any other value,
                    ' including an empty one, is shown as stored.
                    If eva.cancel_event_name = "*" Then
                        sb.Append("Cancel ALL Events")
                    Else
                        sb.Append(eva.cancel_event_name)
                    End If
                    sb.Append("</td>")

                Case action_type_value.ACT_WAIT
                    sb.Append(HTML_StartCellW("tablecellwait", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddNBSP(18))
                        sb.Append(AddLink(lnk, "<b>Wait:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append(AddNBSP(18) & "<b>Wait:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellwait", 1, 2, False, 0))
                    ' A total of zero across minutes, milliseconds and seconds shows a prompt
                    ' instead of a duration. The three parts below are then all skipped, because
                    ' each needs a positive value.
                    If eva.wait_minutes + eva.wait_ms + eva.wait_seconds = 0 Then
                        sb.Append(" No wait time specified.  Please enter a value.")
                    End If
                    ' Minutes, seconds and milliseconds are joined with commas, and each part is
                    ' made singular or plural. Traced example: 2 min, 0 s and 500 ms gives "2
                    ' minutes, 0 seconds, 500 milliseconds", because a zero seconds value is still
                    ' printed once minutes are present.
                    If eva.wait_minutes > 0 Then
                        If eva.wait_minutes > 1 Then
                            sb.Append(eva.wait_minutes & " minutes")
                        Else
                            sb.Append(eva.wait_minutes & " minute")
                        End If
                        If eva.wait_ms + eva.wait_seconds > 0 Then sb.Append(", ")
                    End If
                    If eva.wait_seconds + eva.wait_ms > 0 Then
                        ' This empty branch drops the seconds part when both minutes and seconds
                        ' are zero. A wait of 0 min, 0 s, 1 ms therefore shows only " 1
                        ' millisecond".
                        If eva.wait_minutes = 0 And eva.wait_seconds = 0 Then

                        Else
                            If eva.wait_seconds = 1 Then
                                sb.Append("1 second")
                            Else
                                sb.Append(eva.wait_seconds & " seconds")
                            End If
                            If eva.wait_ms > 0 Then sb.Append(", ")
                        End If
                    End If
                    If eva.wait_ms > 0 Then
                        If eva.wait_ms = 1 Then
                            sb.Append(" 1 millisecond")
                        Else
                            sb.Append(eva.wait_ms & " milliseconds")
                        End If
                    End If
                    sb.Append("</td>")

                Case action_type_value.ACT_SCRIPT

                    sb.Append(HTML_StartCellW("tablecellscript", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddNBSP(12))
                        sb.Append(AddLink(lnk, "<b>Run&nbsp;script:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append(AddNBSP(12) & "<b>Run&nbsp;script:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellscript", 1, 2, False, 0))
                    sb.Append(eva.script)
                    sb.Append("</td>")

                Case action_type_value.ACT_EMAIL

                    ' The Send Email label is padded by nine spaces in both forms.
                    sb.Append(HTML_StartCellW("tablecellemail", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddNBSP(9))
                        sb.Append(AddLink(lnk, "<b>Send&nbsp;Email</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append(AddNBSP(9) & "<b>Send&nbsp;Email</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellemail", 1, 2, False, 0))
                    sb.Append("<b>To:</b>&nbsp;")
                    ' A blank or whitespace-only email_to is shown as the global default recipient
                    ' gSMTPTo. Otherwise email_to is shown untrimmed.
                    If Len(eva.email_to.Trim()) = 0 Then
                        sb.Append(gSMTPTo)
                    Else
                        sb.Append(eva.email_to)
                    End If


                    ' The Subj line appears only when the action's subject or the global default
                    ' subject is non-blank after trimming. The action's own subject takes
                    ' precedence, and whichever is used is shown trimmed.
                    If Len(eva.email_subject.Trim()) + Len(gSMTPDefSubj.Trim()) > 0 Then
                        sb.Append("<br>" & vbCrLf)
                        sb.Append("<b>Subj:</b>&nbsp;")
                        If Len(eva.email_subject.Trim()) > 0 Then
                            sb.Append(eva.email_subject.Trim())
                        Else
                            sb.Append(gSMTPDefSubj.Trim())
                        End If
                    End If


                    sb.Append("</td>")

                Case action_type_value.ACT_WAV

                    sb.Append(HTML_StartCellW("tablecellwav", 1, 160, 1, True, False))
                    ' audio_wait chooses between the wait and background labels. Only the wait
                    ' label gets five leading spaces.
                    If eva.audio_wait Then
                        If lnk <> "" Then
                            sb.Append(AddNBSP(5))
                            sb.Append(AddLink(lnk, "<b>Play&nbsp;WAV&nbsp;and&nbsp;wait:</b>", Nothing, 0, 0, ""))
                        Else
                            sb.Append(AddNBSP(5) & "<b>Play&nbsp;WAV&nbsp;and&nbsp;wait:</b>")
                        End If
                    Else
                        If lnk <> "" Then
                            sb.Append(AddLink(lnk, "<b>Play&nbsp;WAV&nbsp;in&nbsp;background:</b>", Nothing, 0, 0, ""))
                        Else
                            sb.Append("<b>Play&nbsp;WAV&nbsp;in&nbsp;background:</b>")
                        End If


                    End If


                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellwav", 1, 2, False, 0))
                    sb.Append(eva.wave_file)
                    sb.Append("</td>")

                Case action_type_value.ACT_THERMOSTAT

                    sb.Append(HTML_StartCellW("tablecelltherm", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddNBSP(12))
                        sb.Append(AddLink(lnk, "<b>Thermostat:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append(AddNBSP(12) & "<b>Thermostat:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecelltherm", 1, 2, False, 0))
                    ' Each thermostat action maps to fixed text. Only the two set-point actions
                    ' include a number, taken from therm_cool_setpoint or therm_heat_setpoint. A
                    ' therm_action outside the listed values leaves the detail cell empty.
                    Select Case eva.therm_action
                        Case action_thermostat_value.THERMOSTAT_COOLSP_DOWN
                            sb.Append("Lower cool setpoint by 1")

                        Case action_thermostat_value.THERMOSTAT_HEATSP_DOWN
                            sb.Append("Lower heat setpoint by 1")

                        Case action_thermostat_value.THERMOSTAT_COOLSP_UP
                            sb.Append("Raise cool setpoint by 1")

                        Case action_thermostat_value.THERMOSTAT_HEATSP_UP
                            sb.Append("Raise heat setpoint by 1")

                        Case action_thermostat_value.THERMOSTAT_SET_OFF
                            sb.Append("Set mode to Off")

                        Case action_thermostat_value.THERMOSTAT_SET_FAN_AUTO
                            sb.Append("Set fan to Auto")

                        Case action_thermostat_value.THERMOSTAT_SET_FAN_ON
                            sb.Append("Set fan On")

                        Case action_thermostat_value.THERMOSTAT_SET_MODE_AUTO
                            sb.Append("Set mode to Auto")

                        Case action_thermostat_value.THERMOSTAT_SET_MODE_COOL
                            sb.Append("Set mode to Cool")

                        Case action_thermostat_value.THERMOSTAT_SET_MODE_HEAT
                            sb.Append("Set mode to Heat")

                        Case action_thermostat_value.THERMOSTAT_SET_COOLSP
                            sb.Append("Set cool setpoint to " & eva.therm_cool_setpoint & " degrees")

                        Case action_thermostat_value.THERMOSTAT_SET_HEATSP
                            sb.Append("Set heat setpoint to " & eva.therm_heat_setpoint & " degrees")
                    End Select

                    sb.Append("</td>")

                Case action_type_value.ACT_SENDMESSAGE

                    sb.Append(HTML_StartCellW("tablecellmessage", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddNBSP(3))
                        sb.Append(AddLink(lnk, "<b>Send&nbsp;Message&nbsp;to&nbsp;Speaker&nbsp;Client:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append(AddNBSP(3) & "<b>Send&nbsp;Message&nbsp;to&nbsp;Speaker&nbsp;Client:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellmessage", 1, 2, False, 0))
                    ' speaker_message is appended as stored, followed by the same optional "At:"
                    ' host line used by the audio actions.
                    sb.Append(eva.speaker_message)

                    If Len(Trim(eva.audio_host)) > 0 Then
                        sb.Append("<br><B>At:</B>")
                        sb.Append(eva.audio_host)
                    End If

                    sb.Append("</td>")

                Case action_type_value.ACT_SPEAK

                    sb.Append(HTML_StartCellW("tablecellspeak", 1, 160, 1, True, False))
                    ' Like the WAV branch, audio_wait picks the label. The wait form gets eight
                    ' leading spaces and the background form three.
                    If eva.audio_wait Then
                        If lnk <> "" Then
                            sb.Append(AddNBSP(8))
                            sb.Append(AddLink(lnk, "<b>Speak&nbsp;and&nbsp;wait:</b>", Nothing, 0, 0, ""))
                        Else
                            sb.Append(AddNBSP(8) & "<b>Speak&nbsp;and&nbsp;wait:</b>")
                        End If
                    Else
                        If lnk <> "" Then
                            sb.Append(AddNBSP(3))
                            sb.Append(AddLink(lnk, "<b>Speak&nbsp;in&nbsp;background:</b>", Nothing, 0, 0, ""))
                        Else
                            sb.Append(AddNBSP(3) & "<b>Speak&nbsp;in&nbsp;background:</b>")
                        End If

                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecellspeak", 1, 2, False, 0))
                    sb.Append(eva.speak_string)
                    If Len(Trim(eva.audio_host)) > 0 Then
                        sb.Append("<br><B>At:</B>")
                        sb.Append(eva.audio_host)
                    End If
                    sb.Append("</td>")

                Case action_type_value.ACT_ZWAVECMD

                    sb.Append(HTML_StartCellW("tablecelldevice", 1, 160, 1, True, False))
                    If lnk <> "" Then
                        sb.Append(AddLink(lnk, "<b>Z-Wave&nbsp;Command:</b>", Nothing, 0, 0, ""))
                    Else
                        sb.Append("<b>Z-Wave&nbsp;Command:</b>")
                    End If
                    sb.Append("</td>")

                    sb.Append(HTML_StartCell("tablecelldevice", 1, 2, False, 0))
                    ' dv is looked up only when zwave_action_ref is positive. A zero or negative
                    ' reference, or a failed lookup, leaves dv as Nothing, and each subtype below
                    ' decides how to report that.
                    Dim dv As DeviceClass = Nothing
                    If eva.zwave_action_ref > 0 Then
                        Try
                            dv = CType(DeviceListSL("K" & eva.zwave_action_ref.ToString), DeviceClass)
                        Catch ex As Exception
                            dv = Nothing
                        End Try
                    End If
                    ' Only the listed zwave_action_subtype values add text. Any other subtype
                    ' leaves the detail cell empty apart from its closing tag.
                    Select Case eva.zwave_action_subtype
                        ' Subtypes 6 and 7 need a device and print "(Invalid or Missing Device)"
                        ' when dv is Nothing.
                        Case 6
                            If dv Is Nothing Then
                                sb.Append("<b>Poll Node: </b>(Invalid or Missing Device)")
                            Else
                                sb.Append("<b>Poll Node: </b>" & DeviceName(dv))
                            End If
                        Case 7
                            If dv Is Nothing Then
                                sb.Append("<b>Reset Meter Accumulated Data on: </b>(Invalid or Missing Device)")
                            Else
                                sb.Append("<b>Reset Meter Accumulated Data on: </b>" & DeviceName(dv))
                            End If

                        Case 1  'ZWAVE_ALLON
                            sb.Append("<b>Send Z-Wave ALL ON</b>")
                            ' A Nothing zwave_action_string is replaced with an empty string on
                            ' the action itself, so the Trim call that follows cannot fail. A
                            ' blank value then adds no location text.
                            If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                            If eva.zwave_action_string.Trim <> "" Then
                                ' The string holds up to two location values separated by "[//]".
                                ' With exactly two parts, bLocationFirst and bUseLocation2 decide
                                ' the order and whether the second location appears. For
                                ' "Kitchen[//]Upstairs" with both flags True, the text is
                                ' gLocLabel with "Kitchen", then gLocLabel2 with "Upstairs". Any
                                ' other part count prints only the first part, with no label.
                                Dim locarray() As String = Split(eva.zwave_action_string, "[//]")
                                If locarray.Length = 2 Then
                                    sb.Append(" to devices in ")
                                    If bLocationFirst Then
                                        sb.Append(gLocLabel & ":&nbsp;" & locarray(0))
                                        If bUseLocation2 Then
                                            sb.Append(", " & gLocLabel2 & ":&nbsp;" & locarray(1))
                                        End If
                                    Else
                                        If bUseLocation2 Then
                                            sb.Append(gLocLabel2 & ":&nbsp;" & locarray(1))
                                            sb.Append(", " & gLocLabel & ":&nbsp;" & locarray(0))
                                        Else
                                            sb.Append(gLocLabel & ":&nbsp;" & locarray(0))
                                        End If
                                    End If
                                Else
                                    sb.Append(" to devices in " & locarray(0))
                                End If
                            End If

                        Case 2  'ZWAVE_ALLOFF
                            ' ALL OFF builds its location suffix exactly as ALL ON does. Only the
                            ' heading text differs.
                            sb.Append("<b>Send Z-Wave ALL OFF</b>")
                            If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                            If eva.zwave_action_string.Trim <> "" Then
                                Dim locarray() As String = Split(eva.zwave_action_string, "[//]")
                                If locarray.Length = 2 Then
                                    sb.Append(" to devices in ")
                                    If bLocationFirst Then
                                        sb.Append(gLocLabel & ":&nbsp;" & locarray(0))
                                        If bUseLocation2 Then
                                            sb.Append(", " & gLocLabel2 & ":&nbsp;" & locarray(1))
                                        End If
                                    Else
                                        If bUseLocation2 Then
                                            sb.Append(gLocLabel2 & ":&nbsp;" & locarray(1))
                                            sb.Append(", " & gLocLabel & ":&nbsp;" & locarray(0))
                                        Else
                                            sb.Append(gLocLabel & ":&nbsp;" & locarray(0))
                                        End If
                                    End If
                                Else
                                    sb.Append(" to devices in " & locarray(0))
                                End If
                            End If

                        Case 3, 4
                            ' scene on/off
                            If dv IsNot Nothing Then
                                ' With a device present, text is produced only when
                                ' IsSceneControllerButton accepts the device; otherwise this
                                ' branch appends nothing. Throughout both scene subtypes, 3
                                ' selects the Activate wording and 4 the De-activate wording.
                                If clsZwave.IsSceneControllerButton(dv) Then
                                    Select Case GetDeviceZWaveSceneType(dv)
                                        Case Zwave_Scene_Type.SCENE_UNKNOWN
                                            sb.Append("Unknown Z-Wave Scene Type - Cannot Process")
                                        Case Zwave_Scene_Type.SCENE_MANUAL
                                            ' Only the first ":"-separated field of
                                            ' ZWave_Scene_Manual is shown. Split on an empty
                                            ' string still returns one element, so m(0) exists.
                                            Dim m() As String = Split(dv.ZWave_Scene_Manual, ":")
                                            If eva.zwave_action_subtype = 3 Then
                                                sb.Append("<b>Activate Manual Scene </b>" & m(0) & " on " & DeviceName(dv))
                                            Else
                                                sb.Append("<b>De-activate Manual Scene </b>" & m(0) & " on " & DeviceName(dv))
                                            End If
                                        Case Zwave_Scene_Type.SCENE_CONTROLLER_CALLED_SCENE, Zwave_Scene_Type.SCENE_COOPER_CONTROLLER
                                            If eva.zwave_action_subtype = 3 Then
                                                sb.Append("<b>Activate Controller Scene </b>" & dv.ZWave_Scene_Named & " on " & DeviceName(dv))
                                            Else
                                                sb.Append("<b>De-activate Controller Scene </b>" & dv.ZWave_Scene_Named & " on " & DeviceName(dv))
                                            End If
                                        Case Zwave_Scene_Type.SCENE_ASPIRE
                                            If eva.zwave_action_subtype = 3 Then
                                                sb.Append("<b>Activate Aspire Scene </b>" & dv.ZWave_Scene_Named)
                                            Else
                                                sb.Append("<b>De-activate Aspire Scene </b>" & dv.ZWave_Scene_Named)
                                            End If
                                        Case Else
                                            sb.Append("Bad device reference - could not find the scene information in " & DeviceName(dv))
                                    End Select
                                End If
                            Else
                                ' Without a device, the scene is resolved from zwave_action_string
                                ' through GetZWaveScene. An exception there is treated the same as
                                ' no scene being found.
                                Dim s As clsZWScene = Nothing
                                If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                                If eva.zwave_action_string.Trim <> "" Then
                                    Try
                                        s = GetZWaveScene(eva.zwave_action_string)
                                    Catch ex As Exception
                                        s = Nothing
                                    End Try
                                    If s IsNot Nothing Then
                                        ' AspireScene is checked before HomeScene, so a scene with
                                        ' both numbers above zero is shown as an Aspire scene. The
                                        ' number follows the name in parentheses, for example
                                        ' "Evening(3)".
                                        If s.AspireScene > 0 Then
                                            If eva.zwave_action_subtype = 3 Then
                                                sb.Append("<b>Activate Aspire Scene </b>" & s.SceneName & "(" & s.AspireScene.ToString & ")")
                                            Else
                                                sb.Append("<b>De-activate Aspire Scene </b>" & s.SceneName & "(" & s.AspireScene.ToString & ")")
                                            End If
                                        ElseIf s.HomeScene > 0 Then
                                            If eva.zwave_action_subtype = 3 Then
                                                sb.Append("<b>Activate Saved Scene </b>" & s.SceneName & "(" & s.HomeScene.ToString & ")")
                                            Else
                                                sb.Append("<b>De-activate Saved Scene </b>" & s.SceneName & "(" & s.HomeScene.ToString & ")")
                                            End If
                                        Else
                                            ' unknown scene
                                            If eva.zwave_action_subtype = 3 Then
                                                sb.Append("<b>Activate (Unknown) Scene </b>" & s.SceneName)
                                            Else
                                                sb.Append("<b>De-activate (Unknown) Scene </b>" & s.SceneName)
                                            End If
                                        End If
                                    Else
                                        If eva.zwave_action_subtype = 3 Then
                                            sb.Append("<b>Activate Scene </b>Error - Incomplete Scene Information")
                                        Else
                                            sb.Append("<b>De-activate Scene </b>Error - Incomplete Scene Information")
                                        End If
                                    End If
                                Else
                                    ' A blank zwave_action_string with no device gives this error
                                    ' text for both subtype 3 and subtype 4.
                                    sb.Append("Error: Could not find device or scene information for Z-Wave Scene action.")
                                End If
                            End If

                        Case 100, 101
                            Dim t As String = ""
                            ' Subtype 100 supplies the word ON and 101 supplies OFF for the
                            ' messages below.
                            If eva.zwave_action_subtype = 100 Then t = "ON" Else t = "OFF"
                            If dv Is Nothing Then
                                ' A zwave_action_int below 1 addresses all LEDs; otherwise it is
                                ' printed as the LED number. With no device, the target is written
                                ' as "(Controller)".
                                If eva.zwave_action_int < 1 Then
                                    sb.Append("<b>Turn " & t & " all LEDs</b> on (Controller)")
                                Else
                                    sb.Append("<b>Turn " & t & " LED " & eva.zwave_action_int.ToString & "</b> on (Controller)")
                                End If
                            Else
                                If eva.zwave_action_int < 1 Then
                                    sb.Append("<b>Turn " & t & " all LEDs</b> on " & DeviceName(dv))
                                Else
                                    ' LED numbers are shown only for devices that
                                    ' IsCooperSceneController accepts. For other devices, the OFF
                                    ' form ignores the number. The ON form shows a level taken
                                    ' from zwave_action_string, which is set to "99" on the action
                                    ' when it is Nothing.
                                    If clsZwave.IsCooperSceneController(dv) Then
                                        sb.Append("<b>Turn " & t & " LED " & eva.zwave_action_int.ToString & "</b> on " & DeviceName(dv))
                                    Else
                                        If eva.zwave_action_subtype = 101 Then
                                            sb.Append("<b>Turn OFF LEDs on " & DeviceName(dv))
                                        Else
                                            If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = "99"
                                            sb.Append("<b>Turn " & t & " LEDs to level " & eva.zwave_action_string & "</b> on " & DeviceName(dv))
                                        End If
                                    End If
                                End If
                            End If

                        Case 102 ' cooper panic on
                            ' Panic on and off use the same "[//]" location formatting as ALL ON,
                            ' but the suffix reads "with devices in" instead of "to devices in".
                            sb.Append("<b>Turn ON Cooper's Panic Mode</b>")
                            If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                            If eva.zwave_action_string.Trim <> "" Then
                                Dim locarray() As String = Split(eva.zwave_action_string, "[//]")
                                If locarray.Length = 2 Then
                                    sb.Append(" with devices in ")
                                    If bLocationFirst Then
                                        sb.Append(gLocLabel & ":&nbsp;" & locarray(0))
                                        If bUseLocation2 Then
                                            sb.Append(", " & gLocLabel2 & ":&nbsp;" & locarray(1))
                                        End If
                                    Else
                                        If bUseLocation2 Then
                                            sb.Append(gLocLabel2 & ":&nbsp;" & locarray(1))
                                            sb.Append(", " & gLocLabel & ":&nbsp;" & locarray(0))
                                        Else
                                            sb.Append(gLocLabel & ":&nbsp;" & locarray(0))
                                        End If
                                    End If
                                Else
                                    sb.Append(" with devices in " & locarray(0))
                                End If
                            End If

                        Case 103 ' cooper panic off
                            sb.Append("<b>Turn OFF Cooper's Panic Mode</b>")
                            If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                            If eva.zwave_action_string.Trim <> "" Then
                                Dim locarray() As String = Split(eva.zwave_action_string, "[//]")
                                If locarray.Length = 2 Then
                                    sb.Append(" with devices in ")
                                    If bLocationFirst Then
                                        sb.Append(gLocLabel & ":&nbsp;" & locarray(0))
                                        If bUseLocation2 Then
                                            sb.Append(", " & gLocLabel2 & ":&nbsp;" & locarray(1))
                                        End If
                                    Else
                                        If bUseLocation2 Then
                                            sb.Append(gLocLabel2 & ":&nbsp;" & locarray(1))
                                            sb.Append(", " & gLocLabel & ":&nbsp;" & locarray(0))
                                        Else
                                            sb.Append(gLocLabel & ":&nbsp;" & locarray(0))
                                        End If
                                    End If
                                Else
                                    sb.Append(" with devices in " & locarray(0))
                                End If
                            End If

                        Case 5

                            sb.Append("<b>Set Protection Mode to: ")


                            ' The mode comes from zwave_action_int minus one: 1 gives Sequence
                            ' Mode, 2 gives No Local Operation, and any other value, such as 0 or
                            ' 3, gives Off.
                            Select Case eva.zwave_action_int - 1
                                Case 0
                                    sb.Append("Sequence Mode")
                                Case 1
                                    sb.Append("No Local Operation")
                                Case Else
                                    sb.Append("Off")
                            End Select
                            sb.Append("</b>")
                            ' The protection-mode location suffix is built the same way as for the
                            ' panic subtypes.
                            If eva.zwave_action_string Is Nothing Then eva.zwave_action_string = ""
                            If eva.zwave_action_string.Trim <> "" Then
                                Dim locarray() As String = Split(eva.zwave_action_string, "[//]")
                                If locarray.Length = 2 Then
                                    sb.Append(" with devices in ")
                                    If bLocationFirst Then
                                        sb.Append(gLocLabel & ":&nbsp;" & locarray(0))
                                        If bUseLocation2 Then
                                            sb.Append(", " & gLocLabel2 & ":&nbsp;" & locarray(1))
                                        End If
                                    Else
                                        If bUseLocation2 Then
                                            sb.Append(gLocLabel2 & ":&nbsp;" & locarray(1))
                                            sb.Append(", " & gLocLabel & ":&nbsp;" & locarray(0))
                                        Else
                                            sb.Append(gLocLabel & ":&nbsp;" & locarray(0))
                                        End If
                                    End If
                                Else
                                    sb.Append(" with devices in " & locarray(0))
                                End If
                            End If


                    End Select

                    ' This closes the Z-Wave detail cell for every subtype, including subtypes
                    ' that appended nothing.
                    sb.Append("</td>")

                Case action_type_value.ACT_DEVCOM

                    sb.Append(HTML_StartCellW("tablecelldevice", 1, 160, 1, True, False))

                    ' device_refs is a comma-separated list of device references, and each one
                    ' becomes its own line in the detail cell. An empty list takes the Else path
                    ' below instead.
                    If eva.device_refs <> "" Then
                        Dim spl() As String
                        spl = Split(eva.device_refs, ",")
                        If lnk <> "" Then
                            sb.Append(AddNBSP(8))
                            sb.Append(AddLink(lnk, "<b>Device&nbsp;Command:</b>", Nothing, 0, 0, ""))
                        Else
                            sb.Append(AddNBSP(8) & "<b>Device&nbsp;Command:</b>")
                        End If
                        sb.Append("</td>")

                        sb.Append(HTML_StartCell("tablecelldevice", 1, 2, False, 0))
                        For i = 0 To UBound(spl)
                            Try
                                ' Each reference is trimmed before the "K" key is built, but the
                                ' untrimmed text is what appears in "(Missing Device ...)". A
                                ' failed lookup leaves d as Nothing, and the gCodeStr command text
                                ' is still shown for that device.
                                d = CType(DeviceListSL("K" & spl(i).Trim), DeviceClass)
                            Catch ex As Exception
                                d = Nothing
                            End Try
                            If d Is Nothing Then
                                sb.Append("(Missing Device " & spl(i) & ") " & gCodeStr(eva.device_command))
                            Else
                                ' Dimmable devices show the command's gCodeStr text. For a device
                                ' that cannot dim, commands 4 and 5 are both rendered from
                                ' device_dimval alone: a positive value shows On, and zero or less
                                ' shows Off.
                                If d.can_dim Then
                                    sb.Append(DeviceName(d) & " " & gCodeStr(eva.device_command))
                                Else
                                    If eva.device_command = 4 Or eva.device_command = 5 Then ' on off
                                        If eva.device_dimval > 0 Then
                                            sb.Append(DeviceName(d) & " On")
                                        Else
                                            sb.Append(DeviceName(d) & " Off")
                                        End If
                                    Else
                                        sb.Append(DeviceName(d) & " " & gCodeStr(eva.device_command))
                                    End If
                                End If
                            End If
                            If eva.device_command = 19 Then ' SET
                                ' For this command, the value is shown through the device's own
                                ' value names when d.values is non-empty. Str puts a leading space
                                ' before non-negative numbers; it is trimmed before
                                ' GetNameForValue but kept in the plain fallback, so value 5 reads
                                ' "set to  5" with two spaces.
                                If d IsNot Nothing AndAlso d.values <> "" Then
                                    name = GetNameForValue(Trim(Str(eva.device_value)), d.values)
                                    sb.Append(" set to " & name)
                                Else
                                    sb.Append(" set to " & Str(eva.device_value))
                                End If
                            End If
                            If eva.device_command = 20 Then sb.Append(" by " & Str(eva.device_value)) ' SETUP BRIGHT
                            If eva.device_command = 24 Then sb.Append(" by " & Str(eva.device_value)) ' SETUP Var
                            ' The dim target is appended only for these four commands. TO_TO adds
                            ' the percentage only when d exists and can dim, so a missing or
                            ' non-dimming device gets no "to" text. TO_BY and TO_BRIGHTFIRST add
                            ' it for any device.
                            If eva.device_command = 4 Or eva.device_command = 5 Or eva.device_command = 10 Or eva.device_command = 7 Then
                                ' on, off, brighten, dim
                                Select Case eva.device_dimto
                                    Case device_dimto_value.TO_BY
                                        sb.Append(" by " & eva.device_dimval.ToString & "%")
                                    Case device_dimto_value.TO_TO
                                        If d IsNot Nothing AndAlso d.can_dim Then
                                            sb.Append(" to " & eva.device_dimval.ToString & "%")
                                        Else

                                        End If
                                    Case device_dimto_value.TO_BRIGHTFIRST
                                        sb.Append(" to (bright first) " & eva.device_dimval.ToString & "%")
                                End Select
                            End If

                            ' The display string and the delay are appended inside the loop, so
                            ' they repeat on every device's line.
                            If eva.device_string <> "" Then
                                sb.Append(" (display=" & eva.device_string & ")")
                            End If
                            If eva.delay_hours <> 0 Or eva.delay_minutes <> 0 Or eva.delay_seconds <> 0 Then
                                sb.Append(" Delay: " & Format(eva.delay_hours, "00") & ":" & Format(eva.delay_minutes, "00") & ":" & Format(eva.delay_seconds, "00"))
                            End If
                            ' A <br> separates devices, with none after the last one, so three
                            ' references produce two breaks.
                            If i <> UBound(spl) Then
                                sb.Append("<br>")
                            End If
                        Next

                        sb.Append("</td>")
                    Else
                        sb.Append(AddNBSP(8) & "<b>Device&nbsp;Command:</b>")
                        sb.Append("</td>")
                        sb.Append(HTML_StartCellW("tablecelldevice", 1, 160, 1, True, False))
                        sb.Append("No Devices Selected")
                        sb.Append("</td>")
                    End If

                Case action_type_value.ACT_DEVDELAY  ' remove delayed device action

                    sb.Append(HTML_StartCellW("tablecelldevice", 1, 160, 1, True, False))

                    ' Only the first reference in device_refs is looked up and shown, and it is
                    ' not trimmed first. Any further references are ignored.
                    If eva.device_refs <> "" Then
                        Dim spl() As String
                        spl = Split(eva.device_refs, ",")
                        If lnk <> "" Then
                            sb.Append(AddLink(lnk, "<b>Remove&nbsp;Delayed Device&nbsp;Action&nbsp;for:</b>", Nothing, 0, 0, ""))
                        Else
                            sb.Append("<b>Remove&nbsp;Delayed Device&nbsp;Action&nbsp;for:</b>")
                        End If
                        sb.Append("</td>")

                        sb.Append(HTML_StartCell("tablecellremovedelaydv", 1, 2, False, 0))
                        Try
                            d = CType(DeviceListSL("K" & spl(0)), DeviceClass)
                        Catch ex As Exception
                            d = Nothing
                        End Try
                        If d Is Nothing Then
                            sb.Append("(Missing Device " & spl(0) & ")")
                        Else
                            sb.Append(DeviceName(d))
                        End If
                        sb.Append("</td>")
                    Else
                        ' As in the device command branch, an empty list shows the label unlinked,
                        ' with the message in a second cell.
                        sb.Append("<b>Remove&nbsp;Delayed Device&nbsp;Action&nbsp;for:</b>")
                        sb.Append("</td>")
                        sb.Append(HTML_StartCellW("tablecelldevice", 1, 160, 1, True, False))
                        sb.Append("No Devices Selected")
                        sb.Append("</td>")
                    End If

                Case action_type_value.ACT_PLUGIN

                    Dim TmpI2 As Integer
                    Dim FA As String = ""
                    Dim ftxt As String = ""
                    Dim fout As String = ""
                    Dim fparm As String = ""
                    Dim pi As String = "plugin"

                    ' pi_actions may hold several plugin actions separated by Chr(3). Each
                    ' non-blank entry is rendered separately, and entries that are Nothing or
                    ' whitespace-only are skipped.
                    FA = eva.pi_actions
                    If FA <> "" Then
                        Dim aa() As String = Split(FA, Chr(3))
                        For TmpI2 = 0 To UBound(aa)
                            If aa(TmpI2) Is Nothing Then aa(TmpI2) = ""
                            If aa(TmpI2).Trim = "" Then Continue For
                            ' ftxt is taken from the entry by MidString with Chr(2), and i records
                            ' where a Chr(4) separator sits inside ftxt, or 0 when there is none.
                            ' The detail text comes from gHSPI.ActionUIFormat, which is called
                            ' with the whole entry.
                            ftxt = MidString(aa(TmpI2), 1, Chr(2))
                            i = InStr(1, ftxt, Chr(4))
                            fout = gHSPI.ActionUIFormat(aa(TmpI2))

                            ' The cell style class is "tablecell" plus ftxt lowercased and passed
                            ' through RemoveSpaces, falling back to "tablecellplugin" when that is
                            ' blank. It is computed before the Chr(4) split below, so any text
                            ' after the separator is also part of the class name.
                            If Len(Trim(RemoveSpaces(ftxt))) = 0 Then
                                pi = "plugin"
                            Else
                                pi = Trim(RemoveSpaces(ftxt.ToLower))
                            End If

                            ' An entry whose formatted output is blank adds no cells at all.
                            If Len(Trim(fout)) > 0 Then
                                Dim TL As Int16
                                ' With a Chr(4) separator, the text after it becomes the label and
                                ' the text before it stays in ftxt. For example, "Name" & Chr(4) &
                                ' "Alt Label" gives the label "Alt&nbsp;Label:". This path also
                                ' opens another <tr> before its cells.
                                If i <> 0 Then
                                    fparm = Mid(ftxt, i + 1)
                                    ftxt = Mid(ftxt, 1, i - 1)
                                    ' a different format was chosen
                                    sb.Append("<tr>")
                                    sb.Append(HTML_StartCellW("tablecell" & pi, 1, 160, 1, True, False))
                                    TL = Len(Trim(fparm))

                                    If lnk <> "" Then
                                        ' The label is padded with 22 minus its trimmed length in
                                        ' non-breaking spaces, so a 10-character label gets 12.
                                        sb.Append(AddNBSP(22 - TL))
                                        sb.Append(AddLink(lnk, "<b>" & Replace(fparm, " ", "&nbsp;") & ":</b>", Nothing, 0, 0, ""))
                                    Else
                                        sb.Append(AddNBSP(22 - TL) & "<b>" & Replace(fparm, " ", "&nbsp;") & ":</b>")
                                    End If
                                    sb.Append("</td>")

                                    sb.Append(HTML_StartCell("tablecell" & pi, 8, 2, False, 0))
                                    sb.Append(fout)
                                    sb.Append("</td>")
                                Else
                                    TL = Len(Trim(ftxt))

                                    sb.Append(HTML_StartCellW("tablecell" & pi, 1, 160, 1, True, False))
                                    If lnk <> "" Then
                                        sb.Append(AddNBSP(22 - TL))
                                        ' In this path the colon comes after the closing </b>,
                                        ' whereas in the Chr(4) path it sits inside the bold text.
                                        sb.Append(AddLink(lnk, "<b>" & Replace(ftxt, " ", "&nbsp;") & "</b>:", Nothing, 0, 0, ""))
                                    Else
                                        sb.Append(AddNBSP(22 - TL) & "<b>" & Replace(ftxt, " ", "&nbsp;") & "</b>:")
                                    End If

                                    sb.Append("</td>")
                                    sb.Append(HTML_StartCell("tablecell" & pi, 8, 2, False, 0))
                                    sb.Append(fout)
                                    sb.Append("</td>")
                                End If
                            End If
                        Next
                    End If


            End Select

            ' Closes the row opened before the type switch, after whatever cells the matching Case
            ' added.
            sb.Append("</tr>" & vbCrLf)

        Catch ex As Exception

            ' The error is logged through WriteMon with the event's name when it has one. Nothing
            ' is rethrown, so the caller still receives the partial markup.
            If ev.Name Is Nothing Then
                WriteMon("Error", "In FAction for event, exception (" & Erl().ToString & ") is: " & ex.Message, "")
            Else
                WriteMon("Error", "In FAction for event " & ev.Name & ", exception (" & Erl().ToString & ") is: " & ex.Message, "")
            End If

        End Try
        ' The return value is set after the Try block, so it is reached both on success and after
        ' a logged exception.
        FormatAction = sb.ToString
    End Function

End Module
#End Region
