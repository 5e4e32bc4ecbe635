' Renders the HTML page for editing the action list of one event, and checks script names for the
' script editor shown on that page. ModEditEventAction works on gTempEV, a module-wide copy of the
' event. That copy is rebuilt only when none exists, when it belongs to another event, or when the
' link carries edit=1, so unsaved action edits survive from one request to the next. The action
' index in the link's query part decides which action is open. The page is built in one
' StringBuilder: a header form, one form per action (a read-only summary, or type-specific inputs
' for the open action), an Add Action list, an optional script editor and a final Save/Cancel
' form. ScriptPathInFolder is part of the test that decides whether a script file is read into
' that editor.
Imports System.IO
Imports Scheduler.Classes
Imports BravoBexAPI
Imports Audio
Imports System.Threading
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports Scheduler.clsQueue


Partial Module Web_UI_Events


    ''' <summary>
    ''' Returns the complete page as one string. Both parameters are ByRef. GetFormData fills state
    ''' when the link has a query part, and lnk is cut back to the text before its first &amp;
    ''' character, so the caller's variable loses the action part after this call.
    ''' </summary>
    Function ModEditEventAction(ByRef state As StateObject, ByRef lnk As String) As String

        ' Refresh flag. It is True when gTempEV must be rebuilt from the stored event: there is no
        ' working copy yet, the copy belongs to another event, or the link contains edit=1.
        Dim i As Boolean
        ' Becomes True when the action loop reaches the action being edited. The closing form then
        ' leaves out the event-level save button, so the event can only be saved there when no
        ' action is open.
        Dim t As Boolean
        ' True when the open action uses settings that only the advanced view shows. It keeps the
        ' view advanced and suppresses the basic/advanced toggle button for this page.
        Dim force_advanced As Boolean
        ' Scratch list reused by every branch below. Each use reallocates it with ReDim, and the
        ' number of meaningful entries is passed separately to the drop-list helpers, so a spare
        ' trailing slot is common.
        Dim dropList() As pair
        Dim vals() As String
        Dim pos As Integer
        Dim v1 As Integer
        ' Position in the device value list whose value matches the stored device_value. It keeps
        ' 0, the first entry, when nothing matches.
        Dim value_sel As Integer
        Dim sel_index As Integer
        Dim j As Integer
        Dim k As Integer
        Dim sb As New StringBuilder
        Dim ev As EventClass = Nothing
        Dim dv As DeviceClass = Nothing
        Dim maxindex As Integer
        Dim m As Integer
        Dim sTemp As String
        ' Reused in two roles: a running count of filled slots in the device lists, and the
        ' selected position in the event lists. It is not reset between those uses, so an event
        ' list with no match keeps whatever filter already held, which is 0 on a fresh call.
        Dim filter As Integer
        Dim ev_action As EventActionClass
        ' The action being edited, kept after the loop so the script editor further down can read
        ' its script name.
        Dim edit_ev_action As EventActionClass = Nothing
        Dim script_name As String = ""
        Dim full_list As String
        Dim checked As Boolean
        Dim enu As clsDeviceEnumeration
        Dim enu_event As clsEventEnumeration
        Dim d1 As DeviceClass
        Dim e1 As EventClass
        Dim thisEvent As EventActionClass
        ' Event reference parsed from the link. It also builds the Name and Trigger tab links.
        Dim theRef As Integer
        Dim zrefs() As String
        Dim scripts() As String
        ' Stored device command converted into a position in the on/off or toggle lists, so the
        ' matching command appears selected.
        Dim tempcmd As Integer
        Dim u As Integer
        Dim int_value As Integer
        Dim range_low As Integer
        Dim range_high As Integer
        ' True when the current value entry is a valid low...high range, so matching uses the
        ' range instead of an exact value.
        Dim precise_match As Boolean
        Dim zstr As String
        Dim body As String = ""
        Dim col As Integer
        Dim script_string As String
        Dim fname As String
        Dim url As String

        ' Z-Wave action editing
        Dim zw_types() As Integer
        ' Number of values in ZWave_EventAction_Type, used to size the Z-Wave action list.
        Dim zw_count As Integer
        Dim zw_index As Integer
        Dim zw_sel As Integer
        Dim has_cooper As Boolean
        Dim has_protection As Boolean
        Dim has_meter As Boolean
        Dim buttons() As pair
        Dim led_devices() As pair
        Dim led_count As Integer
        Dim button_sel As Integer
        Dim not_cooper As Boolean
        Dim levels() As pair
        Dim poll_devices() As pair
        Dim poll_count As Integer
        Dim parent_dv As DeviceClass
        Dim assoc_devices() As DeviceClass
        Dim meter_devices() As pair
        Dim meter_count As Integer
        ' Scene entries gathered into the module-level colMD list while the Z-Wave scene drop list
        ' is built.
        Dim scene As MEEAScenes
        Dim scene_count As Integer
        Dim md_count As Integer
        Dim zw_scene As clsZWScene
        Dim scene_check As clsZWScene
        Dim scene_type As ZWave_Scene_Type
        Dim scene_list() As pair
        Dim manual_parts() As String
        Dim scene_id As Integer
        Dim locations() As pair
        Dim locations2() As pair
        Dim loc_sel As Integer
        Dim loc2_sel As Integer
        ' Stored Z-Wave location text, split on the [//] separator into a first and a second
        ' location.
        Dim loc_parts() As String
        Dim modes() As pair
        Dim mode_sel As Integer

        ' Default result. The function either returns the error page early or overwrites this with
        ' the built page at the end.
        ModEditEventAction = ""

        ' Parameters:
        ' lnk = event reference and action reference

        On Error Resume Next

        ' The On Error Resume Next above stays in force until the script editor switches to On
        ' Error GoTo. A statement that throws is skipped and the next one runs, so a failed lookup
        ' or cast leaves its target variable at its previous value instead of aborting the page.
        i = False
        t = False
        d1 = Nothing
        enu = Nothing

        ' Val reads the digits from the fifth character onward and stops at the first non-numeric
        ' one. A link such as abcd42&action_index=3 yields 42; a link with no number there yields
        ' 0.
        theRef = Val(Mid(lnk, 5))
        ' With no reference, no stored event is looked up. e1 is replaced by gTempEV just below,
        ' so the page shows whatever working copy is already held.
        If theRef = 0 Then
            ' there is no event reference in the link, the coder made a link without the right
            ' parameters passed in the argument lnk.
            e1 = Nothing
        Else
            ' Looks the event up under the key K plus its reference, for example K42. If nothing
            ' comes back, e1 stays Nothing and the check below stops the page.
            e1 = CType(EventListSL("K" & theRef.ToString), EventClass)
            If e1 Is Nothing Then
                ' Returns a minimal page instead of the editor, so none of the code below runs
                ' against a missing event.
                body = "<html><body><br><i>BravoBex internal error</i><br>Bad Event number, please refresh event list</body></html>" & vbCrLf
                Return body
            End If

            ' Keeps the existing working copy when it already belongs to this event, so action
            ' edits made on earlier requests and not yet saved are not thrown away.
            If gTempEV Is Nothing Then
                i = True
            Else
                If gTempEV.evref <> e1.evref Then
                    i = True
                End If
            End If


            ' A link carrying edit=1 always discards the working copy and starts again from the
            ' stored event.
            If InStr(lnk, "edit=1") <> 0 Then
                'force a re-read of the event
                i = True
            End If

            ' Builds a fresh copy. evref is set explicitly after CopyEventClass because the
            ' comparison above relies on gTempEV.evref matching the stored event on the next
            ' request.
            If i Then
                gTempEV = Nothing
                gTempEV = New EventClass
                CopyEventClass(gTempEV, e1)
                gTempEV.evref = e1.evref
            End If

        End If


        ' From here on e1 is the shared working copy. Changes such as the action index read from
        ' the link therefore land in gTempEV rather than in the stored event.
        e1 = gTempEV

        ' Dim type choices for dimmable devices. The array has four slots but only three are
        ' filled, and the count 3 passed later keeps the empty slot out of the list.
        Dim dimvalues() As pair
        ReDim dimvalues(3)
        dimvalues(0).Name = "Dim Relative"
        dimvalues(0).Value = CStr(0)
        dimvalues(1).Name = "Dim Absolute"
        dimvalues(1).Value = CStr(1)
        dimvalues(2).Name = "Dim Bright First"
        dimvalues(2).Value = CStr(2)

        ' Command list for devices with bit 4096 or 8192 set. The values are the stored command
        ' codes 2 to 4, while tempcmd is converted to the positions 0 to 2 before it selects an
        ' entry.
        Dim onoffvalues(3) As pair
        onoffvalues(0).Name = "On"
        onoffvalues(0).Value = CStr(2)
        onoffvalues(1).Name = "Off"
        onoffvalues(1).Value = CStr(3)
        onoffvalues(2).Name = "Dim"
        onoffvalues(2).Value = CStr(4)

        ' Full command list for other devices. Positions 0 to 5 carry values equal to their
        ' position, so an unconverted tempcmd in that range selects directly; position 6 holds
        ' code 16. Entries 4 to 6 are overwritten further down for non-dimming devices, but the
        ' array is rebuilt on every call, so that change never reaches the next page.
        Dim toggleonoffvalues(7) As pair
        toggleonoffvalues(0).Name = "All Units Off"
        toggleonoffvalues(0).Value = CStr(0)
        toggleonoffvalues(1).Name = "All Lights On"
        toggleonoffvalues(1).Value = CStr(1)
        toggleonoffvalues(2).Name = "On"
        toggleonoffvalues(2).Value = CStr(2)
        toggleonoffvalues(3).Name = "Off"
        toggleonoffvalues(3).Value = CStr(3)
        toggleonoffvalues(4).Name = "Dim"
        toggleonoffvalues(4).Value = CStr(4)
        toggleonoffvalues(5).Name = "Bright"
        toggleonoffvalues(5).Value = CStr(5)
        toggleonoffvalues(6).Name = "Dim to Off"
        toggleonoffvalues(6).Value = CStr(16)

        ' The title shows group:name, with (No Group) in place of a blank or whitespace-only
        ' group.
        sb.Append(PageTitle("Event Actions - " & IIf(Len(Trim(e1.group)) = 0, "(No Group)", e1.group) & ":" & e1.Name, state, "", "", False, False, False, False, False))


        ' Opens the header form, which is closed after the Action List heading row.
        sb.Append(HTML_StartForm(""))

        ' The Name and Trigger tab links carry the event reference. The Actions tab is drawn as a
        ' plain highlighted image because it is the current page.
        sb.Append(AddLink("/evnm" & theRef.ToString, "", "images\bravobex\button_name_n.gif", 0, 0, ""))
        sb.Append(AddLink("/trig" & theRef.ToString, "", "images\bravobex\button_trigger_n.gif", 0, 0, ""))
        sb.Append("<img src=""images\bravobex\button_action_h.gif"" border=""0"">")

        sb.Append("<br><br>")
        ' This hidden ref_page holds the link before its query part is stripped. Every ref_page
        ' field written later holds only the event part.
        sb.Append(AddHidden("ref_page", lnk))
        ' check for an action ref in the link, if found, strip it off
        pos = InStr(lnk, "&")
        ' Anything after the first & is parsed as form data into state. Only action_index is read,
        ' and it sets which action is open for editing.
        If pos <> 0 Then
            Call gWebServer.GetFormData(Mid(lnk, pos + 1), state)
            ' The loop runs to lPairs inclusive, so state.lPairs is treated as the last used
            ' index.
            For j = 0 To state.lPairs
                Select Case state.tPair(j).Name
                    Case "action_index"
                        ' Val turns a blank or non-numeric value into 0, which means no action is
                        ' open.
                        e1.action_index = Val(state.tPair(j).Value.Trim)

                End Select

            Next

            ' Keeps only the part before the &. Because lnk is ByRef, the caller's value changes
            ' too, and every later ref_page field carries this shorter link.
            lnk = Mid(lnk, 1, pos - 1)
        End If


        ' The unsaved-changes banner appears whenever an action is open, since its edits live only
        ' in gTempEV until Update is pressed.
        If e1.action_index <> 0 Then
            sb.Append(HTML_StartTable(0, 1, 100))
            sb.Append("<tr>")
            sb.Append("<td bgcolor=""#C0C0C0"" align=""center"">")
            sb.Append("<font color=""#FF0000""><b>Your changes are not saved until you click ""Update""</b></font>")
            sb.Append("</td>")

            sb.Append("</tr>" & vbCrLf)
            sb.Append("</table>" & vbCrLf)
        End If

        sb.Append(HTML_StartTable(1, 1, 100))

        sb.Append("<tr>")
        sb.Append(HTML_StartCell("", 4, 3, False, 0))
        sb.Append("<b>Action List</b>")
        ' With an action open, the header offers the basic/advanced toggle; otherwise it offers a
        ' button that runs the event at once.
        If e1.action_index > 0 Then
            sb.Append("<tr>")
            sb.Append(HTML_StartCell("", 4, 1, False, 0))
            ' Fetches the open action so its settings can be checked before any of its controls
            ' are drawn.
            thisEvent = CType(e1.actions.Item(e1.action_index), EventActionClass)
            If Not (thisEvent Is Nothing) Then
                ' Forces advanced mode when the action uses something the basic view hides. That
                ' covers a script statement starting with &, script parameters in parentheses, a
                ' wait or single-instance flag, an audio wait, or a non-empty audio host. In basic
                ' view those values would not be shown and could not be edited.
                If thisEvent.script.Trim.StartsWith("&") Or thisEvent.script.Contains("(") Or thisEvent.script_wait Or thisEvent.script_single_instance Or thisEvent.audio_wait Or (thisEvent.audio_host <> "") Then
                    ' gAdvancedEventEdit is module-wide, so once it is forced it stays advanced
                    ' for later pages as well.
                    gAdvancedEventEdit = True
                    force_advanced = True
                End If
            End If
            If Not force_advanced Then
                If gAdvancedEventEdit Then
                    ' The toggle button's image and tooltip name the view it switches to, which is
                    ' the opposite of the current one.
                    sb.Append(FormGraphicInputButton("action_advanced_toggle", "/images/BravoBex/button_basic.gif", pos.ToString, "Switch to the Basic View", ""))
                Else
                    sb.Append(FormGraphicInputButton("action_advanced_toggle", "/images/BravoBex/button_advanced.gif", pos.ToString, "Switch to the Advanced View", ""))
                End If
            End If
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)
        Else
            sb.Append("<tr>")
            sb.Append(HTML_StartCell("", 4, 1, False, 0))
            sb.Append(FormGraphicInputButton("action_test_event", "/images/BravoBex/button_test.gif", pos.ToString, "Execute this event now", ""))
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)
        End If
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)
        ' Closes the header form before the per-action forms begin, so each action posts on its
        ' own.
        sb.Append("</form>" & vbCrLf)

        ' An empty action list still gets a row, so the table is not left blank.
        If e1.actions.Count = 0 Then
            sb.Append("<tr>")
            sb.Append(HTML_StartCell("", 4, 3, False, 0))
            sb.Append("<i>No actions defined</i>")
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)
        End If

        ' Each action gets its own form holding its action_index, so a button press tells the post
        ' handler which action it applies to.
        For Each ev_action In e1.actions
            If Not (ev_action Is Nothing) Then

                ' v1 is the action's order number. It doubles as its index in the edit, delete and
                ' move requests.
                v1 = ev_action.action_order

                If e1.action_index <> 0 Then
                    ' Only the infrared action being edited gets the form name iractionform,
                    ' because the infrared helper script writes into iractionform.elements. Every
                    ' other form is named actionform.
                    If e1.action_index = ev_action.action_order And ev_action.action_type = action_type_value.ACTION_INFRARED Then
                        sb.Append(HTML_StartForm("iractionform"))
                    Else
                        sb.Append(HTML_StartForm("actionform"))

                    End If
                Else
                    sb.Append(HTML_StartForm("actionform"))
                End If

                ' Each per-action form carries the stripped link, so its post returns to this
                ' event's page.
                sb.Append(AddHidden("ref_page", lnk))

                sb.Append("<tr>")
                sb.Append(HTML_StartCell("", 1, 0, False, 0))
                ' Move buttons depend on position. With three actions, the first gets only Down,
                ' the third only Up and the second both; a single action gets none.
                If e1.actions.Count = 1 Then
                Else
                    If ev_action.action_order = 1 Then
                        sb.Append(FormGraphicInputButton("action_down", "/images/BravoBex/thread_priority_down.gif", ev_action.action_order.ToString, "Down", ""))
                    Else
                        If ev_action.action_order = e1.actions.Count Then
                            sb.Append(FormGraphicInputButton("action_up", "/images/BravoBex/thread_priority_up.gif", ev_action.action_order.ToString, "Up", ""))

                        Else
                            sb.Append(FormGraphicInputButton("action_up", "/images/BravoBex/thread_priority_up.gif", ev_action.action_order.ToString, "Up", ""))
                            sb.Append(FormGraphicInputButton("action_down", "/images/BravoBex/thread_priority_down.gif", ev_action.action_order.ToString, "Down", ""))
                        End If
                    End If

                End If
                sb.Append("</td>")

                sb.Append(HTML_StartCell("", 2, 0, False, 0))
                ' The hidden action_index tells the handler which action this form belongs to.
                sb.Append(AddHidden("action_index", v1.ToString))

                sb.Append(FormGraphicInputButton("action_delete", "/images/BravoBex/button_delete.gif", ev_action.action_order.ToString, "Delete this Action", ""))
                sb.Append("&nbsp;")
                ' The open action shows Update, which saves it; every other action shows Edit,
                ' which opens it.
                If e1.action_index = v1 Then
                    sb.Append(FormGraphicInputButton("action_update", "/images/BravoBex/button_update.gif", "Update", "Update (Save) this Action", ""))
                Else
                    sb.Append(FormGraphicInputButton("action_edit", "/images/BravoBex/button_edit.gif", "Edit", "Edit this Action", ""))

                End If

                sb.Append("</td>")
                sb.Append(HTML_StartCell("", 1, 0, False, 0))
                ' Only the action whose order equals the open index gets input controls. The
                ' others get a read-only summary in the Else branch.
                If e1.action_index = ev_action.action_order Then
                    t = True
                    edit_ev_action = ev_action
                    Select Case CType(ev_action.action_type, action_type_value)
                        Case action_type_value.ACTION_PHONE
                            ' With no phone object, no line or phone action can be chosen, so only
                            ' a notice is shown.
                            If gPhoneApp Is Nothing Then
                                sb.Append(HTML_StartTable(0, 1, 90))
                                sb.Append(HTML_StartCell("", 1, 0, False, 0))
                                sb.Append("The Phone Interface is currently Disabled.")
                                sb.Append("</td>")
                                sb.Append("</table>" & vbCrLf)
                            Else
                                sb.Append(HTML_StartTable(0, 1, 90))

                                ' this bit of code to built a list of phone lines is used twice
                                ' in this sub, changes here should also be applied below
                                ReDim dropList(gPhoneApp.NumLines + 1)
                                ' Position 0 is a blank entry. Line u sits at position u and holds
                                ' the line number from gPhoneApp's index u-1.
                                dropList(0).Name = ""
                                dropList(0).Value = CStr(0)
                                For u = 1 To gPhoneApp.NumLines
                                    dropList(u).Name = gPhoneApp.LineName(u - 1) & " (" & gPhoneApp.LineNumber(u - 1) & ")"
                                    dropList(u).Value = CStr(gPhoneApp.LineNumber(u - 1))
                                Next
                                ' Selection position is 0 when no line is stored. Otherwise it is
                                ' the line's index plus one, to step over the blank entry, so a
                                ' line at index 2 selects position 3.
                                If ev_action.phone_line_number = 0 Then
                                    int_value = 0
                                Else
                                    int_value = gPhoneApp.LineIndex(ev_action.phone_line_number) + 1
                                End If
                                ' After the loop, u equals NumLines + 1. That is passed as the
                                ' list length: the blank plus one entry per line.
                                sb.Append(ActionAddDropList("Line:", "phone_line_number", dropList, u, int_value, True))

                                ' The action list is only offered once a line is chosen, because
                                ' the ring-internal option depends on that line's modem type.
                                If ev_action.phone_line_number <> 0 Then
                                    ' maxindex starts at 5, for the blank plus four actions. It
                                    ' drops to 4, removing the fourth action, when the line's
                                    ' modem is not HIPHONE.
                                    maxindex = 5
                                    ' this bit of code to built a list of phone actions is used twice
                                    ' in this sub, changes here should also be applied below
                                    ReDim dropList(maxindex)
                                    dropList(0).Name = ""
                                    dropList(0).Value = CStr(0)

                                    dropList(1).Name = "Set number of rings to answer"
                                    dropList(1).Value = CStr(1)
                                    dropList(2).Name = "Set default greeting"
                                    dropList(2).Value = CStr(2)
                                    dropList(3).Name = "Dial phone number"
                                    dropList(3).Value = CStr(3)


                                    If gPhoneApp.ModemType(ev_action.phone_line_number) = hspenum_modemtypes.HIPHONE Then
                                        dropList(4).Name = "Ring internal phones"
                                        dropList(4).Value = CStr(4)
                                    Else
                                        maxindex = maxindex - 1
                                    End If


                                    ' The phone action values equal their positions, so the stored
                                    ' phone_action serves directly as the selected position.
                                    sb.Append(ActionAddDropList("Action:", "phone_action", dropList, maxindex, ev_action.phone_action, True))
                                End If

                                ' Each phone action shows only the inputs it uses; an unset action
                                ' shows none.
                                If ev_action.phone_action <> phone_action_values.NO_ACTION Then

                                    Select Case ev_action.phone_action
                                        Case phone_action_values.PHONE_RING_COUNT
                                            sb.Append(ActionAddTextBox("Ring count:", "phone_ring_count", ev_action.phone_ring_count, 3))
                                        Case phone_action_values.PHONE_GREETING
                                            sb.Append(ActionAddTextBox("New greeting:", "phone_greeting", ev_action.phone_greeting, 80))

                                        Case phone_action_values.PHONE_DIAL_OUT
                                            sb.Append(ActionAddTextBox("Number to dial:", "phone_dial_number", ev_action.phone_dial_number, 14))
                                            sb.Append(ActionAddTextBox("Speak on answer:", "phone_dial_speak", ev_action.phone_dial_speak, 80))


                                        Case phone_action_values.PHONE_RING_INTERNAL
                                            ' The modem type is checked again here, so a stored
                                            ' ring-internal action on a line whose modem is not
                                            ' HIPHONE shows no ring settings.
                                            If gPhoneApp.ModemType(ev_action.phone_line_number) = hspenum_modemtypes.HIPHONE Then
                                                sb.Append(ActionAddTextBox("Timeout (seconds):", "phone_ring_timeout", ev_action.phone_ring_timeout, 4))
                                                sb.Append(ActionAddTextBox("Ring ON time (ms):", "phone_ring_on_time", ev_action.phone_ring_on_time, 4))
                                                sb.Append(ActionAddTextBox("Ring OFF time (ms):", "phone_ring_off_time", ev_action.phone_ring_off_time, 4))
                                                sb.Append(ActionAddTextBox("Speak on answer:", "phone_ring_speak", ev_action.phone_ring_speak, 80))
                                            End If
                                    End Select
                                End If
                                sb.Append("</table>" & vbCrLf)

                            End If
                        ' Launch-application action: the program path plus a parameters box.
                        Case action_type_value.ACTION_LAUNCH_APPLICATION
                            sb.Append(HTML_StartTable(0, 1, 90))

                            sb.Append("<tr>")
                            sb.Append(ActionAddTextBox("Application:", "ev_launch_app", ev_action.launch_application, 80))
                            sb.Append("</tr>" & vbCrLf)

                            ' A Nothing parameters value is replaced with an empty string so the
                            ' Trim below cannot fail.
                            If ev_action.launch_application_params Is Nothing Then ev_action.launch_application_params = ""
                            ' Parameters are shown in advanced view, and also in basic view when
                            ' they are not blank, so existing parameters are never hidden.
                            If gAdvancedEventEdit Or ev_action.launch_application_params.Trim <> "" Then
                                sb.Append("<tr>")
                                sb.Append(ActionAddTextArea("Parameters:", "ev_launch_app_params", ev_action.launch_application_params, 1))
                                sb.Append("</tr>" & vbCrLf)

                            End If

                            sb.Append("</table>" & vbCrLf)

                        Case action_type_value.ACTION_AUDIO_MESSAGE
                            sb.Append(HTML_StartTable(0, 1, 90))
                            sb.Append(ActionAddTextBox("Message:", "ev_message", ev_action.speaker_message, 80))

                            ' The audio host field is offered only in advanced view. A non-empty
                            ' host forces advanced view through the header check.
                            If gAdvancedEventEdit Then
                                sb.Append(ActionAddTextBox("Host(<i>host:instance</i>):", "audio_host", ev_action.audio_host, 40))
                            End If


                            sb.Append("</table>" & vbCrLf)


                        ' Run-another-event action: a list of every other event, a delay, and in
                        ' advanced view a conditions checkbox.
                        Case action_type_value.ACTION_RUN_EVENT

                            sb.Append(HTML_StartTable(0, 1, 90))
                            ReDim dropList(0)
                            dropList(0).Name = ""
                            dropList(0).Value = ""
                            ' Enumerates all events. sel_index is the next free slot after the
                            ' blank entry at position 0.
                            enu_event = CType(EV_Request(EventList_Request.Get_Enumerator, 0), clsEventEnumeration)
                            sel_index = 1
                            Dim trigger_type As trigger_type_values = trigger_type_values.TYPE_MANUAL
                            Do While enu_event.Finished = False

                                ev = enu_event.GetNext
                                If Not ev Is Nothing Then

                                    ' The slot is allocated before the self-check. When this event
                                    ' is skipped, the slot stays empty and the next event reuses
                                    ' it; if the skipped event was the last one, the slot is left
                                    ' blank.
                                    ReDim Preserve dropList(sel_index)

                                    ' Names are compared case-insensitively, and the event being
                                    ' edited is never offered as its own target.
                                    If ev.Name.ToLower <> e1.Name.ToLower Then
                                        ' don't allow an event to run itself, it could cause big problems...
                                        dropList(sel_index).Name = ev.group & " " & ev.Name
                                        dropList(sel_index).Value = ev.evref.ToString
                                        sel_index += 1
                                    End If
                                    ' The referenced event's ev_abs_time value is kept as
                                    ' trigger_type. The conditions checkbox below is offered only
                                    ' when it is not TYPE_MANUAL.
                                    If ev_action.run_event_ref = ev.evref Then
                                        ' this is "run other event"
                                        trigger_type = ev.ev_abs_time
                                    End If
                                End If
                            Loop
                            ' Sorting reorders the entries, so the stored reference is looked up
                            ' afterwards to find its new position.
                            Call SortAscending(dropList)
                            ' When this loop ends, sel_index is UBound + 1, which is then passed
                            ' as the list length. If no value matches run_event_ref, filter keeps
                            ' its earlier value.
                            For sel_index = 1 To UBound(dropList)
                                If dropList(sel_index).Value = ev_action.run_event_ref.ToString Then
                                    filter = sel_index
                                End If
                            Next


                            sb.Append(ActionAddDropList("Run Event:", "run_event_ref", dropList, sel_index, filter, True))


                            ' add delay to a run event action
                            sb.Append("<tr>")
                            ' Delay row: hours, minutes and seconds lists nested in an inner
                            ' table.
                            sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, False, 0))
                            sb.Append("Delay:")
                            sb.Append("</td>")


                            sb.Append(HTML_StartCell("", 1, 0, False, 0))

                            sb.Append(HTML_StartTable(0, 0, 0))
                            sb.Append("<tr>")
                            ' 61 slots with positions 0 to 59 filled; the count 60 given to each
                            ' list leaves the last slot out. All three lists share this array.
                            ReDim dropList(60)
                            sel_index = 0

                            For k = 0 To 59
                                dropList(sel_index).Name = k.ToString
                                dropList(sel_index).Value = k.ToString
                                sel_index += 1
                            Next
                            sb.Append(FormDropDownEx("Hours: ", "delay_hours", dropList, 60, ev_action.delay_hours, False, 1, True, True, 0))
                            sb.Append(FormDropDownEx(" Minutes: ", "delay_minutes", dropList, 60, ev_action.delay_minutes, False, 1, True, True, 0))
                            sb.Append(FormDropDownEx(" Seconds: ", "delay_seconds", dropList, 60, ev_action.delay_seconds, False, 1, True, True, 0))

                            sb.Append("</tr>" & vbCrLf)

                            sb.Append("</table>" & vbCrLf)

                            ' The conditions checkbox is shown only in advanced view and only when
                            ' the target event's trigger type is not manual.
                            If gAdvancedEventEdit And trigger_type <> trigger_type_values.TYPE_MANUAL Then
                                sb.Append(HTML_StartTable(0, 0, 0))
                                sb.Append("<tr>")
                                sb.Append(HTML_StartCell("tablecellactiontext", 1, 2, False, 0))
                                ' An unchecked checkbox is not posted at all, so this
                                ' always-posted hidden field is what accompanies the form either
                                ' way.
                                sb.Append(AddHidden("evCCMisc2", "Reset Misc2 CC"))

                                ' Checked when misc2 has the 4 flag set; for example, misc2 = 6
                                ' gives 6 And 4 = 4, so the box is checked. The setting belongs to
                                ' the event, so it covers every run-event action in it.
                                sb.Append(FormCheckBox("", "evCheckConditions", "TRUE", CBool(IIf((e1.misc2 And 4) = 4, True, False)), False))

                                sb.Append("&nbsp;&nbsp;Run Only If Conditions are TRUE (Applies to all RUN EVENT actions in this event.)")

                                sb.Append("</td>")
                                sb.Append("</tr>" & vbCrLf)
                                sb.Append("</table>" & vbCrLf)
                            End If

                            sb.Append("</td>")
                            sb.Append("</tr>" & vbCrLf)
                            sb.Append("</table>" & vbCrLf)

                        ' Remove-delay action: lists other events, keyed by reference.
                        Case action_type_value.ACTION_REMOVE_DELAY
                            sb.Append(HTML_StartTable(0, 1, 90))
                            ReDim dropList(0)
                            dropList(0).Name = ""
                            dropList(0).Value = ""
                            enu_event = CType(EV_Request(EventList_Request.Get_Enumerator, 0), clsEventEnumeration)


                            sel_index = 1

                            Do While enu_event.Finished = False
                                ev = enu_event.GetNext
                                If Not ev Is Nothing Then

                                    ReDim Preserve dropList(sel_index)

                                    ' Excludes the event itself and any event whose lower-cased
                                    ' name contains (delayed event). The slot allocated above is
                                    ' reused in the same way as in the run-event list.
                                    If ev.Name.ToLower <> e1.Name.ToLower And (InStr(ev.Name.ToLower, "(delayed event)") = 0) Then
                                        ' don't allow an event to run itself, it could cause big problems...
                                        dropList(sel_index).Name = ev.group & " " & ev.Name
                                        dropList(sel_index).Value = ev.evref.ToString
                                        sel_index += 1
                                    End If
                                End If
                            Loop
                            Call SortAscending(dropList)
                            ' Finds the stored reference's position after sorting. sel_index ends
                            ' at UBound + 1 and is passed as the list length.
                            For sel_index = 1 To UBound(dropList)
                                If dropList(sel_index).Value = ev_action.run_event_ref.ToString Then
                                    filter = sel_index
                                End If
                            Next


                            sb.Append("<tr>")
                            sb.Append(HTML_StartCell("tablecellremovedelaydv", 1, 0, False, 0))
                            sb.Append(ActionAddDropList("Remove Delayed Event Trigger for:", "run_event_ref", dropList, sel_index, filter, True))

                            sb.Append("</td>")
                            sb.Append("</tr>" & vbCrLf)

                            sb.Append("</table>" & vbCrLf)


                        ' Cancel-event action: other events are listed by name, followed by a
                        ' final Cancel ALL Events entry.
                        Case action_type_value.ACTION_CANCEL_EVENT
                            sb.Append(HTML_StartTable(0, 1, 90))
                            ReDim dropList(0)
                            dropList(0).Name = ""
                            dropList(0).Value = ""
                            enu_event = CType(EV_Request(EventList_Request.Get_Enumerator, 0), clsEventEnumeration)


                            sel_index = 1

                            Do While enu_event.Finished = False
                                ev = enu_event.GetNext
                                If Not ev Is Nothing Then
                                    ReDim Preserve dropList(sel_index)
                                    If ev.Name.ToLower <> e1.Name.ToLower Then
                                        dropList(sel_index).Name = ev.group & " " & ev.Name
                                        ' Unlike the run-event list, the value here is the event
                                        ' name, matching how cancel_event_name is stored.
                                        dropList(sel_index).Value = ev.Name
                                        sel_index += 1
                                    End If
                                End If
                            Loop
                            Call SortAscending(dropList)
                            For sel_index = 1 To UBound(dropList)
                                ' Finds the stored name's position after sorting. If none matches,
                                ' filter is left unchanged.
                                If dropList(sel_index).Value = ev_action.cancel_event_name Then
                                    filter = sel_index
                                End If
                            Next

                            ' The catch-all entry goes after the events. With three other events,
                            ' UBound is 3 and the loop leaves sel_index at 4, which becomes 5. The
                            ' array then grows to 0..5, Cancel ALL Events lands at position 4, and
                            ' 5 is passed as the length.
                            sel_index += 1

                            ReDim Preserve dropList(sel_index)

                            dropList(sel_index - 1).Name = "Cancel ALL Events"
                            dropList(sel_index - 1).Value = "*"
                            ' A stored * selects the catch-all entry.
                            If ev_action.cancel_event_name = "*" Then
                                filter = sel_index - 1
                            End If

                            sb.Append(ActionAddDropList("Select Event:", "cancel_event", dropList, sel_index, filter, True))
                            sb.Append("</table>" & vbCrLf)

                        ' Wait action: minutes, seconds and milliseconds in separate text boxes.
                        Case action_type_value.ACTION_WAIT

                            sb.Append(HTML_StartTable(0, 1, 90))
                            sb.Append(ActionAddTextBox("Wait Minutes:", "wait_minutes", ev_action.wait_minutes, 4))
                            sb.Append(ActionAddTextBox("Wait Seconds:", "wait_seconds", ev_action.wait_seconds, 4))
                            sb.Append(ActionAddTextBox("Wait Milliseconds:", "wait_ms", ev_action.wait_ms, 4))
                            sb.Append("</table>" & vbCrLf)

                        ' Dial and disconnect both read dial_connection_name but post it under
                        ' different field names.
                        Case action_type_value.ACTION_DIAL_MODEM
                            sb.Append(HTML_StartTable(0, 1, 90))
                            sb.Append(ActionAddTextBox("Connection Name:", "dial_connection_name", ev_action.dial_connection_name, 32))
                            sb.Append("</table>" & vbCrLf)

                        Case action_type_value.ACTION_DISCONNECT_MODEM
                            sb.Append(HTML_StartTable(0, 1, 90))
                            sb.Append(ActionAddTextBox("Connection Name:", "dial_disconnect_name", ev_action.dial_connection_name, 32))
                            sb.Append("</table>" & vbCrLf)

                        ' Infrared action: a script block, a command text area, zone and key
                        ' pickers, and image buttons that drive the script.
                        Case action_type_value.ACTION_INFRARED

                            sb.Append("<script>" & vbCrLf)
                            sb.Append("function buildList()" & vbCrLf)
                            sb.Append("{" & vbCrLf)
                            ' buildList appends the chosen zone in brackets and then the chosen
                            ' key, adding a comma only if the command already has text. Existing
                            ' A, zone Z1 and key K give A,[Z1]K; with no zone the result is A,K.
                            sb.Append("    zonevalue = iractionform.elements[""irzone""].value;" & vbCrLf)
                            sb.Append("    keyvalue = iractionform.elements[""irkey""].value;" & vbCrLf)
                            sb.Append("    irvalue = iractionform.elements[""infrared""].value;" & vbCrLf)
                            sb.Append("    if (irvalue.length == 0) {" & vbCrLf)
                            sb.Append("        scomma = '';" & vbCrLf)
                            sb.Append("    } else {" & vbCrLf)
                            sb.Append("        scomma = ',';" & vbCrLf)
                            sb.Append("    }" & vbCrLf)
                            sb.Append("    if (zonevalue.length != 0) {" & vbCrLf)
                            sb.Append("        irvalue = irvalue + scomma + '[' + zonevalue + ']';" & vbCrLf)
                            sb.Append("    }" & vbCrLf)
                            sb.Append("    if (keyvalue.length != 0) {" & vbCrLf)
                            sb.Append("        if (zonevalue.length == 0) {" & vbCrLf)
                            sb.Append("            irvalue = irvalue + scomma + keyvalue;" & vbCrLf)
                            sb.Append("        } else {" & vbCrLf)
                            sb.Append("            irvalue = irvalue + keyvalue;" & vbCrLf)
                            sb.Append("        }" & vbCrLf)
                            sb.Append("    }" & vbCrLf)
                            sb.Append("    iractionform.elements[""infrared""].value = irvalue;" & vbCrLf)
                            ' The warning only raises an alert; it does not shorten the text.
                            sb.Append("    if (irvalue.length > 255) {" & vbCrLf)
                            sb.Append("        alert('Warning: Only 255 characters are allowed - you will lose data when you save this event.');" & vbCrLf)
                            sb.Append("    }" & vbCrLf)
                            sb.Append("}" & vbCrLf)
                            ' AddPause appends a bare comma to the command text, and ClearAll
                            ' empties it.
                            sb.Append("function AddPause()" & vbCrLf)
                            sb.Append("{" & vbCrLf)
                            sb.Append("    irvalue = iractionform.elements[""infrared""].value;" & vbCrLf)
                            sb.Append("    irvalue = irvalue + ',';" & vbCrLf)
                            sb.Append("    iractionform.elements[""infrared""].value = irvalue;" & vbCrLf)
                            sb.Append("    if (irvalue.length > 255) {" & vbCrLf)
                            sb.Append("        alert('Warning: Only 255 characters are allowed - you will lose data when you save this event.');" & vbCrLf)
                            sb.Append("    }" & vbCrLf)
                            sb.Append("}" & vbCrLf)
                            sb.Append("function ClearAll()" & vbCrLf)
                            sb.Append("{" & vbCrLf)
                            sb.Append("    iractionform.elements[""infrared""].value = '';" & vbCrLf)
                            sb.Append("}" & vbCrLf)
                            sb.Append("</script>" & vbCrLf)

                            sb.Append(HTML_StartTable(0, 1, 90))

                            sb.Append("<tr>")
                            sb.Append(HTML_StartCell("", 1, 0, False, 0))

                            sb.Append("<tr>")
                            sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, False, 0))
                            sb.Append("Infrared Command:")
                            sb.Append("</td>")
                            sb.Append(HTML_StartCell("", 1, 0, False, 0))


                            ' The command text lives in the field named infrared, which every
                            ' script function reads and writes.
                            sb.Append(FormTextArea("", "infrared", ev_action.infrared, 3, 50))
                            sb.Append("<br>Use $# to substitute voice command words for I/R keys, IE: $2,$3 to insert the second and third word from the voice command that triggered the event")
                            sb.Append("</td>")
                            sb.Append("</tr>" & vbCrLf)
                            sb.Append("</td></tr>" & vbCrLf)

                            ' maxindex is UBound + 1, the entry count. For an empty list UBound is
                            ' -1, so maxindex is 0 and a hidden empty irzone is written instead,
                            ' which keeps buildList's lookup of irzone working.
                            dropList = GetIRZoneDropList()
                            maxindex = UBound(dropList) + 1
                            If maxindex > 0 Then
                                sb.Append(ActionAddDropList("Zone", "irzone", dropList, maxindex, 0, False))
                            Else
                                sb.Append(AddHidden("irzone", ""))
                            End If
                            ' The key list is built the same way; an empty list writes a hidden
                            ' empty irkey for the same reason.
                            dropList = GetIRSignalDropList()
                            maxindex = UBound(dropList) + 1
                            If maxindex > 0 Then
                                sb.Append(ActionAddDropList("Signal/Key", "irkey", dropList, maxindex, 0, False))
                            Else
                                sb.Append(AddHidden("irkey", ""))
                            End If

                            sb.Append("<tr>")
                            sb.Append(HTML_StartCellW("", 1, 160, 1, True, False))
                            sb.Append(Web_UI_Util_Post.AddNBSP(23))
                            sb.Append(HTML_StartCell("", 1, 2, False, 0))
                            ' These images call the script functions on click. They are not submit
                            ' buttons, so nothing is posted until Update is pressed.
                            sb.Append("<img border=""0"" src=""/images/BravoBex/button_ir_add.gif"" OnClick='buildList()'>")
                            sb.Append(Web_UI_Util_Post.AddNBSP(2))
                            sb.Append("<img border=""0"" src=""/images/BravoBex/button_ir_pause.gif"" OnClick='AddPause()'>")
                            sb.Append(Web_UI_Util_Post.AddNBSP(2))
                            sb.Append("<img border=""0"" src=""/images/BravoBex/button_ir_clear.gif"" OnClick='ClearAll()'>")
                            sb.Append("</td>")
                            sb.Append("</tr>" & vbCrLf)

                            sb.Append("</table>" & vbCrLf)

                        ' Plug-in action: ModActionPlugin renders the plug-in's own controls for
                        ' the chosen action set.
                        Case action_type_value.ACTION_PLUGIN_ACTION
                            Dim temp_str As String = ""
                            ' The action set name comes from the working event first. When that is
                            ' empty, it is derived from the action's stored pi_actions.
                            temp_str = e1.action_plugin_index
                            sb.Append("Configure the Action Below")
                            ' The current table is closed here and a separate bordered table is
                            ' opened for the plug-in's markup.
                            sb.Append("</table>" & vbCrLf)
                            sb.Append("<br>" & vbCrLf)
                            sb.Append(HTML_StartTable(1, 1, 75))
                            sb.Append("<tr>")
                            If temp_str Is Nothing Then temp_str = ""
                            If temp_str = "" Then

                                temp_str = GetActionSetName(ev_action.pi_actions, "")
                            End If

                            sb.Append(ModActionPlugin(ev_action.pi_actions, temp_str))
                            sb.Append("</table>" & vbCrLf)
                            sb.Append("<br>")
                            sb.Append(HTML_StartTable(1, 1, 90))
                            ' This button posts under the name action_edit, the same name as the
                            ' Edit button.
                            sb.Append(FormGraphicInputButton("action_edit", "/images/BravoBex/button_check_changes.gif", "Check", "Check your changes", ""))

                        ' Script action: a list of files from the scripts folder, and in advanced
                        ' view a name box, a parameter box, a statement box and run options.
                        Case action_type_value.ACTION_SCRIPT

                            Dim scriptname As String = ""
                            Dim scriptparams As String = ""

                            ' Files come from the scripts folder under gExePath. A Nothing result
                            ' gives a list holding only the blank entry.
                            scripts = GetListOfFiles(gExePath & "\scripts\", "*.*")
                            If scripts Is Nothing Then
                                ReDim dropList(0)
                                dropList(0).Name = ""
                                dropList(0).Value = ""
                            Else
                                ' One slot per file after the blank at position 0, plus one spare
                                ' slot at the end.
                                ReDim dropList(UBound(scripts) + 2)
                                dropList(0).Name = ""
                                dropList(0).Value = ""
                                For m = 0 To UBound(scripts)
                                    dropList(m + 1).Name = scripts(m)
                                    dropList(m + 1).Value = scripts(m)
                                Next
                            End If

                            ' Splits the stored script at its first opening parenthesis. For
                            ' lights.vb(a,b), the name is lights.vb and the parameters keep their
                            ' parentheses as (a,b).
                            scriptname = ev_action.script
                            pos = InStr(scriptname, "(")
                            If pos <> 0 Then
                                scriptname = Mid(scriptname, 1, pos - 1)
                                scriptparams = Mid(ev_action.script, pos)
                            Else
                                scriptparams = ""
                            End If

                            If UBound(dropList) > 0 Then
                                ' Looks for the script name case-insensitively after trimming. On
                                ' a match, pos is set to UBound before Exit For; otherwise the
                                ' loop leaves pos at UBound + 1. pos is then passed as the list
                                ' length.
                                For pos = 1 To UBound(dropList)

                                    If dropList(pos).Name.Trim.ToLower = scriptname.Trim.ToLower Then
                                        sel_index = pos
                                        pos = UBound(dropList)
                                        Exit For
                                    End If
                                Next
                            End If

                            sb.Append(HTML_StartTable(0, 1, 90))
                            ' sel_index stays 0, the blank entry, when the stored name is not
                            ' among the files.
                            sb.Append(ActionAddDropList("Existing script:", "script", dropList, pos, sel_index, True))
                            sTemp = ""

                            If gAdvancedEventEdit = True Then
                                sTemp = ""
                                ' A script beginning with & is a statement rather than a file, so
                                ' it goes in the statement box and the parameter box is cleared.
                                If Mid(ev_action.script, 1, 1) = "&" Then
                                    body = ev_action.script
                                    scriptparams = ""
                                Else
                                    body = ""
                                    ' A name that matched no file goes in the free-text name box
                                    ' so it is not lost.
                                    If sel_index = 0 Then
                                        sTemp = scriptname
                                    End If
                                End If

                                sb.Append("<tr>")
                                sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, False, 0))
                                sb.Append("Existing or new script name:")
                                sb.Append("</td>")
                                sb.Append(HTML_StartCell("", 1, 0, False, 0))
                                sb.Append(FormTextBox("", "new_script", sTemp, 65))
                                sb.Append("</td>")
                                sb.Append(HTML_StartCell("", 1, 3, False, 0))
                                sb.Append(FormGraphicInputButton("action_edit", "/images/BravoBex/open_script_window.gif", "Update", "Show script for editing", ""))

                                sb.Append("</td>")
                                sb.Append("</tr>" & vbCrLf)

                                ' get optional params for the script
                                sb.Append("<tr>")
                                sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, True, 0))
                                sb.Append("Optional parameters (function,param)<br> ie: (""main"",""lights"")")
                                sb.Append("</td>")
                                sb.Append(HTML_StartCell("", 1, 0, False, 0))
                                ' Parameters keep their surrounding parentheses, as split off
                                ' above.
                                sb.Append("<textarea class=""formtext"" name=""script_parms"" rows=""2"" cols=""60"">" & scriptparams & "</textarea>")

                                sb.Append("</td>")
                                sb.Append("</tr>" & vbCrLf)

                                sb.Append("<tr>")
                                sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, True, 0))
                                sb.Append("OR Script Statement:<br>ie: &hs.speak ""hello""")
                                sb.Append("</td>")
                                sb.Append(HTML_StartCell("", 1, 0, False, 0))
                                sb.Append("<textarea class=""formtext"" name=""script_statement"" rows=""2"" cols=""60"">" & body & "</textarea>")
                                sb.Append("</td>")
                                sb.Append("</tr>" & vbCrLf)

                                ' The run options appear only in advanced view; either one being
                                ' set forces that view through the header check.
                                sb.Append(ActionAddCheckbox("Wait for script to finish:", "script_wait", ev_action.script_wait))
                                sb.Append(ActionAddCheckbox("Only allow one instance to run:", "script_single_instance", ev_action.script_single_instance))
                            End If
                            sb.Append("</table>" & vbCrLf)


                        ' Email action: address, subject and attachment text boxes, plus a
                        ' multi-line body.
                        Case action_type_value.ACTION_EMAIL
                            sb.Append(HTML_StartTable(0, 1, 90))
                            sb.Append(ActionAddTextBox("To:", "email_to", ev_action.email_to, 40))
                            sb.Append(ActionAddTextBox("From:", "email_from", ev_action.email_from, 40))
                            sb.Append(ActionAddTextBox("Subject:", "email_subject", ev_action.email_subject, 80))

                            sb.Append("<tr>")
                            sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, False, 0))
                            sb.Append("Message:")
                            sb.Append("</td>")
                            sb.Append(HTML_StartCell("", 1, 0, False, 0))
                            sb.Append("<textarea class=""formtext"" name=""email_body"" rows=""6"" cols=""80"">" & ev_action.email_body & "</textarea>")

                            sb.Append("</td>")
                            sb.Append("</tr>" & vbCrLf)

                            sb.Append(ActionAddTextBox("File Attachment:", "email_attachment", ev_action.email_attachment, 80))


                            sb.Append("</table>" & vbCrLf)

                        ' Audio file action: shows the current file name and a separate upload
                        ' form for a new file.
                        Case action_type_value.ACTION_CHOOSE_AUDIO_FILE
                            sb.Append(HTML_StartTable(0, 1, 90))
                            If gAdvancedEventEdit Then
                                ' audio_wait is copied into checked before the checkbox is drawn;
                                ' the speech options use the same pattern.
                                If ev_action.audio_wait = True Then
                                    checked = True
                                Else
                                    checked = False
                                End If
                                sb.Append(ActionAddCheckbox("Wait for wave play to finish:", "audio_wait", checked))

                                sb.Append(ActionAddTextBox("Host(<i>host:instance</i>):", "audio_host", ev_action.audio_host, 42))

                            End If

                            ' ugly but it works
                            sb.Append("<tr>")
                            sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, True, 0))
                            sb.Append("Current wave File:")
                            sb.Append("</td>")
                            sb.Append(HTML_StartCell("", 1, 0, False, 0))
                            sb.Append(ev_action.wave_file)

                            sb.Append("</td>")
                            sb.Append("</tr>" & vbCrLf)

                            sb.Append("<tr>")
                            sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, True, 0))
                            sb.Append("New File:")
                            sb.Append("<br>&nbsp;")

                            sb.Append("</td>" & vbCrLf)
                            ' The action's form is closed here because a file upload needs its own
                            ' form with multipart encoding. Everything after this point belongs to
                            ' the upload form.
                            sb.Append("</form>" & vbCrLf & vbCrLf)

                            ' The upload form posts as multipart/form-data, with the server's web
                            ' encoding as its charset.
                            sb.Append("<form enctype=""multipart/form-data"" name=""wfileform"" method=""post"" accept-charset=""" & Web_Server.WebEncoding.WebName & """>" & vbCrLf)
                            sb.Append(HTML_StartCell("", 1, 0, False, 0) & vbCrLf)
                            sb.Append(vbCrLf)
                            sb.Append("<INPUT TYPE=""HIDDEN"" NAME=""_charset_"">" & vbCrLf)
                            sb.Append("<script language=""javascript"">                                                         " & vbCrLf)
                            ' GetName shortens the chosen path to at most 24 characters for
                            ' display. For C:\sounds\doorbell_long_name_file.wav, the part after
                            ' the last backslash is doorbell_long_name_file.wav, still 27
                            ' characters long. The recursive call then finds no slash and returns
                            ' ... plus the last 21 characters.
                            sb.Append("  function GetName(infile){                                                              " & vbCrLf)
                            sb.Append("      var res;                                                                           " & vbCrLf)
                            sb.Append("      var i;                                                                             " & vbCrLf)
                            sb.Append("      var MaxLn = 24;                                                                    " & vbCrLf)
                            sb.Append("                                                                                         " & vbCrLf)
                            sb.Append("      res = '';                                                                          " & vbCrLf)
                            sb.Append("      if(infile.length > MaxLn) {                                                        " & vbCrLf)
                            sb.Append("          i = infile.lastIndexOf('/');                                                   " & vbCrLf)
                            sb.Append("          if (i < 1) {                                                                   " & vbCrLf)
                            sb.Append("              i = infile.lastIndexOf('\\');                                              " & vbCrLf)
                            sb.Append("              if (i < 1) {                                                               " & vbCrLf)
                            sb.Append("                  res = '...' + infile.substr((infile.length - (MaxLn - 3)),(MaxLn - 3)) " & vbCrLf)
                            sb.Append("              } else {                                                                   " & vbCrLf)
                            sb.Append("                  res = infile.substr(i+1,(infile.length - (i+1)))                       " & vbCrLf)
                            sb.Append("                     }                                                                   " & vbCrLf)
                            sb.Append("          } else {                                                                       " & vbCrLf)
                            sb.Append("              res = infile.substr(i+1,(infile.length - (i+1)))                           " & vbCrLf)
                            sb.Append("                 }                                                                       " & vbCrLf)
                            sb.Append("      }                                                                                  " & vbCrLf)
                            sb.Append("      else {                                                                             " & vbCrLf)
                            sb.Append("          res = infile;                                                                  " & vbCrLf)
                            sb.Append("      }                                                                                  " & vbCrLf)
                            sb.Append("                                                                                         " & vbCrLf)
                            sb.Append("      if (res.length > MaxLn) {                                                          " & vbCrLf)
                            sb.Append("          res = GetName(res);                                                            " & vbCrLf)
                            sb.Append("          return res;                                                                    " & vbCrLf)
                            sb.Append("      } else {                                                                           " & vbCrLf)
                            sb.Append("          return res                                                                     " & vbCrLf)
                            sb.Append("      }                                                                                  " & vbCrLf)
                            sb.Append("  }                                                                                      " & vbCrLf)
                            sb.Append("</script>                                                                                " & vbCrLf)
                            sb.Append("<br>" & vbCrLf)
                            ' The real file input is fully transparent and stacked above the
                            ' disabled name box and the Select button. Those two are shifted up 22
                            ' pixels to sit beneath it, so clicks land on the file input while the
                            ' page shows the shortened name.
                            sb.Append("<INPUT id='wavefile' style='POSITION:relative; Z-INDEX: 101; FILTER: alpha(opacity=0); " & vbCrLf)
                            sb.Append("                     WIDTH: 350px; cursor: hand' type='file' name='wavefile'" & vbCrLf)
                            sb.Append("                     ACCEPT='audio/mpeg' " & vbCrLf)
                            sb.Append("                     onChange='document.all.txt_FileName.value=GetName(document.all.wavefile.value);' >" & vbCrLf)
                            sb.Append("<br>")
                            sb.Append("<textarea rows='1' disabled='True' id='txt_FileName' style='Z-INDEX:  99; POSITION: relative; TOP: -22px; Width: 265'></textarea>" & vbCrLf)
                            sb.Append("<input type='Button' class='formbutton' id='btn_Browse' style='Z-INDEX: 100; POSITION: relative; TOP: -22px; Width:80' value='Select'>" & vbCrLf)
                            sb.Append("<input type='Submit' class='formbutton' id='btn_Upload' value='Upload' style='POSITION: relative; TOP: -22px;'>" & vbCrLf)
                            sb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "Note: WAV file uploads may take a long period of time.</font><br>" & vbCrLf & vbCrLf)

                            ' The upload form carries the page link, so its post returns to this
                            ' page.
                            sb.Append(AddHidden("ref_page", lnk))
                            sb.Append("</td>" & vbCrLf)
                            sb.Append("</form>" & vbCrLf & vbCrLf)

                            sb.Append("</tr>" & vbCrLf & vbCrLf)
                            sb.Append("</table>" & vbCrLf & vbCrLf)

                        ' Thermostat action: lists only devices with misc bit 64 set, then the
                        ' thermostat commands for the chosen device.
                        Case action_type_value.ACTION_THERMOSTAT
                            sb.Append(HTML_StartTable(0, 1, 90))
                            filter = 1
                            sel_index = 0
                            ReDim dropList(1)
                            dropList(0).Name = ""
                            dropList(0).Value = ""
                            If DeviceListSL.Count = 0 Then

                            Else
                                enu = CType(DV_Request(DeviceList_Request.Get_Enumerator, 0), clsDeviceEnumeration)
                                Do While enu.Finished = False
                                    dv = enu.GetNext
                                    If Not dv Is Nothing Then
                                        If (dv.misc And 64) = 64 Then
                                            ' filter is raised before the array grows. After n
                                            ' thermostats the array has n + 2 slots, the entries
                                            ' sit at 1..n, and filter (n + 1) is passed as the
                                            ' length.
                                            filter += 1
                                            ReDim Preserve dropList(filter)
                                            dropList(filter - 1).Name = DeviceName(dv)
                                            dropList(filter - 1).Value = CType(dv.ref, String)

                                            ' The stored device reference selects its entry, or 0
                                            ' (the blank) if it is absent.
                                            If ev_action.device_refs = dv.ref Then
                                                sel_index = filter - 1
                                            End If
                                        End If
                                    End If
                                Loop
                            End If

                            sb.Append(ActionAddDropList("Thermostat:", "devlist", dropList, filter, sel_index, True))

                            ' Commands are offered only after a thermostat is chosen.
                            If ev_action.device_refs <> 0 Then


                                ' Positions 0 and 1 both carry value 0, so for every command its
                                ' position equals the stored value + 1. Value 0 is Set mode off at
                                ' position 1; value 5 is Set cool setpoint at position 6.
                                ReDim dropList(12)
                                dropList(0).Name = ""
                                dropList(0).Value = CType(0, String)
                                dropList(1).Name = "Set mode off"
                                dropList(1).Value = CType(0, String)
                                dropList(2).Name = "Set mode heat"
                                dropList(2).Value = CType(1, String)
                                dropList(3).Name = "Set mode cool"
                                dropList(3).Value = CType(2, String)
                                dropList(4).Name = "Set mode auto"
                                dropList(4).Value = CType(3, String)

                                dropList(5).Name = "Set heat setpoint"
                                dropList(5).Value = CType(4, String)
                                dropList(6).Name = "Set cool setpoint"
                                dropList(6).Value = CType(5, String)

                                dropList(7).Name = "Set fan on"
                                dropList(7).Value = CType(6, String)
                                dropList(8).Name = "Set fan auto"
                                dropList(8).Value = CType(7, String)

                                dropList(9).Name = "Raise heat setpoint by 1 degree"
                                dropList(9).Value = CType(8, String)
                                dropList(10).Name = "Lower heat setpoint by 1 degree"
                                dropList(10).Value = CType(9, String)
                                dropList(11).Name = "Raise cool setpoint by 1 degree"
                                dropList(11).Value = CType(10, String)
                                dropList(12).Name = "Lower cool setpoint by 1 degree"
                                dropList(12).Value = CType(11, String)

                                ' Thirteen entries, at positions 0 to 12; therm_action + 1 selects
                                ' the stored command as described above.
                                sb.Append(ActionAddDropList("Action:", "therm_action", dropList, 13, ev_action.therm_action + 1, True))

                                ' Only the two set-point commands, values 4 and 5, need a number;
                                ' the rest need no input.
                                Select Case ev_action.therm_action
                                    Case 5
                                        sb.Append(ActionAddTextBox("Cool Setpoint:", "therm_cool_setpoint", ev_action.therm_cool_setpoint, 3))
                                    Case 4
                                        sb.Append(ActionAddTextBox("Heat Setpoint:", "therm_heat_setpoint", ev_action.therm_heat_setpoint, 3))
                                End Select


                            End If

                            sb.Append("</table>" & vbCrLf)

                        ' Speak-text action: the text to speak, and in advanced view the wait,
                        ' phone-routing and host options.
                        Case action_type_value.ACTION_SPEAK_TEXT

                            sb.Append(HTML_StartTable(0, 1, 90))

                            sb.Append("<tr>")
                            sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, False, 0))
                            sb.Append("Speak:")
                            sb.Append("</td>")
                            sb.Append(HTML_StartCell("", 1, 0, False, 0))
                            sb.Append("<textarea class=""formtext"" name=""ev_speak"" rows=""3"" cols=""80"">" & ev_action.speak_string & "</textarea>")

                            sb.Append("</td>")
                            sb.Append("</tr>" & vbCrLf)

                            If gAdvancedEventEdit Then
                                If ev_action.audio_wait = True Then
                                    checked = True
                                Else
                                    checked = False
                                End If
                                sb.Append(ActionAddCheckbox("Wait for speech to finish:", "audio_wait", checked))
                                ' The phone-routing checkbox appears only when a phone object
                                ' exists with at least one line.
                                If gPhoneApp IsNot Nothing AndAlso gPhoneApp.NumLines > 0 Then
                                    If ev_action.speak_to_phone = True Then
                                        checked = True
                                    Else
                                        checked = False
                                    End If
                                    sb.Append(ActionAddCheckbox("Route to phone if triggered by phone:", "speak_to_phone", checked))
                                End If

                                ' The host field is part of the advanced options, so a non-empty
                                ' host keeps the page in advanced view.
                                sb.Append(ActionAddTextBox("Host(<i>host:instance</i>):", "audio_host", ev_action.audio_host, 42))
                                sb.Append("<tr>")
                                sb.Append(HTML_StartCell("", 1, 0, False, 0))
                                sb.Append("</td>")
                                sb.Append(HTML_StartCell("", 1, 0, False, 0))
                                sb.Append("<br>Use $$time to speak the time and $$date to speak the date")
                                sb.Append("</td>")
                                sb.Append("</tr>" & vbCrLf)

                            End If

                            sb.Append("</table>" & vbCrLf)
                        ' Pause, unpause, mute and unmute share one pattern: a label plus, in
                        ' advanced view, the audio host field.
                        Case action_type_value.ACTION_AUDIO_PAUSE
                            sb.Append(HTML_StartTable(0, 1, 90))
                            sb.Append("Pause Audio")
                            If gAdvancedEventEdit Then
                                sb.Append(ActionAddTextBox("Host(<i>host:instance</i>):", "audio_host", ev_action.audio_host, 42))
                            End If
                            sb.Append("</table>" & vbCrLf)

                        Case action_type_value.ACTION_AUDIO_UNPAUSE
                            sb.Append(HTML_StartTable(0, 1, 90))
                            sb.Append("UnPause Audio")
                            If gAdvancedEventEdit Then
                                sb.Append(ActionAddTextBox("Host(<i>host:instance</i>):", "audio_host", ev_action.audio_host, 42))
                            End If
                            sb.Append("</table>" & vbCrLf)

                        Case action_type_value.ACTION_AUDIO_MUTE
                            sb.Append(HTML_StartTable(0, 1, 90))
                            sb.Append("Mute Audio")
                            If gAdvancedEventEdit Then
                                sb.Append(ActionAddTextBox("Host(<i>host:instance</i>):", "audio_host", ev_action.audio_host, 42))
                            End If
                            sb.Append("</table>" & vbCrLf)

                        Case action_type_value.ACTION_AUDIO_UNMUTE
                            sb.Append(HTML_StartTable(0, 1, 90))
                            sb.Append("UnMute Audio")
                            If gAdvancedEventEdit Then
                                sb.Append(ActionAddTextBox("Host(<i>host:instance</i>):", "audio_host", ev_action.audio_host, 42))
                            End If
                            sb.Append("</table>" & vbCrLf)

                        ' Device-status action: one device list. A stored comma-separated list
                        ' selects by its first reference.
                        Case action_type_value.ACTION_DEVICE_STATUS
                            dv = Nothing
                            If ev_action.device_refs <> "" Then
                                ' check if ev_action.device_refs contains a comma
                                If InStr(ev_action.device_refs, ",") > 0 Then
                                    ' For device_refs 12,15, only 12 is looked up, as key K12.
                                    zrefs = Split(ev_action.device_refs, ",")
                                    dv = CType(DeviceListSL("K" & zrefs(0)), DeviceClass)
                                Else
                                    dv = CType(DeviceListSL("K" & Trim(ev_action.device_refs)), DeviceClass)

                                End If
                            End If
                            sb.Append(HTML_StartTable(0, 1, 90))
                            ReDim dropList(1)
                            dropList(0).Name = ""
                            dropList(0).Value = ""
                            filter = 1
                            sel_index = 0
                            If DeviceListSL.Count = 0 Then

                            Else
                                enu = CType(DV_Request(DeviceList_Request.Get_Enumerator, 0), clsDeviceEnumeration)
                                Do While enu.Finished = False
                                    d1 = enu.GetNext
                                    If Not d1 Is Nothing Then
                                        ' Devices with misc bit 64 are left out of this list.
                                        If (d1.misc And 64) = 64 Then
                                            Continue Do
                                        End If

                                        ' The array is grown one past the slot being written, so
                                        ' it always keeps a spare trailing slot; filter ends as
                                        ' the length passed to the list.
                                        ReDim Preserve dropList(filter + 1)
                                        dropList(filter).Name = DeviceNameFill(d1)
                                        dropList(filter).Value = d1.ref.ToString
                                        filter += 1

                                    End If
                                Loop
                            End If
                            SortAscending(dropList)

                            ' Selects the first entry whose value matches the device. The
                            ' sel_index = 0 test stops later duplicates from overriding it.
                            If dv IsNot Nothing Then
                                For j = 0 To filter - 1
                                    If dropList(j).Value = dv.ref.ToString And sel_index = 0 Then
                                        sel_index = j
                                    End If
                                Next
                            End If

                            sb.Append(ActionAddDropList("Device:", "devlist", dropList, filter, sel_index, True))
                            sb.Append("</table>" & vbCrLf)

                        ' Z-Wave action: a list of action kinds filtered by what the installed
                        ' devices support, followed by controls for the chosen kind.
                        Case action_type_value.ACTION_ZWAVE
                            zw_sel = 0
                            ' The action kinds come from the ZWave_EventAction_Type enum values,
                            ' in the order GetValues returns them.
                            zw_types = CType([Enum].GetValues(GetType(ZWave_EventAction_Type)), Integer())
                            zw_count = zw_types.Length
                            has_cooper = False
                            has_protection = False
                            has_meter = False
                            enu = Nothing
                            ' One pass over the devices sets three capability flags, using only
                            ' devices with misc bit 4096 and a node id above 0. The flags decide
                            ' which kinds are listed.
                            enu = CType(DV_Request(DeviceList_Request.Get_Enumerator, Nothing), clsDeviceEnumeration)
                            If enu IsNot Nothing Then
                                Do While enu.Finished = False
                                    d1 = enu.GetNext
                                    If d1 IsNot Nothing Then
                                        If (d1.misc And 4096) <> 0 Then
                                            If d1.zwave_nodeid > 0 Then
                                                ' A device passing the class 117 check enables the
                                                ' protection kind, and one passing class 50 enables
                                                ' the meter-reset kind.
                                                If d1.ZWave_CheckClass(CType(117, Zensys.ZWave.CommandClasses.Types)) Then
                                                    has_protection = True
                                                End If
                                                If d1.ZWave_CheckClass(CType(50, Zensys.ZWave.CommandClasses.Types)) Then
                                                    has_meter = True
                                                End If
                                                ' Manufacturer id 26 devices set has_cooper only
                                                ' when IsCooperSceneController returns False for
                                                ' them. has_cooper gates the two panic-mode kinds.
                                                If d1.zwave_MFG_ID = 26 Then
                                                    If Not clsZwave.IsCooperSceneController(d1) Then
                                                        has_cooper = True
                                                    End If
                                                End If
                                                ' The scan stops early once all three flags are set,
                                                ' since further devices cannot change them.
                                                If has_cooper And has_protection And has_meter Then
                                                    Exit Do
                                                End If
                                            End If
                                        End If
                                    End If
                                Loop
                            End If

                            ' The list is shortened by 2 without protection, and by 1 each without
                            ' has_cooper or has_meter. Kinds that are dropped reuse their slot
                            ' below.
                            ReDim dropList(zw_count - IIf(Not has_protection, 2, 0) - IIf(Not has_cooper, 1, 0) - IIf(Not has_meter, 1, 0))
                            dropList(0).Name = ""
                            dropList(0).Value = "0"
                            zw_index = 1
                            ' zw_index is the next slot. A dropped kind first decrements it, so
                            ' the shared increment at the end leaves it unchanged and the next
                            ' kind writes to the same slot. An enum value with no Case here still
                            ' advances zw_index, leaving its slot empty.
                            For j = 0 To zw_count - 1
                                Select Case zw_types(j)
                                    Case 2
                                        dropList(zw_index).Name = "All Lights OFF"
                                        dropList(zw_index).Value = zw_types(j).ToString
                                    Case 1
                                        dropList(zw_index).Name = "All Lights ON"
                                        dropList(zw_index).Value = zw_types(j).ToString
                                    Case 6
                                        dropList(zw_index).Name = "Poll a Node"
                                        dropList(zw_index).Value = zw_types(j).ToString
                                    Case 4
                                        dropList(zw_index).Name = "Scene OFF"
                                        dropList(zw_index).Value = zw_types(j).ToString
                                    Case 3
                                        dropList(zw_index).Name = "Scene ON"
                                        dropList(zw_index).Value = zw_types(j).ToString
                                    Case 102
                                        If Not has_cooper Then
                                            zw_index = zw_index - 1
                                        Else
                                            dropList(zw_index).Name = "Start Cooper's Panic Mode"
                                            dropList(zw_index).Value = zw_types(j).ToString
                                        End If
                                    Case 103
                                        If Not has_cooper Then
                                            zw_index = zw_index - 1
                                        Else
                                            dropList(zw_index).Name = "Turn Off Cooper's Panic Mode"
                                            dropList(zw_index).Value = zw_types(j).ToString
                                        End If
                                    Case 5
                                        If Not has_protection Then
                                            zw_index = zw_index - 1
                                        Else
                                            dropList(zw_index).Name = "Set Protection Mode"
                                            dropList(zw_index).Value = zw_types(j).ToString
                                        End If
                                    Case 101
                                        dropList(zw_index).Name = "Turn OFF a Device's Indicators"
                                        dropList(zw_index).Value = zw_types(j).ToString
                                    Case 100
                                        dropList(zw_index).Name = "Turn ON a Device's Indicators"
                                        dropList(zw_index).Value = zw_types(j).ToString
                                    Case 7
                                        If Not has_meter Then
                                            zw_index = zw_index - 1
                                        Else
                                            dropList(zw_index).Name = "Reset Meter Accumulations"
                                            dropList(zw_index).Value = zw_types(j).ToString
                                        End If
                                End Select
                                ' Records the slot of the stored kind as the selection.
                                If ev_action.zwave_action_subtype = zw_types(j) Then
                                    zw_sel = zw_index
                                End If
                                zw_index = zw_index + 1
                            Next

                            sb.Append(HTML_StartTable(0, 1, 90))
                            ' The full array length is passed as the count.
                            sb.Append(ActionAddDropList("Select Z-Wave Action", "zwave_action", dropList, dropList.Length, zw_sel, True))

                            ' Indicator kinds (100 turns indicators on, 101 turns them off) need a
                            ' device and a button, and for turning on, possibly a level.
                            If ev_action.zwave_action_subtype = 100 Or ev_action.zwave_action_subtype = 101 Then
                                zw_sel = 0
                                ' Default button list, used when no device is selected: All
                                ' Buttons with value -1, then Button 1 to Button 5.
                                ReDim buttons(5)
                                buttons(0).Name = "All Buttons"
                                buttons(0).Value = "-1"
                                For k = 1 To 5
                                    buttons(k).Name = "Button " & k.ToString
                                    buttons(k).Value = k.ToString
                                Next
                                ' Sized to the whole device list so every qualifying device fits;
                                ' the unused tail is trimmed after the scan.
                                ReDim led_devices(DeviceListSL.Count - 1)
                                led_count = 1
                                led_devices(0).Name = ""
                                led_devices(0).Value = "0"
                                zw_sel = 0
                                button_sel = 0
                                not_cooper = False
                                enu = Nothing
                                enu = CType(DV_Request(DeviceList_Request.Get_Enumerator, Nothing), clsDeviceEnumeration)
                                If enu IsNot Nothing Then
                                    Do While enu.Finished = False
                                        d1 = enu.GetNext
                                        ' Devices are skipped when they are Nothing, lack misc bit
                                        ' 4096, have an invalid node id, or have manufacturer id
                                        ' 59.
                                        If d1 Is Nothing Then Continue Do
                                        If (d1.misc And 4096) <> 0 Then
                                        Else
                                            Continue Do
                                        End If
                                        If ZW_Constants.InvalidNode(d1.zwave_nodeid) Then Continue Do
                                        If d1.zwave_MFG_ID = 59 Then Continue Do
                                        ' And binds tighter than Or, so this reads as (class 45
                                        ' and a scene button above 0) or class 135.
                                        If gZwave.NodeSupportsClass(d1, CType(45, Zensys.ZWave.CommandClasses.Types)) And d1.zwave_scene_button > 0 Or gZwave.NodeSupportsClass(d1, CType(135, Zensys.ZWave.CommandClasses.Types)) Then
                                            led_devices(led_count).Name = DeviceName(d1)
                                            led_devices(led_count).Value = d1.ref.ToString
                                            ' For the selected device, the button list is rebuilt
                                            ' to match it, and not_cooper records whether
                                            ' IsCooperSceneController is False for it.
                                            If ev_action.zwave_action_ref = d1.ref Then
                                                zw_sel = led_count
                                                If Not clsZwave.IsCooperSceneController(d1) Then
                                                    not_cooper = True
                                                End If
                                                ' A device with one group gets a single LED
                                                ' Indicator entry. Otherwise it gets All Buttons
                                                ' plus five buttons, and zwave_action_int picks the
                                                ' button.
                                                If d1.zwave_max_groups = 1 Then
                                                    ReDim buttons(0)
                                                    buttons(0).Name = "LED Indicator"
                                                    buttons(0).Value = "1"
                                                    button_sel = 0
                                                Else
                                                    ReDim buttons(5)
                                                    buttons(0).Name = "All Buttons"
                                                    buttons(0).Value = "-1"
                                                    For k = 1 To 5
                                                        buttons(k).Name = "Button " & k.ToString
                                                        buttons(k).Value = k.ToString
                                                        If ev_action.zwave_action_int = k Then
                                                            button_sel = k
                                                        End If
                                                    Next
                                                End If
                                            End If
                                            led_count = led_count + 1
                                        End If
                                    Loop
                                End If
                                ' After the scan, led_count is one past the last entry. It is
                                ' decremented and the array trimmed to it, so with two qualifying
                                ' devices led_count goes from 3 to 2 and the array keeps positions
                                ' 0 to 2.
                                If led_devices.Length > 0 Then
                                    led_count = led_count - 1
                                    ReDim Preserve led_devices(led_count)
                                    sb.Append(ActionAddDropList("Device:", "zwave_led_device", led_devices, led_devices.Length, zw_sel, True))
                                    sb.Append("&nbsp;&nbsp;")
                                    sb.Append(ActionAddDropList("Button:", "zwave_led_button", buttons, buttons.Length, button_sel, False))
                                    ' A level list appears only when a device is selected, the
                                    ' kind is turn-on, and not_cooper is True.
                                    If zw_sel > 0 Then
                                        If ev_action.zwave_action_subtype = 100 Then
                                            If not_cooper Then
                                                ' 101 entries: the blank, Level 1 to Level 99 at
                                                ' matching positions, and Level On with value 255 at
                                                ' position 100.
                                                ReDim levels(100)
                                                levels(0).Name = ""
                                                levels(0).Value = "0"
                                                For k = 1 To 99
                                                    levels(k).Name = "Level " & k.ToString
                                                    levels(k).Value = k.ToString
                                                Next
                                                levels(100).Name = "Level On (255)"
                                                levels(100).Value = "255"
                                                sb.Append("&nbsp;&nbsp;")
                                                If ev_action.zwave_action_string Is Nothing Then ev_action.zwave_action_string = ""
                                                If ev_action.zwave_action_string.Trim = "" Then
                                                    button_sel = 0
                                                Else
                                                    ' The stored level text is used directly as the
                                                    ' position, which matches for levels 1 to 99; for
                                                    ' example, 40 selects Level 40.
                                                    button_sel = CInt(Val(ev_action.zwave_action_string.Trim))
                                                End If
                                                sb.Append(ActionAddDropList("Level:", "zwave_led_level", levels, levels.Length, button_sel, False))
                                            End If
                                        End If
                                    End If
                                Else
                                    sb.Append("No Devices Qualify")
                                End If
                            End If

                            ' Poll-a-node kind: lists the devices that qualify for polling.
                            If ev_action.zwave_action_subtype = 6 Then
                                parent_dv = Nothing
                                poll_devices = Nothing
                                ReDim poll_devices(DeviceListSL.Count - 1)
                                zw_sel = 0
                                poll_count = 1
                                poll_devices(0).Name = ""
                                poll_devices(0).Value = "0"
                                zw_sel = 0
                                enu = Nothing
                                enu = CType(DV_Request(DeviceList_Request.Get_Enumerator, Nothing), clsDeviceEnumeration)
                                If enu IsNot Nothing Then
                                    Do While enu.Finished = False
                                        d1 = enu.GetNext
                                        If d1 Is Nothing Then
                                        Else
                                            If (d1.misc And 4096) <> 0 Then
                                                If ZW_Constants.InvalidNode(d1.zwave_nodeid) Then Continue Do
                                                ' A misc bit 4096 device without status_support
                                                ' qualifies only if it is a listener with at least
                                                ' one associated device. Any error in the
                                                ' association lookup skips the device.
                                                If Not d1.status_support Then
                                                    If Not gZwave.IsListener(d1) Then Continue Do
                                                    ' Err is cleared first so that Err.Number after the
                                                    ' call reflects only that call, given On Error
                                                    ' Resume Next.
                                                    Err.Clear()
                                                    assoc_devices = clsZwave.Find_Associated_Devices(d1.zwave_nodeid, d1)
                                                    If Err.Number <> 0 Then Continue Do
                                                    If assoc_devices Is Nothing Then Continue Do
                                                    If assoc_devices.Length < 1 Then Continue Do
                                                End If
                                            Else
                                                ' Devices without bit 4096 qualify only when misc
                                                ' bit 262144 is set. A failing parent lookup leaves
                                                ' parent_dv as Nothing, and the device is still
                                                ' listed.
                                                If (d1.misc And 262144) <> 0 Then
                                                    parent_dv = Nothing
                                                    Err.Clear()
                                                    parent_dv = ZWave_Utils.Get_ZWave_Parent(d1)
                                                    If Err.Number <> 0 Then
                                                        parent_dv = Nothing
                                                    End If
                                                Else
                                                    Continue Do
                                                End If
                                            End If
                                            poll_devices(poll_count).Name = DeviceName(d1)
                                            poll_devices(poll_count).Value = d1.ref.ToString
                                            If ev_action.zwave_action_ref = d1.ref Then
                                                zw_sel = poll_count
                                            End If
                                            poll_count = poll_count + 1
                                        End If
                                    Loop
                                End If
                                ' Trimmed the same way as the indicator list: poll_count is
                                ' decremented and the array cut to it.
                                If poll_devices.Length > 0 Then
                                    poll_count = poll_count - 1
                                    ReDim Preserve poll_devices(poll_count)
                                    sb.Append(ActionAddDropList("Device:", "zwave_poll_device", poll_devices, poll_devices.Length, zw_sel, True))
                                Else
                                    sb.Append("No Devices Qualify")
                                End If
                            End If

                            ' Meter-reset kind: lists devices with misc bit 4096, a valid node and
                            ' class 50.
                            If ev_action.zwave_action_subtype = 7 Then
                                zw_sel = 0
                                ReDim meter_devices(DeviceListSL.Count - 1)
                                meter_count = 1
                                meter_devices(0).Name = ""
                                meter_devices(0).Value = "0"
                                zw_sel = 0
                                enu = Nothing
                                enu = CType(DV_Request(DeviceList_Request.Get_Enumerator, Nothing), clsDeviceEnumeration)
                                If enu IsNot Nothing Then
                                    Do While enu.Finished = False
                                        d1 = enu.GetNext
                                        If d1 Is Nothing Then Continue Do
                                        If (d1.misc And 4096) <> 0 Then
                                            If ZW_Constants.InvalidNode(d1.zwave_nodeid) Then Continue Do
                                            If d1.ZWave_CheckClass(CType(50, Zensys.ZWave.CommandClasses.Types)) Then
                                            Else
                                                Continue Do
                                            End If
                                            ' A device with meter support data qualifies only when
                                            ' Reset_Supported is nonzero; a device without that
                                            ' data is listed anyway.
                                            If d1.ZWave_MeterSuppObj IsNot Nothing Then
                                                If d1.ZWave_MeterSuppObj.Reset_Supported <> 0 Then
                                                Else
                                                    Continue Do
                                                End If
                                            End If
                                        Else
                                            Continue Do
                                        End If
                                        meter_devices(meter_count).Name = DeviceName(d1)
                                        meter_devices(meter_count).Value = d1.ref.ToString
                                        If ev_action.zwave_action_ref = d1.ref Then
                                            zw_sel = meter_count
                                        End If
                                        meter_count = meter_count + 1
                                    Loop
                                End If
                                If meter_devices.Length > 0 Then
                                    meter_count = meter_count - 1
                                    ReDim Preserve meter_devices(meter_count)
                                    sb.Append(ActionAddDropList("Device:", "zwave_resetmeter_device", meter_devices, meter_devices.Length, zw_sel, True))
                                Else
                                    sb.Append("No Devices Qualify")
                                End If
                            End If

                            ' Scene on/off kinds: builds one list from scene-controller button
                            ' devices and from the stored Z-Wave scenes, ordered by scene id.
                            If ev_action.zwave_action_subtype = 4 Or ev_action.zwave_action_subtype = 3 Then
                                ' colMD is module-level. It is created on first use and cleared on
                                ' every render, so entries from an earlier page never remain.
                                If colMD Is Nothing Then
                                    colMD = New SortedList
                                End If
                                colMD.Clear()
                                scene = Nothing
                                md_count = 0
                                enu = Nothing
                                enu = CType(DV_Request(DeviceList_Request.Get_Enumerator, Nothing), clsDeviceEnumeration)
                                If enu IsNot Nothing Then
                                    Do While enu.Finished = False
                                        d1 = enu.GetNext
                                        If d1 IsNot Nothing Then
                                            ' Blank scene strings replace Nothing so the Trim and
                                            ' Split calls below cannot fail.
                                            If d1.ZWave_Scene_Manual Is Nothing Then d1.ZWave_Scene_Manual = ""
                                            If d1.ZWave_Scene_Named Is Nothing Then d1.ZWave_Scene_Named = ""
                                            If clsZwave.IsSceneControllerButton(d1) Then
                                                scene_type = GetDeviceZWaveSceneType(d1)
                                                If scene_type = ZWave_Scene_Type.NotAScene Then
                                                Else
                                                    scene = New MEEAScenes
                                                    scene.dvRef = d1.ref
                                                    scene.SceneType = scene_type
                                                    ' Two scene types set dvScene to empty here, so
                                                    ' those devices are dropped at the blank-name test
                                                    ' below. Scenes of those types come only from
                                                    ' ZWaveScenesSL.
                                                    If scene_type = ZWave_Scene_Type.Aspire Then
                                                        scene.dvScene = ""
                                                    ElseIf scene_type = ZWave_Scene_Type.SavedHSDevice Then
                                                        ' A named scene is kept only if GetZWaveScene finds
                                                        ' it. A missing scene or an error blanks the name
                                                        ' and id, which drops the device below.
                                                        scene.dvScene = d1.ZWave_Scene_Named
                                                        scene.SceneID = d1.ZWave_Scene_Number
                                                        scene_check = Nothing
                                                        Err.Clear()
                                                        scene_check = GetZWaveScene(scene.dvScene.Trim)
                                                        If scene_check Is Nothing Or Err.Number <> 0 Then
                                                            Err.Clear()
                                                            scene.dvScene = ""
                                                            scene.SceneID = 0
                                                        End If
                                                    ElseIf scene_type = ZWave_Scene_Type.Manual Then
                                                        scene.dvScene = d1.ZWave_Scene_Manual
                                                        ' For a manual scene, the id is the number before
                                                        ' the first colon, so 7:abc gives scene id 7.
                                                        manual_parts = Split(d1.ZWave_Scene_Manual, ":")
                                                        scene.SceneID = CInt(Val(manual_parts(0)))
                                                    ElseIf scene_type = ZWave_Scene_Type.Standalone Then
                                                        scene.dvScene = ""
                                                    End If
                                                    ' Only entries with a non-blank scene name are
                                                    ' added.
                                                    If scene.dvScene.Trim = "" Then
                                                    Else
                                                        scene.dvNode = d1.zwave_nodeid
                                                        scene.dvButton = d1.zwave_scene_button
                                                        scene.DeviceName = DeviceName(d1)
                                                        ' Keys are K0, K1 and so on. colMD is a SortedList,
                                                        ' so it iterates them in string order, with K10
                                                        ' before K2.
                                                        colMD.Add("K" & md_count.ToString, scene)
                                                        md_count = md_count + 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Loop
                                End If
                                ' Each stored scene is added at most once: by its first id field
                                ' checked here when that is 1 to 255, otherwise by HomeScene when
                                ' that is 1 to 255. Scenes with neither are skipped.
                                If ZWaveScenesSL.Count > 0 Then
                                    For j = 0 To ZWaveScenesSL.Count - 1
                                        zw_scene = CType(ZWaveScenesSL.GetByIndex(j), clsZWScene)
                                        If zw_scene IsNot Nothing Then
                                            If zw_scene.AspireScene > 0 And zw_scene.AspireScene < 256 Then
                                                scene = New MEEAScenes
                                                scene.SceneType = ZWave_Scene_Type.Aspire
                                                scene.dvScene = zw_scene.SceneName
                                                scene.SceneID = zw_scene.AspireScene
                                                scene.DeviceName = zw_scene.SceneName
                                                colMD.Add("K" & md_count.ToString, scene)
                                                md_count = md_count + 1
                                            ElseIf zw_scene.HomeScene > 0 And zw_scene.HomeScene < 256 Then
                                                scene = New MEEAScenes
                                                scene.SceneType = ZWave_Scene_Type.Standalone
                                                scene.dvScene = zw_scene.SceneName
                                                scene.SceneID = zw_scene.HomeScene
                                                scene.DeviceName = zw_scene.SceneName
                                                colMD.Add("K" & md_count.ToString, scene)
                                                md_count = md_count + 1
                                            End If
                                        End If
                                    Next
                                End If
                                zw_sel = 0
                                ' With no scenes, the list holds a single No Scenes Found entry
                                ' with an empty value.
                                If colMD.Count = 0 Then
                                    ReDim scene_list(0)
                                    scene_list(0).Name = "No Scenes Found"
                                    scene_list(0).Value = ""
                                    scene_count = 1
                                Else
                                    ' Entries are ordered by scene id from 1 to 255, and within
                                    ' one id by colMD key order. The array starts with 255 slots
                                    ' and grows if more are found. Scenes with an id outside 1 to
                                    ' 255 are never listed.
                                    ReDim scene_list(254)
                                    scene_count = 0
                                    For scene_id = 1 To 255
                                        If colMD.Count > 0 Then
                                            For j = 0 To colMD.Count - 1
                                                scene = Nothing
                                                scene = CType(colMD.GetByIndex(j), MEEAScenes)
                                                If scene IsNot Nothing Then
                                                    If scene.SceneID = scene_id Then
                                                        If scene_count > UBound(scene_list) Then
                                                            ReDim Preserve scene_list(scene_count)
                                                        End If
                                                        ' The entry value is the colMD key, not the scene
                                                        ' id.
                                                        scene_list(scene_count).Value = colMD.GetKey(j).ToString
                                                        Select Case CInt(scene.SceneType)
                                                            Case 0
                                                                scene_list(scene_count).Name = "Unknown (" & scene.SceneID.ToString & "): "
                                                            Case 3
                                                                scene_list(scene_count).Name = "Aspire (" & scene.SceneID.ToString & "): " & scene.dvScene
                                                            Case 1
                                                                scene_list(scene_count).Name = "Manual (" & scene.SceneID.ToString & "): " & scene.DeviceName
                                                            Case 2
                                                                scene_list(scene_count).Name = "Controller (" & scene.SceneID.ToString & "): " & scene.dvScene
                                                            Case 4
                                                                scene_list(scene_count).Name = "Named (" & scene.SceneID.ToString & "): " & scene.dvScene
                                                        End Select
                                                        If ev_action.zwave_action_string Is Nothing Then ev_action.zwave_action_string = ""
                                                        If scene.dvScene Is Nothing Then scene.dvScene = ""
                                                        ' Selection prefers the same device and scene id,
                                                        ' otherwise the same scene name, ignoring case and
                                                        ' surrounding spaces. A later match overrides an
                                                        ' earlier one.
                                                        If ev_action.zwave_action_ref = scene.dvRef And ev_action.zwave_action_int = scene.SceneID Then
                                                            zw_sel = scene_count
                                                        ElseIf ev_action.zwave_action_string.Trim.ToLower = scene.dvScene.Trim.ToLower Then
                                                            zw_sel = scene_count
                                                        End If
                                                        scene_count = scene_count + 1
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                                ' Trims the list to the entries actually filled.
                                ReDim Preserve scene_list(scene_count - 1)
                                sb.Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                                sb.Append(ActionAddDropList("Scene:", "zwave_scene_data", scene_list, scene_list.Length, zw_sel, False))
                            End If

                            ' Panic-mode kinds (102 to start, 103 to turn off) are shown only when
                            ' has_cooper is set, and they need a location choice.
                            If has_cooper Then
                                If ev_action.zwave_action_subtype = 102 Or ev_action.zwave_action_subtype = 103 Then
                                    ' Both location lists are built for class 113 with the Add_All
                                    ' option.
                                    locations = LocationList_ZWave(Global_Utils.All_None_Nothing.Add_All, CType(113, Zensys.ZWave.CommandClasses.Types))
                                    locations2 = Location2List_ZWave(Global_Utils.All_None_Nothing.Add_All, CType(113, Zensys.ZWave.CommandClasses.Types))
                                    loc_sel = 0
                                    loc2_sel = 0
                                    If ev_action.zwave_action_string Is Nothing Then ev_action.zwave_action_string = ""
                                    If ev_action.zwave_action_string.Trim <> "" Then
                                        ' The stored string holds the two locations joined by
                                        ' [//]. Kitchen[//]Upstairs selects Kitchen in the first
                                        ' list and Upstairs in the second; without [//], only the
                                        ' first list is matched. Matching trims, ignores case and
                                        ' stops at the first hit.
                                        loc_parts = Split(ev_action.zwave_action_string, "[//]")
                                        If loc_parts.Length = 2 Then
                                            For j = 0 To locations.Length - 1
                                                If locations(j).Value.Trim.ToUpper = loc_parts(0).Trim.ToUpper Then
                                                    loc_sel = j
                                                    Exit For
                                                End If
                                            Next
                                            For j = 0 To locations2.Length - 1
                                                If locations2(j).Value.Trim.ToUpper = loc_parts(1).Trim.ToUpper Then
                                                    loc2_sel = j
                                                    Exit For
                                                End If
                                            Next
                                        Else
                                            For j = 0 To locations.Length - 1
                                                If locations(j).Value.Trim.ToUpper = loc_parts(0).Trim.ToUpper Then
                                                    loc_sel = j
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' bLocationFirst decides which location list comes first, and
                                    ' bUseLocation2 decides whether the second one appears at all.
                                    If bLocationFirst Then
                                        sb.Append(ActionAddDropList(gLocLabel, "zwave_location", locations, locations.Length, loc_sel, False))
                                        If bUseLocation2 Then
                                            sb.Append(ActionAddDropList(gLocLabel2, "zwave_location2", locations2, locations2.Length, loc2_sel, False))
                                        End If
                                    Else
                                        If bUseLocation2 Then
                                            sb.Append(ActionAddDropList(gLocLabel2, "zwave_location2", locations2, locations2.Length, loc2_sel, False))
                                        End If
                                        sb.Append(ActionAddDropList(gLocLabel, "zwave_location", locations, locations.Length, loc_sel, False))
                                    End If
                                    sb.Append("The ""Panic Mode"" signal will be responded to only by devices that support the command.")
                                End If
                            End If

                            ' The all-lights on/off kinds (1 and 2) use the same location pickers,
                            ' built for class 39.
                            If ev_action.zwave_action_subtype = 1 Or ev_action.zwave_action_subtype = 2 Then
                                locations = LocationList_ZWave(Global_Utils.All_None_Nothing.Add_All, CType(39, Zensys.ZWave.CommandClasses.Types))
                                locations2 = Location2List_ZWave(Global_Utils.All_None_Nothing.Add_All, CType(39, Zensys.ZWave.CommandClasses.Types))
                                loc_sel = 0
                                loc2_sel = 0
                                If ev_action.zwave_action_string Is Nothing Then ev_action.zwave_action_string = ""
                                If ev_action.zwave_action_string.Trim <> "" Then
                                    loc_parts = Split(ev_action.zwave_action_string, "[//]")
                                    If loc_parts.Length = 2 Then
                                        For j = 0 To locations.Length - 1
                                            If locations(j).Value.Trim.ToUpper = loc_parts(0).Trim.ToUpper Then
                                                loc_sel = j
                                                Exit For
                                            End If
                                        Next
                                        For j = 0 To locations2.Length - 1
                                            If locations2(j).Value.Trim.ToUpper = loc_parts(1).Trim.ToUpper Then
                                                loc2_sel = j
                                                Exit For
                                            End If
                                        Next
                                    Else
                                        For j = 0 To locations.Length - 1
                                            If locations(j).Value.Trim.ToUpper = loc_parts(0).Trim.ToUpper Then
                                                loc_sel = j
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                                If bLocationFirst Then
                                    sb.Append(ActionAddDropList(gLocLabel, "zwave_location", locations, locations.Length, loc_sel, False))
                                    If bUseLocation2 Then
                                        sb.Append(ActionAddDropList(gLocLabel2, "zwave_location2", locations2, locations2.Length, loc2_sel, False))
                                    End If
                                Else
                                    If bUseLocation2 Then
                                        sb.Append(ActionAddDropList(gLocLabel2, "zwave_location2", locations2, locations2.Length, loc2_sel, False))
                                    End If
                                    sb.Append(ActionAddDropList(gLocLabel, "zwave_location", locations, locations.Length, loc_sel, False))
                                End If
                                sb.Append("The ""All On/Off"" signal will be responded to only by devices that support the command.")
                            End If

                            ' Protection kind (5): a mode list and location pickers built for
                            ' class 117, shown only when has_protection is set.
                            If has_protection Then
                                If ev_action.zwave_action_subtype = 5 Then
                                    locations = LocationList_ZWave(Global_Utils.All_None_Nothing.Add_All, CType(117, Zensys.ZWave.CommandClasses.Types))
                                    locations2 = Location2List_ZWave(Global_Utils.All_None_Nothing.Add_All, CType(117, Zensys.ZWave.CommandClasses.Types))
                                    loc_sel = 0
                                    loc2_sel = 0
                                    If ev_action.zwave_action_string Is Nothing Then ev_action.zwave_action_string = ""
                                    If ev_action.zwave_action_string.Trim <> "" Then
                                        loc_parts = Split(ev_action.zwave_action_string, "[//]")
                                        If loc_parts.Length = 2 Then
                                            For j = 0 To locations.Length - 1
                                                If locations(j).Value.Trim.ToUpper = loc_parts(0).Trim.ToUpper Then
                                                    loc_sel = j
                                                    Exit For
                                                End If
                                            Next
                                            For j = 0 To locations2.Length - 1
                                                If locations2(j).Value.Trim.ToUpper = loc_parts(1).Trim.ToUpper Then
                                                    loc2_sel = j
                                                    Exit For
                                                End If
                                            Next
                                        Else
                                            For j = 0 To locations.Length - 1
                                                If locations(j).Value.Trim.ToUpper = loc_parts(0).Trim.ToUpper Then
                                                    loc_sel = j
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                    ReDim modes(2)
                                    modes(0).Name = "Protection Off"
                                    modes(0).Value = "0"
                                    modes(1).Name = "Sequence Mode"
                                    modes(1).Value = "1"
                                    modes(2).Name = "No Local Operation"
                                    modes(2).Value = "2"
                                    mode_sel = 0
                                    ' The stored mode is used as the position; values above 2 fall
                                    ' back to Protection Off.
                                    mode_sel = ev_action.zwave_action_int
                                    If mode_sel > 2 Then
                                        mode_sel = 0
                                    End If
                                    sb.Append(ActionAddDropList("Mode:", "protection_mode", modes, modes.Length, mode_sel, False))
                                    sb.Append("&nbsp;&nbsp;")
                                    If bLocationFirst Then
                                        sb.Append(ActionAddDropList(gLocLabel, "zwave_location", locations, locations.Length, loc_sel, False))
                                        If bUseLocation2 Then
                                            sb.Append(ActionAddDropList(gLocLabel2, "zwave_location2", locations2, locations2.Length, loc2_sel, False))
                                        End If
                                    Else
                                        If bUseLocation2 Then
                                            sb.Append(ActionAddDropList(gLocLabel2, "zwave_location2", locations2, locations2.Length, loc2_sel, False))
                                        End If
                                        sb.Append(ActionAddDropList(gLocLabel, "zwave_location", locations, locations.Length, loc_sel, False))
                                    End If
                                    sb.Append("The ""Protection"" signal will be responded to only by devices that support the command.")
                                End If
                            End If
                            sb.Append("</table>" & vbCrLf)

                        ' Device action: one list per stored device, then either a value list or a
                        ' command list for the first device, a delay, and a display-status box.
                        Case action_type_value.ACTION_DEVICE
                            ReDim zrefs(0)
                            If ev_action.device_refs <> "" Then
                                ' device_refs is a comma-separated list; its first reference picks
                                ' the device whose controls are shown.
                                zrefs = Split(ev_action.device_refs, ",")
                                dv = CType(DeviceListSL("K" & zrefs(0)), DeviceClass)
                            Else
                                ' Without stored devices, a new empty DeviceClass is used, so dv
                                ' is never Nothing for the values check below.
                                dv = New DeviceClass(Nothing)
                            End If
                            sb.Append(HTML_StartTable(0, 1, 90))
                            ReDim dropList(1)
                            dropList(0).Name = ""
                            dropList(0).Value = ""
                            filter = 1
                            If DeviceListSL.Count = 0 Then

                            Else
                                enu = CType(DV_Request(DeviceList_Request.Get_Enumerator, 0), clsDeviceEnumeration)
                                Do While enu.Finished = False
                                    d1 = enu.GetNext
                                    If Not d1 Is Nothing Then
                                        ' Left out are devices with misc bit 64, devices for which
                                        ' ValuesToDisplay is False, and bit 4096 devices that have
                                        ' child devices.
                                        If (d1.misc And 64) = 64 Then
                                            Continue Do
                                        End If
                                        If Not ValuesToDisplay(d1) Then
                                            Continue Do
                                        End If
                                        If (d1.misc And 4096) <> 0 Then
                                            If Kid_Count(d1) > 0 Then
                                                Continue Do
                                            End If
                                        End If

                                        ' Same growth as the status list: one spare trailing slot,
                                        ' with filter ending as the length.
                                        ReDim Preserve dropList(filter + 1)
                                        dropList(filter).Name = DeviceNameFill(d1)
                                        dropList(filter).Value = d1.ref.ToString
                                        filter += 1

                                    End If
                                Loop
                            End If
                            SortAscending(dropList)
                            sel_index = 0

                            If zrefs Is Nothing Then
                                ' can't be multiple device
                            Else

                                ' find each device ref in the drop list and add a drop list for each one found
                                For j = 0 To UBound(zrefs)
                                    ' For each stored reference the list is searched. Every
                                    ' reference found adds another Device list with that device
                                    ' selected; a reference no longer in the list adds nothing.
                                    checked = False
                                    ' The scan runs to filter inclusive, which is the spare slot
                                    ' after the last entry.
                                    For pos = 0 To filter
                                        If dropList(pos).Value = zrefs(j) Then
                                            sel_index = pos
                                            checked = True
                                            Exit For
                                        End If
                                    Next
                                    If checked = True Then
                                        sb.Append(ActionAddDropList("Device:", "devlist", dropList, filter, sel_index, True))
                                    End If
                                Next

                            End If

                            ' When the first device has no value list, one more Device list is
                            ' appended with the blank selected.
                            If dv.values <> "" Then
                            Else
                                sb.Append(ActionAddDropList("Device:", "devlist", dropList, filter, 0, True))
                            End If

                            If ev_action.device_refs <> "" Then
                                ' Val of the first reference, rebuilt as a K key, reloads the
                                ' device whose controls follow.
                                col = Val(zrefs(0))
                                dv = CType(DeviceListSL("K" & col.ToString), DeviceClass)

                                ' Devices with misc bit 64 get no command or value controls, only
                                ' the delay.
                                If (dv.misc And 64) = 64 Then

                                Else

                                    tempcmd = ev_action.device_command ' this value was stored with a different set of commands

                                    ' Stored codes 7 and 10 are treated as 4 before conversion.
                                    If tempcmd = 7 Or tempcmd = 10 Then
                                        tempcmd = 4
                                    End If

                                    ' For devices with bit 4096, 8192 or 65536, the code becomes a
                                    ' position in the three-entry on/off list: 2 becomes 0, 3
                                    ' becomes 1, 4 becomes 2, and anything else becomes 1 (Off).
                                    If dv.misc And 4096 Or dv.misc And 8192 Or dv.misc And 65536 Then
                                        Select Case tempcmd
                                            Case 2
                                                tempcmd = 0
                                            Case 3
                                                tempcmd = 1
                                            Case 4
                                                tempcmd = 2
                                            Case Else
                                                tempcmd = 1
                                        End Select
                                    Else
                                        ' For other devices, codes 0 to 5 already equal their
                                        ' positions. Codes 16 and 24 both map to position 6, 19 to
                                        ' 4 and 20 to 5, matching the entries rewritten below for
                                        ' non-dimming devices.
                                        Select Case tempcmd
                                            Case 16
                                                tempcmd = 6
                                            Case 19
                                                tempcmd = 4
                                            Case 20
                                                tempcmd = 5
                                            Case 24
                                                tempcmd = 6
                                        End Select
                                    End If

                                    zstr = ""
                                    ' A device with a value list gets a Value drop list instead of
                                    ' commands. Entries are separated by Chr(1); within an entry,
                                    ' the first Chr(2) field is the label and the second is the
                                    ' value.
                                    If dv.values <> "" Then
                                        scripts = Split(dv.values, Chr(1))
                                        ReDim dropList(UBound(scripts))
                                        sel_index = 0
                                        For m = 0 To UBound(scripts)
                                            zstr = MidString(scripts(m), 1, Chr(2))

                                            ' HTML is stripped from the label before it is shown.
                                            zstr = StripHTML(zstr, False)

                                            sTemp = MidString(scripts(m), 2, Chr(2))

                                            ' Labels starting with ~ and the label any value (in
                                            ' any case) are skipped, so positions count only the
                                            ' shown entries.
                                            If Left(zstr, 1) <> "~" And zstr.Trim.ToLower <> "any value" Then
                                                dropList(sel_index).Name = zstr
                                                dropList(sel_index).Value = sTemp
                                                precise_match = False

                                                ' A value such as 10...20 is a range: both ends are
                                                ' read with Val, and it counts as a range only when
                                                ' low < high. A value of 20...10 falls back to exact
                                                ' matching on Val of the whole text, which is 20.
                                                If InStr(sTemp, "...") > 0 Then
                                                    range_low = CInt(Val(Trim(Left(sTemp, InStr(sTemp, "...") - 1))))
                                                    range_high = CInt(Val(Trim(Mid(sTemp, InStr(sTemp, "...") + 3))))
                                                    If range_low < range_high Then
                                                        precise_match = True
                                                    Else
                                                        precise_match = False
                                                    End If
                                                End If

                                                ' With an exact value, a device_value of 15 selects
                                                ' the entry whose value is 15; with a range, 15
                                                ' selects 10...20. Later matches override earlier
                                                ' ones.
                                                If precise_match = False Then
                                                    If Val(sTemp) = ev_action.device_value Then
                                                        value_sel = sel_index
                                                    End If
                                                Else
                                                    int_value = ev_action.device_value
                                                    If int_value >= range_low And int_value <= range_high Then
                                                        value_sel = sel_index
                                                    End If
                                                End If

                                                sel_index = sel_index + 1
                                            End If
                                        Next
                                        ' Trimmed to sel_index + 1 slots, and sel_index, the
                                        ' number of shown entries, is passed as the length.
                                        ReDim Preserve dropList(sel_index)

                                        sb.Append(ActionAddDropList("Value:", "dev_value", dropList, sel_index, value_sel, False))

                                    Else

                                        sb.Append("<tr>")
                                        sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, False, 0))
                                        sb.Append("Command:")

                                        sb.Append("</td>")
                                        sb.Append(HTML_StartCell("", 1, 0, False, 0))
                                        ' Dimmable devices and bit 8192 devices get a dim-capable
                                        ' list; devices with bit 4096 or 8192 use the three-entry
                                        ' on/off list.
                                        If dv.can_dim Or dv.misc And 8192 Then
                                            If dv.misc And 4096 Or dv.misc And 8192 Then
                                                sb.Append(FormDropDown("", "devaction", onoffvalues, 3, tempcmd, True, False))
                                            Else
                                                ' With misc bit 1 or 2 set, the count 6 leaves out
                                                ' the seventh entry, Dim to Off.
                                                If (dv.misc And 1) Or (dv.misc And 2) Then
                                                    sb.Append(FormDropDown("", "devaction", toggleonoffvalues, 6, tempcmd, True, False))
                                                Else
                                                    sb.Append(FormDropDown("", "devaction", toggleonoffvalues, 7, tempcmd, True, False))
                                                End If

                                            End If

                                        Else
                                            ' Non-dimming devices with bit 4096 or 65536 get only
                                            ' On and Off, through the count 2.
                                            If dv.misc And 4096 Or dv.misc And 65536 Then
                                                sb.Append(FormDropDown("", "devaction", onoffvalues, 2, tempcmd, True, False))
                                            Else
                                                ' Other non-dimming devices have entries 4 to 6
                                                ' rewritten to value commands with codes 19, 20 and
                                                ' 24, matching the conversion above.
                                                toggleonoffvalues(4).Name = "Set Value"
                                                toggleonoffvalues(4).Value = CStr(19)
                                                toggleonoffvalues(5).Name = "Increment Value"
                                                toggleonoffvalues(5).Value = CStr(20)
                                                toggleonoffvalues(6).Name = "Decrement Value"
                                                toggleonoffvalues(6).Value = CStr(24)
                                                sb.Append(FormDropDown("", "devaction", toggleonoffvalues, 7, tempcmd, True, False))

                                                ' The value box follows the stored device_command,
                                                ' not the command currently chosen on screen.
                                                If ev_action.device_command = 19 Then
                                                    sb.Append("<br>Value:")
                                                    sb.Append("<input class=""formtext"" type=""text"" size=""3"" name=""device_value"" value=""" & Trim(Str(ev_action.device_value)) & """>     ")
                                                End If

                                                If ev_action.device_command = 20 Then
                                                    sb.Append("<br>Increment By:")
                                                    sb.Append("<input class=""formtext"" type=""text"" size=""3"" name=""device_value"" value=""" & Trim(Str(ev_action.device_value)) & """>     ")
                                                End If

                                                If ev_action.device_command = 24 Then
                                                    sb.Append("<br>Decrement By:")
                                                    sb.Append("<input class=""formtext"" type=""text"" size=""3"" name=""device_value"" value=""" & Trim(Str(ev_action.device_value)) & """>     ")
                                                End If

                                            End If
                                        End If
                                    End If


                                    sb.Append("</td>")
                                    sb.Append("</tr>" & vbCrLf)

                                    ' Bit 4096 or 8192 dimmers get a percent box when the
                                    ' converted command is Dim (position 2), plus a hidden absdim
                                    ' field set to dim_abs.
                                    If dv.misc And 4096 Or dv.misc And 8192 Then
                                        If dv.can_dim And tempcmd = 2 Then
                                            sb.Append("<tr>")
                                            sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, False, 0))
                                            sb.Append("Dim Value:")
                                            sb.Append("</td>")
                                            sb.Append(HTML_StartCell("", 1, 0, False, 0))
                                            sb.Append("<input class=""formtext"" type=""text"" size=""3"" name=""dimval"" value=""" & Trim(Str(ev_action.device_dimval)) & """>%     ")
                                            sb.Append("</td>")
                                            sb.Append("</tr>" & vbCrLf)
                                            sb.Append("<input  type=""hidden"" name=""absdim"" value=""dim_abs"">")
                                        End If
                                    Else
                                        If dv.values.Trim = "" Then
                                            ' Other dimmers without a value list get the box for
                                            ' Dim or Bright (positions 4 and 5).
                                            If dv.can_dim And (tempcmd = 4 Or tempcmd = 5) Then
                                                sb.Append("<tr>")
                                                sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, False, 0))
                                                sb.Append("Dim/Bright Value:")
                                                sb.Append("</td>")
                                                sb.Append(HTML_StartCell("", 1, 0, False, 0))
                                                sb.Append("<input class=""formtext"" type=""text"" size=""3"" name=""dimval"" value=""" & Trim(Str(ev_action.device_dimval)) & """>%     ")
                                                sb.Append("</td>")
                                                sb.Append("</tr>" & vbCrLf)
                                                ' 12288 is 4096 + 8192, so the Dim Type list is
                                                ' shown only when neither of those bits is set.
                                                If (dv.misc And 12288) <> 0 Then
                                                Else
                                                    sb.Append(ActionAddDropList("Dim Type:", "device_dimto", dimvalues, 3, ev_action.device_dimto, False))
                                                End If

                                            End If
                                        End If
                                    End If
                                End If

                                ' Delay lists for the device action, built as in the run-event
                                ' branch: 61 slots, positions 0 to 59 filled, count 60.
                                ReDim dropList(60)
                                For j = 0 To 59
                                    dropList(j).Name = CType(j, String)
                                    dropList(j).Value = CType(j, String)
                                Next

                                sb.Append("<tr>")

                                sb.Append(HTML_StartCell("tablecellactiontext", 1, 1, False, 0))
                                sb.Append("Delay:")
                                sb.Append("</td>")

                                sb.Append(HTML_StartCell("", 1, 0, False, 0))
                                sb.Append(HTML_StartTable(0, 0, 0))

                                sb.Append("<tr>")

                                sb.Append(FormDropDownEx("Hours: ", "delay_hours", dropList, 60, ev_action.delay_hours, False, 1, True, True, 0))
                                sb.Append(FormDropDownEx(" Minutes: ", "delay_minutes", dropList, 60, ev_action.delay_minutes, False, 1, True, True, 0))
                                sb.Append(FormDropDownEx(" Seconds: ", "delay_seconds", dropList, 60, ev_action.delay_seconds, False, 1, True, True, 0))

                                sb.Append("</tr>" & vbCrLf)

                                sb.Append("</table>" & vbCrLf)

                                sb.Append("</td>")
                                sb.Append("</tr>" & vbCrLf)


                                ' The display-status override is offered only in advanced view,
                                ' and only for devices without a value list.
                                If gAdvancedEventEdit And dv.values.Trim = "" Then
                                    sb.Append(ActionAddTextBox("Set display status to:", "device_string", ev_action.device_string, 32))
                                End If
                            End If

                            sb.Append("</table>" & vbCrLf)


                    End Select

                Else
                    ' not editing this event
                    thisEvent = CType(e1.actions.Item(v1), EventActionClass)
                    ' Actions that are not being edited are fetched by their order and drawn as a
                    ' summary by FormatAction.
                    sb.Append(HTML_StartTable(0, 0, 90))
                    sb.Append(FormatAction(thisEvent, "", e1))
                    sb.Append("</table>" & vbCrLf)
                    sb.Append("</td>")
                End If


                sb.Append("</tr>" & vbCrLf)
                ' add a hidden field that is the reference for the page

                sb.Append(AddHidden("ref_page", lnk))
                ' Closes this action's form, so each row posts only its own fields.
                sb.Append("</form>" & vbCrLf)
            End If
        Next

        ' Closes the action table opened before the header row.
        sb.Append("</table>" & vbCrLf)


        ' Add Action form: built-in action types followed by plug-in action sets.
        sb.Append(HTML_StartForm(""))

        Dim ctrl As Integer
        Dim zwName As String
        Dim idx As Integer

        sel_index = 1
        idx = 0
        ' 51 slots: the blank at position 0, plus room for a name for each of the type indexes 0
        ' to 49.
        ReDim dropList(50)

        dropList(0).Name = ""
        dropList(0).Value = "0"

        ' A Nothing interface name is replaced with None so the comparisons below cannot fail.
        If gSelectedZwaveInterface Is Nothing Then
            gSelectedZwaveInterface = "None"
        End If
        While idx < 50
            ' The Z-Wave type is listed only when an interface other than None or blank is
            ' selected. Every other index is listed when Action_Type_Name returns a non-empty name
            ' for it.
            If idx = action_type_value.ACTION_ZWAVE Then  ' special code use zwave val
                If (gSelectedZwaveInterface <> "None" And gSelectedZwaveInterface.Trim <> "") Then
                    zwName = Action_Type_Name(idx)
                Else
                    zwName = ""
                End If
            Else  ' all others
                zwName = Action_Type_Name(idx)
            End If
            If zwName <> "" Then  'use the standard name
                dropList(sel_index).Name = zwName
                dropList(sel_index).Value = idx.ToString
                sel_index = sel_index + 1
            End If
            idx = idx + 1
        End While

        full_list = ""
        ' Plug-in actions arrive as one string of records separated by Chr(1).
        full_list = gHSPI.GetAllActions("")

        If full_list <> "" Then

            vals = Split(full_list, Chr(1))
            For ctrl = 0 To UBound(vals)
                If vals(ctrl) <> "" Then
                    ' When the list is full, it grows by 20 slots at a time; the spare slots are
                    ' trimmed afterwards.
                    If sel_index > UBound(dropList) Then
                        ReDim Preserve dropList(sel_index + 20) ' make more space as needed (should be more than one)
                    End If
                    ' The action set name is the second Chr(9)-separated field of each record.
                    dropList(sel_index).Name = MidString(vals(ctrl), 2, Chr(9))
                    dropList(sel_index).Value = "pi" & dropList(sel_index).Name  'The value of the drop down is the Action Set Name preceeded by "pi"
                    sel_index += 1
                End If
            Next
        End If
        ' Trims to the filled entries; sel_index, now one past the last entry, is the length
        ' passed next.
        ReDim Preserve dropList(sel_index - 1)
        sb.Append(AddHidden("ref_page", lnk))
        sb.Append("<b>Add Action:</b><br>")

        ' Position 0, the blank, is selected by default.
        sb.Append(FormDropDown("", "ev_action_new", dropList, sel_index, 0, True, False))

        sb.Append("</form>" & vbCrLf)

        ' The script editor appears only for an open script action in advanced view.
        If edit_ev_action Is Nothing Then
        Else

            If edit_ev_action.action_type = action_type_value.ACTION_SCRIPT Then
                If e1.action_index <> 0 Then

                    If gAdvancedEventEdit Then
                        thisEvent = edit_ev_action
                        fname = ""
                        url = ""
                        script_string = ""
                        script_name = ""

                        script_name = Trim(thisEvent.script)
                        Err.Clear()
                        ' The file is read only when the name is not blank and is not an &
                        ' statement. It must also either not start with a dot and resolve inside
                        ' the scripts folder, or gWebAllowFileAccess must be set.
                        If script_name <> "" And Not (Left(script_name, 1) = "&") And ((Left(script_name, 1) <> "." And ScriptPathInFolder(script_name)) Or gWebAllowFileAccess) Then

                            ' From here on an error jumps to nofile instead of being skipped, so a
                            ' failed read shows a message rather than an empty editor.
                            On Error GoTo nofile
                            sb.Append(HTML_StartForm(""))

                            ' add the name of the calling page and event to the form
                            sb.Append(AddHidden("ref_page", lnk))

                            ' Parameters in parentheses are removed to get the file name.
                            pos = InStr(1, script_name, "(", CompareMethod.Binary)
                            If pos <> 0 Then
                                script_name = Mid(script_name, 1, pos - 1)
                            End If

                            fname = gExePath & "\scripts\" & script_name
                            ' Reads the whole file; a missing or unreadable file raises an error
                            ' that goes to nofile.
                            script_string = My.Computer.FileSystem.ReadAllText(fname)

                            ' There are three cases. A read-only file that is not .vben, .vbh or
                            ' .vbe is shown in a read-only box. Those three extensions show only a
                            ' heading, without the file contents. Anything else gets an editable
                            ' box and a Save Script button.
                            If ((File.GetAttributes(fname) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly) And Not (script_name.Trim.ToLower.EndsWith(".vben") Or script_name.Trim.ToLower.EndsWith(".vbh") Or script_name.Trim.ToLower.EndsWith(".vbe")) Then
                                sb.Append("<p>Non-Editable Script:" & script_name & "<br>" & vbCrLf)

                                sb.Append("<textarea readonly class=""formtext"" name=""script_edit"" rows=""20"" style=""width: 100%;"">" & script_string & "</textarea>")

                            ElseIf script_name.Trim.ToLower.EndsWith(".vben") Or script_name.Trim.ToLower.EndsWith(".vbh") Or script_name.Trim.ToLower.EndsWith(".vbe") Then
                                sb.Append("<p>Non-Editable Encrypted Script:" & script_name & "<br>" & vbCrLf)

                            Else

                                sb.Append("<p>Edit Script:" & script_name & "<br>" & vbCrLf)
                                sb.Append(FormButton("save_script", "Save Script", "Save the Script", "", "formbutton", True, -1) & vbCrLf)

                                sb.Append("<textarea class=""formtext"" name=""script_edit"" rows=""20"" style=""width: 100%;"">" & script_string & "</textarea>")

                            End If
                            sb.Append("</p>" & vbCrLf)

                            ' The file name, without parameters, is posted with the form as
                            ' script_edit_name.
                            sb.Append(AddHidden("script_edit_name", script_name))
                            sb.Append("</form>" & vbCrLf)
                        End If
nofile:
                        ' Reached both after a successful read and on error. Err was cleared
                        ' before the read, so only a real failure prints the message and closes
                        ' the form opened above.
                        If Err.Number <> 0 Then
                            sb.Append("<p>Unable to open script file: " & script_name & " (" & Err.Description & ")</p>" & vbCrLf)
                            sb.Append("</form>" & vbCrLf)
                        End If
                    End If
                End If
            End If
        End If

        ' Final form: posts the event reference with go2_eventlist, offers Save only when no
        ' action is open, and always offers Cancel.
        sb.Append(HTML_StartForm(""))

        sb.Append(AddHidden("ref_page", lnk))
        sb.Append(AddHidden("eventreference", e1.evref.ToString))
        sb.Append(AddHidden("go2_eventlist", "Submit"))
        ' t is True when an action is open; the event can then only be updated through that
        ' action's Update button.
        If t = False Then
            sb.Append(FormGraphicInputButton("update", "/images/BravoBex/button_save.gif", "xxSubmit Changes", "Update Event Action Changes", ""))
        End If
        sb.Append(FormGraphicInputButton("cancel", "/images/BravoBex/button_cancel_bg.gif", "Cancel", "Cancel Editing", ""))

        sb.Append("</form>" & vbCrLf)


        sb.Append(PageFooter(False))

        ' Returns the assembled page.
        ModEditEventAction = sb.ToString

    End Function

    ''' <summary>
    ''' Returns True only when the script name, after any parenthesised parameters are removed,
    ''' resolves to a path inside the scripts folder under gExePath.
    ''' </summary>
    Private Function ScriptPathInFolder(ByVal script_name As String) As Boolean
        Dim pos As Integer = InStr(1, script_name, "(", CompareMethod.Binary)
        If pos <> 0 Then
            script_name = Mid(script_name, 1, pos - 1)
        End If
        Try
            ' GetFullPath normalises both paths, so a name such as ..\other.vb resolves outside
            ' the folder and fails the prefix test below.
            Dim base_dir As String = Path.GetFullPath(gExePath & "\scripts\")
            Dim full_name As String = Path.GetFullPath(base_dir & script_name)
            ' base_dir ends with a separator, so a sibling folder whose name merely starts with
            ' scripts does not pass; case is ignored.
            Return full_name.StartsWith(base_dir, StringComparison.OrdinalIgnoreCase)
        Catch
            ' Any exception while resolving, for example one raised by a malformed name, returns
            ' False.
            Return False
        End Try
    End Function
End Module
