' Applies a posted event-editor form to the event being edited, held in the shared gTempEV, and to
' that event's collection of actions. The handler runs in fixed stages: a delete request, choosing
' the selected action, a WAV upload, and the main pass that copies each posted field onto that
' action or reorders, tests, creates and edits actions. After that come plugin post-backs,
' deselection, saving and the event list refresh. Several requests end the whole post early, so
' later stages, including SaveEvent and UpdateEventList, run only when no earlier stage exits or
' fails. Action positions in the one-based collection are kept equal to each action's action_order
' by renumbering after every change of order, and IsPathInFolder limits script file writes to the
' scripts folder.
Imports System.IO
Imports Scheduler.Classes

Partial Module Web_UI_Events

    ''' <summary>
    ''' Reads the form from state (lPairs entries in tPair) and passes page on to SaveEvent. Each
    ''' stage has its own Try block that logs a numbered section message and leaves the sub, so a
    ''' failure in one stage prevents all later ones.
    ''' </summary>
    Sub HandleEventActionsPost(ByRef state As StateObject, ByRef page As String)
        Dim goodtogo As Boolean
        Dim m As Integer
        Dim dv_ref As Long
        Dim en_dimto As device_dimto_value
        Dim sVal(6) As String
        Dim dv As DeviceClass = Nothing
        Dim ea As EventClass
        Dim test_act As EventActionClass = Nothing
        Dim a As EventActionClass = Nothing
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim sStore As String = ""
        Dim sTmp As String = ""
        Dim authorized As Boolean = False
        Dim st_is_event As Integer
        Dim st_event_name As String = ""
        Dim temp_split As String() = Nothing
        Dim z As Integer
        Dim mea As MEEAScenes
        Dim tmi As Integer
        Dim newv As EventActionClass = Nothing
        Dim new_action As EventActionClass
        Dim jv As String
        Dim saveaction As String

        ' ea refers to gTempEV; every change below is made on it, and with no event under edit the
        ' post is ignored.
        ea = gTempEV

        If ea Is Nothing Then
            Exit Sub
        End If

        Try
            ' locate the command, make sure it is before
            'continuing

            For i = 0 To state.lPairs - 1
                ' A delete request is handled on its own: the posted action_index is read into i,
                ' which does not disturb the outer loop because the sub exits right after, and no
                ' other field of the post is applied.
                If state.tPair(i).Name = "action_delete.x" Then

                    For j = 0 To state.lPairs - 1
                        If state.tPair(j).Name = "action_index" Then
                            i = Val(state.tPair(j).Value)
                        End If
                    Next

                    ' m tracks the one-based position in the collection, because Remove takes a
                    ' position, not the action_order value; only the first action whose
                    ' action_order matches is removed.
                    m = 1
                    For Each a In ea.actions
                        If Not a Is Nothing Then
                            If a.action_order = i Then
                                ea.actions.Remove(m)
                                Exit For
                            End If
                        End If
                        m = m + 1
                    Next

                    ' Zero clears the selection, and the remaining actions are renumbered 1..Count
                    ' so action_order matches position again. Example: removing order 2 from
                    ' orders [1,2,3] leaves [1,3], renumbered to [1,2].
                    ea.action_index = 0

                    ' go through the plugin actions and refresh the array
                    For m = 1 To ea.actions.Count
                        ea.actions.Item(m).action_order = m
                    Next

                    Exit Sub

                End If
            Next


        Catch ex As Exception
            WriteMon("Error", "Handling post, Section 1 - Contact Support: " & ex.Message, "")
            Exit Sub
        End Try

        Try
            ' Collection indexes start at 1, so an action_index of 0, -1 or past Count throws and
            ' the posted action_index is tried instead. If neither works, a stays Nothing, and
            ' later assignments to its fields throw into the section 3 handler.
            a = ea.actions.Item(ea.action_index)
        Catch ex As Exception
            For i = 0 To state.lPairs - 1
                If state.tPair(i).Name = "action_index" Then
                    Try
                        a = ea.actions.Item(Val(state.tPair(i).Value))
                    Catch exx As Exception
                        a = Nothing
                    End Try
                    Exit For
                End If
            Next

        End Try


        Try

            For i = 0 To state.lPairs - 1

                ' In a multipart upload the pair name carries the part's header lines, so it is
                ' split on CRLF and each line is searched for the filename= parameter.
                If InStr(state.tPair(i).Name, "wavefile") Then

                    'file upload ctl_name
                    sStore = state.tPair(i).Name

                    temp_split = Split(sStore, vbCrLf)

                    For j = 0 To UBound(temp_split)
                        If InStr(temp_split(j), "wavefile") Then
                            st_is_event = InStr(temp_split(j), "filename=")

                            If st_is_event <> 0 Then
                                ' Mid starts 9 characters after the start of filename=, which is
                                ' where its value begins; a value of two quote characters means no
                                ' file was chosen, and that case is logged instead of saved.
                                If Mid(temp_split(j), st_is_event + 9, 2) <> Chr(34) + Chr(34) Then
                                    sStore = Mid(temp_split(j), st_is_event + 9)
                                    'remove the path B.S.
                                    st_is_event = Math.Max(InStrRev(sStore, "\"), InStrRev(sStore, "/"))
                                    sStore = Mid(sStore, st_is_event + 1)
                                    ' The uploaded content is written to the wave folder and
                                    ' recorded on the selected action, together with audio_wait
                                    ' and audio_host taken from the same post.
                                    SaveTextToFile(gExePath & "\wave\" & sStore, state.tPair(i).Value)
                                    a.wave_file = sStore
                                    fDEBUG_SERVER("Event Play WAV action, WAV file set to " & sStore)
                                    ' audio_wait is a checkbox: it is reset and set True only if
                                    ' its pair is present, since unchecked boxes are not posted.
                                    a.audio_wait = False
                                    For st_is_event = 0 To state.lPairs - 1
                                        If state.tPair(st_is_event).Name = "audio_wait" Then
                                            a.audio_wait = True
                                        End If
                                    Next
                                    For st_is_event = 0 To state.lPairs - 1
                                        If state.tPair(st_is_event).Name = "audio_host" Then
                                            a.audio_host = state.tPair(st_is_event).Value
                                        End If
                                    Next
                                    ' A successful upload ends the post here, so no other fields
                                    ' are applied and there is no save or list refresh.
                                    Exit Sub
                                Else
                                    WriteMon("Error", "Bad filename provided in WAV upload: " & Mid(temp_split(j), st_is_event + 9), "")
                                End If
                            End If

                        End If
                    Next
                End If

                ' Clearing bit 4 of misc2 here, before the main pass, lets the evCheckConditions
                ' case set it again only when that checkbox is posted as TRUE; with the box
                ' unchecked the bit stays cleared.
                If state.tPair(i).Name = "evCCMisc2" Then
                    ea.misc2 = ea.misc2 And Not 4
                End If

            Next

        Catch ex As Exception
            WriteMon("Error", "Handling post, Section 2 - Contact Support: " & ex.Message, "")
            Exit Sub
        End Try

        Try
            For i = 0 To state.lPairs - 1
                ' Each posted pair is dispatched by name. Several cases scan the whole list for
                ' related pairs, so pair order matters only for cases that leave the loop
                ' (action_edit.x) or the sub.
                Select Case state.tPair(i).Name
                    Case "action_test_event.x"
                        authorized = True
                        If authorized = True Then
                            ' Every action of the event runs through EventActionExec with the
                            ' current time and the posting user's name and rights; the post then
                            ' ends without saving.
                            For Each test_act In ea.actions
                                EventActionExec(ea, test_act, "", Now, "Event Page Test Button", "", state.UserName, state.UserRights)
                            Next
                        Else
                            WriteMon("Event", "Error: Secondary authorization prevented the test action button on event " & ea.group & " " & ea.Name, "")
                        End If

                        Exit Sub
                    Case "action_down.x"
                        ' The loop does not stop at a match, so if several action_index pairs are
                        ' posted the last one wins.
                        For j = 0 To state.lPairs - 1
                            If state.tPair(j).Name = "action_index" Then
                                tmi = Val(state.tPair(j).Value)
                            End If
                        Next

                        For Each newv In ea.actions
                            If newv.action_order = tmi Then
                                Exit For
                            End If
                        Next

                        ' The repeated order test is needed because, when no action matches, newv
                        ' is left holding the last action enumerated.
                        If Not newv Is Nothing Then
                            If newv.action_order = tmi Then
                                'tmi points to the index of the current thing. we wanna
                                'switch it with the next thing

                                ea.actions.Add(newv, , , tmi + 1)
                                ' Inserting a second reference after position tmi+1 and then
                                ' removing position tmi moves the action down one place. Example:
                                ' [A,B,C] with tmi=1 becomes [A,B,A,C], then [B,A,C]. For the last
                                ' action, tmi+1 exceeds Count and the Add throws into the section
                                ' 3 handler.
                                ea.actions.Remove(tmi)

                                ' Renumbering restores action_order = position for every action
                                ' after the move.
                                k = 1
                                For Each newv In ea.actions

                                    newv.action_order = (k)
                                    k = k + 1

                                Next
                            End If
                        End If

                    Case "action_up.x"
                        For j = 0 To state.lPairs - 1
                            If state.tPair(j).Name = "action_index" Then
                                tmi = Val(state.tPair(j).Value)
                            End If
                        Next

                        For Each newv In ea.actions
                            If newv.action_order = tmi Then
                                Exit For
                            End If
                        Next

                        If Not newv Is Nothing Then
                            If newv.action_order = tmi Then
                                'tmi points to the index of the current thing. we wanna
                                'switch it with the previous thing

                                ea.actions.Add(newv, , tmi - 1)
                                ' Inserting before position tmi-1 and then removing tmi+1 (the
                                ' original, shifted one place by the insert) moves the action up
                                ' one. Example: [A,B,C] with tmi=2 gives [B,A,B,C], then [B,A,C].
                                ' For the first action tmi-1 is 0, which is not a valid position
                                ' and throws.
                                ea.actions.Remove(tmi + 1)

                                k = 1
                                For Each newv In ea.actions

                                    newv.action_order = (k)
                                    k = k + 1

                                Next
                            End If
                        End If

                    Case "action_advanced_toggle.x"
                        ' Flips the module-wide gAdvancedEventEdit flag; the action itself is not
                        ' changed.
                        gAdvancedEventEdit = Not gAdvancedEventEdit
                    Case "new_script"
                        sStore = Trim(state.tPair(i).Value)
                        If sStore <> "" Then
                            ' Leading slashes, backslashes and ampersands are always stripped, and
                            ' leading dots only when gWebAllowFileAccess is 0, so the name is read
                            ' relative to the scripts folder and cannot start like an inline
                            ' statement. Example: with file access off, '..\x.vb' becomes 'x.vb'.
                            While (Left(sStore, 1) = "." And gWebAllowFileAccess = 0) Or _
                                  Left(sStore, 1) = "\" Or _
                                  Left(sStore, 1) = "/" Or _
                                  Left(sStore, 1) = "&"
                                sStore = Mid(sStore, 2)
                            End While

                            sTmp = ""
                            ' The file name is the part before any '(' that opens inline
                            ' parameters; for 'x.vb(1,2)' sTmp is 'x.vb'.
                            k = InStr(sStore, "(")
                            If k <> 0 Then
                                sTmp = Mid(sStore, 1, k - 1)
                            Else
                                sTmp = sStore
                            End If
                            ' A missing script file is created with an empty Main: names ending in
                            ' .vb get a Main taking a parm object, and other names get a
                            ' parameterless Main.
                            If Not File.Exists(gExePath & "\scripts\" & sTmp) Then
                                If sTmp.Trim.ToLower.EndsWith(".vb") Then
                                    SaveTextToFile(gExePath & "\scripts\" & sTmp, "Sub Main(parm as object)" + vbCrLf + vbCrLf + "End Sub")
                                Else
                                    SaveTextToFile(gExePath & "\scripts\" & sTmp, "Sub Main" + vbCrLf + vbCrLf + "End Sub")
                                End If
                            End If
                            ' The stored script keeps any parameters typed after the name; a
                            ' non-empty script_parms is then appended wrapped in parentheses, so
                            ' 'a,b' becomes '(a,b)'.
                            a.script = sStore

                            For k = 0 To state.lPairs - 1
                                If state.tPair(k).Name = "script_parms" Then
                                    sStore = Trim(state.tPair(k).Value)
                                    If sStore <> "" Then
                                        If Left(sStore, 1) <> "(" Then sStore = "(" + sStore
                                        If Right(sStore, 1) <> ")" Then sStore = sStore + ")"
                                        a.script = a.script + sStore
                                    End If
                                    Exit For
                                End If
                            Next
                        End If

                        ' Both flags are checkboxes, reset here and set only when their pairs are
                        ' present.
                        a.script_wait = False
                        a.script_single_instance = False
                        For k = 0 To state.lPairs - 1
                            'store parms....(until a better controller is discovered
                            If state.tPair(k).Name = "script_wait" Then
                                a.script_wait = True
                            End If

                            If state.tPair(k).Name = "script_single_instance" Then
                                a.script_single_instance = True
                            End If
                        Next

                    Case "script"
                        ' A non-empty new_script takes precedence: this case jumps to skip_this,
                        ' the label just before Next, and leaves a.script to the new_script case.
                        For k = 0 To state.lPairs - 1
                            If state.tPair(k).Name = "new_script" Then
                                If Trim(state.tPair(k).Value) <> "" Then
                                    'skip this one
                                    GoTo skip_this
                                End If
                            End If
                        Next

                        ' The chosen existing script name is stored as given, followed by any
                        ' script_parms in parentheses, the same way new_script does it.
                        sStore = Trim(state.tPair(i).Value)

                        a.script = sStore

                        For k = 0 To state.lPairs - 1
                            If state.tPair(k).Name = "script_parms" Then
                                sStore = Trim(state.tPair(k).Value)
                                If sStore <> "" Then
                                    If Left(sStore, 1) <> "(" Then sStore = "(" + sStore
                                    If Right(sStore, 1) <> ")" Then sStore = sStore + ")"
                                    a.script = a.script + sStore
                                End If
                                Exit For
                            End If
                        Next

                        a.script_wait = False
                        a.script_single_instance = False
                        For k = 0 To state.lPairs - 1
                            'store parms....(until a better controller is discovered
                            If state.tPair(k).Name = "script_wait" Then
                                a.script_wait = True
                            End If

                            If state.tPair(k).Name = "script_single_instance" Then
                                a.script_single_instance = True
                            End If

                        Next
                    Case "script_statement"
                        'had to do a little work here. user can provide a single line of code to perform.
                        'to differentiate between that, we use the "&" to begin every instance

                        'first, if a new script filename was specified, then we KNOW they want to use a file....
                        For k = 0 To state.lPairs - 1
                            ' An inline statement is used only when neither a new nor an existing
                            ' script name was posted.
                            If state.tPair(k).Name = "new_script" Or state.tPair(k).Name = "script" Then
                                If Trim(state.tPair(k).Value) <> "" Then
                                    'skip this one
                                    GoTo skip_this
                                End If
                            End If
                        Next

                        sStore = Trim(state.tPair(i).Value)

                        If sStore <> "" Then
                            ' The leading '&' marks the script as a single statement rather than a
                            ' file name; for example 'x = 1' is stored as '&x = 1'.
                            If Left(sStore, 1) <> "&" Then sStore = "&" & sStore

                            a.script = sStore

                            a.script_wait = False
                            a.script_single_instance = False
                            For k = 0 To state.lPairs - 1
                                If state.tPair(k).Name = "script_wait" Then
                                    a.script_wait = True
                                End If

                                If state.tPair(k).Name = "script_single_instance" Then
                                    a.script_single_instance = True
                                End If
                            Next
                        Else
                            ' An empty statement with no script file removes the selected action
                            ' itself, found by reference rather than by order; the selection is
                            ' then cleared and the rest renumbered.
                            m = 1
                            For Each newv In ea.actions
                                If newv Is a Then
                                    ea.actions.Remove(m)
                                    Exit For
                                End If
                                m = m + 1
                            Next
                            ea.action_index = 0
                            ' go through the plugin actions and refresh the array
                            For k = 1 To ea.actions.Count
                                ea.actions.Item(k).action_order = k
                            Next
                        End If
                    Case "script_edit"

                        ' The posted editor text replaces the whole content of the named file in
                        ' the scripts folder.
                        sStore = state.tPair(i).Value
                        For j = 0 To state.lPairs - 1
                            If state.tPair(j).Name = "script_edit_name" Then
                                st_event_name = state.tPair(j).Value
                                Exit For
                            End If
                        Next

                        'next, we can save the contents of the file....
                        Try
                            ' Line breaks are removed from the name before the folder check and
                            ' the write.
                            st_event_name = Replace(st_event_name, vbCr, "")
                            st_event_name = Replace(st_event_name, vbLf, "")

                            ' The write happens only when the resolved path stays inside the
                            ' scripts folder; otherwise an error is logged and nothing is written.
                            If IsPathInFolder(gExePath & "\scripts", gExePath & "\scripts\" & st_event_name) Then
                                My.Computer.FileSystem.WriteAllText(gExePath & "\scripts\" & st_event_name, sStore, False)
                            Else
                                WriteMon("Error", "Handling post, Saving Script File (" & gExePath & "\scripts\" & st_event_name & ") - file name is outside the scripts folder.", "")
                            End If

                        Catch ex As Exception
                            WriteMon("Error", "Handling post, Saving Script File (" & gExePath & "\scripts\" & st_event_name & ") - Contact Support: " & ex.Message, "")
                        End Try

                    Case "email_to"
                        a.email_to = state.tPair(i).Value
                    Case "email_from"
                        a.email_from = state.tPair(i).Value
                    Case "email_subject"
                        a.email_subject = state.tPair(i).Value
                    Case "email_body"
                        a.email_body = state.tPair(i).Value
                    Case "email_attachment"
                        a.email_attachment = state.tPair(i).Value
                    Case "device_string"
                        a.device_string = state.tPair(i).Value

                    Case "therm_cool_setpoint"
                        a.therm_cool_setpoint = Val(state.tPair(i).Value)
                    Case "therm_heat_setpoint"
                        a.therm_heat_setpoint = Val(state.tPair(i).Value)
                    Case "therm_action"
                        a.therm_action = Val(state.tPair(i).Value)

                    Case "dimval"
                        a.device_dimval = Val(state.tPair(i).Value)
                    Case "device_dimto"
                        a.device_dimto = Val(state.tPair(i).Value)

                    Case "dev_value"
                        ' A dev_value pair fixes the command at 19 and keeps the number before any
                        ' '...'; for example '50...100' stores 50.
                        a.device_command = 19
                        If InStr(state.tPair(i).Value, "...") > 0 Then
                            temp_split = Split(state.tPair(i).Value, "...")
                            a.device_value = Val(temp_split(0).Trim)
                        Else
                            a.device_value = Val(state.tPair(i).Value)
                        End If

                    Case "devaction"
                        ' The device comes from the first devlist pair; with none, dv_ref stays 0
                        ' and the lookup key is 'K0'.
                        For k = 0 To state.lPairs - 1
                            If state.tPair(k).Name = "devlist" Then
                                dv_ref = Val(state.tPair(k).Value)
                                Exit For
                            End If
                        Next

                        m = Val(state.tPair(i).Value)

                        ' Device list keys are the reference prefixed with K, so reference 123 is
                        ' looked up as 'K123'.
                        dv = Lists.DeviceListSL.Item("K" + dv_ref.ToString)

                        For k = 0 To state.lPairs - 1
                            If state.tPair(k).Name = "device_dimto" Then
                                en_dimto = Val(state.tPair(k).Value)
                                Exit For
                            End If
                        Next

                        ' Command 4 is remapped from the device's misc bits, tested in this order:
                        ' 4096 keeps 4; bit 1 gives 10 and bit 2 gives 7, but only when
                        ' device_dimto is DIMTO_ABSOLUTE; 8192 keeps 4. Each branch that changes
                        ' anything stores DIMTO_ABSOLUTE. Example: misc = 3 with absolute dimming
                        ' gives 10, since bit 1 is tested before bit 2.
                        If m = 4 Then
                            'dim to is being updated.
                            If (dv.misc And 4096) Then
                                m = 4
                                a.device_dimto = device_dimto_value.DIMTO_ABSOLUTE
                            ElseIf (dv.misc And 1) Then
                                If en_dimto = device_dimto_value.DIMTO_ABSOLUTE Then
                                    m = 10
                                    a.device_dimto = device_dimto_value.DIMTO_ABSOLUTE
                                End If
                            ElseIf (dv.misc And 2) Then
                                If en_dimto = device_dimto_value.DIMTO_ABSOLUTE Then
                                    m = 7
                                    a.device_dimto = device_dimto_value.DIMTO_ABSOLUTE
                                End If
                            ElseIf (dv.misc And 8192) Then
                                m = 4
                                a.device_dimto = device_dimto_value.DIMTO_ABSOLUTE
                            End If
                        End If


                        a.device_command = m

                        ' Only commands 19, 20 and 24 take a value, read from the device_value
                        ' pair.
                        If (m = 19) Or (m = 20) Or (m = 24) Then
                            For k = 0 To state.lPairs - 1
                                If state.tPair(k).Name = "device_value" Then
                                    a.device_value = Val(state.tPair(k).Value)
                                    Exit For
                                End If
                            Next
                        End If

                    Case "ev_message"
                        a.speaker_message = state.tPair(i).Value

                    Case "ev_launch_app"
                        a.launch_application = state.tPair(i).Value
                    Case "ev_launch_app_params"
                        a.launch_application_params = state.tPair(i).Value

                    Case "ev_speak"
                        ' Both speech flags are reset and then set only from the audio_wait and
                        ' speak_to_phone checkboxes.
                        a.speak_to_phone = False
                        a.audio_wait = False
                        a.speak_string = state.tPair(i).Value
                        For k = 0 To state.lPairs - 1
                            If state.tPair(k).Name = "audio_wait" Then
                                a.audio_wait = True
                            End If
                        Next
                        For k = 0 To state.lPairs - 1
                            If state.tPair(k).Name = "speak_to_phone" Then
                                a.speak_to_phone = True
                            End If
                        Next

                    Case "audio_host"
                        a.audio_host = state.tPair(i).Value
                        ' audio_wait is reset here too, so it follows the checkbox whichever audio
                        ' case runs.
                        a.audio_wait = False
                        For k = 0 To state.lPairs - 1
                            If state.tPair(k).Name = "audio_wait" Then
                                a.audio_wait = True
                            End If
                        Next

                    Case ("action_edit.x")
                        For k = 0 To state.lPairs - 1
                            If state.tPair(k).Name = "action_index" Then
                                ' The new selection is stored, but pi_actions is read from a, the
                                ' action that was selected when this post arrived.
                                ea.action_index = Val(state.tPair(k).Value)

                                saveaction = a.pi_actions

                                If saveaction Is Nothing Then saveaction = ""
                                If saveaction.Trim() <> "" Then

                                    'saveaction is plugin assigned index & action type
                                    temp_split = Split(saveaction, Chr(2))

                                    ' pi_actions holds fields separated by Chr(2); the first field
                                    ' gives the plugin index, cut at Chr(4) through MidString when
                                    ' that character appears anywhere in the text.
                                    If saveaction.Contains(Chr(4)) Then
                                        ea.action_plugin_index = MidString(temp_split(0), 1, Chr(4))
                                    Else
                                        ea.action_plugin_index = temp_split(0)
                                    End If

                                End If
                            End If
                        Next

                        ' Exit For ends the whole pass over pairs, so fields posted after
                        ' action_edit.x are not applied, though the later stages still run.
                        Exit For

                    Case "ev_action_new"
                        new_action = New EventActionClass

                        ' A numeric value is an action type; any other value makes a plugin action
                        ' whose plugin index is the value without its first two characters.
                        If IsNumeric(state.tPair(i).Value) Then
                            new_action.action_type = Val(state.tPair(i).Value)
                        Else
                            new_action.action_type = action_type_value.ACTION_PLUGIN
                            ea.action_plugin_index = Mid(state.tPair(i).Value, 3)
                        End If

                        If ea.actions Is Nothing Then
                            ea.actions = New Microsoft.VisualBasic.Collection
                        End If

                        ' New actions are appended, renumbered, and then selected by setting
                        ' action_index to Count, which is their position.
                        ea.actions.Add(new_action)
                        ' go through the plugin actions and refresh the array
                        For m = 1 To ea.actions.Count
                            ea.actions.Item(m).action_order = m
                        Next

                        ea.action_index = ea.actions.Count

                    Case "devlist"
                        If state.tPair(i).Value <> "" Then
                            ' Several devlist pairs are joined with commas, and goodtogo marks
                            ' that the first has been stored. Example: '12' then '15' gives
                            ' '12,15'.
                            If goodtogo = False Then
                                goodtogo = True
                                a.device_refs = state.tPair(i).Value
                            Else
                                a.device_refs = a.device_refs & "," & state.tPair(i).Value
                            End If
                        End If

                    Case "wait_minutes"
                        a.wait_minutes = Val(state.tPair(i).Value)
                    Case "wait_seconds"
                        a.wait_seconds = Val(state.tPair(i).Value)
                    Case "wait_ms"
                        a.wait_ms = Val(state.tPair(i).Value)
                    Case "infrared"
                        a.infrared = state.tPair(i).Value
                    Case "cancel_event"
                        a.cancel_event_name = state.tPair(i).Value

                    Case "delay_hours"
                        a.delay_hours = Val(state.tPair(i).Value)
                    Case "delay_minutes"
                        a.delay_minutes = Val(state.tPair(i).Value)
                    Case "delay_seconds"
                        a.delay_seconds = Val(state.tPair(i).Value)

                    Case "evCheckConditions"
                        If state.tPair(i).Value.Trim.ToUpper = "TRUE" Then
                            ea.misc2 = ea.misc2 Or 4
                        End If

                    Case "run_event_ref"
                        a.run_event_ref = Val(state.tPair(i).Value)

                    Case "phone_line_number"
                        a.phone_line_number = Val(state.tPair(i).Value)
                    Case "phone_action"
                        a.phone_action = Val(state.tPair(i).Value)
                    Case "phone_ring_count"
                        a.phone_ring_count = Val(state.tPair(i).Value)
                    Case "phone_greeting"
                        a.phone_greeting = state.tPair(i).Value

                    Case "phone_dial_number"
                        a.phone_dial_number = state.tPair(i).Value
                    Case "phone_dial_speak"
                        a.phone_dial_speak = state.tPair(i).Value

                    Case "phone_ring_timeout"
                        a.phone_ring_timeout = Val(state.tPair(i).Value)
                    Case "phone_ring_on_time"
                        a.phone_ring_on_time = Val(state.tPair(i).Value)
                    Case "phone_ring_off_time"
                        a.phone_ring_off_time = Val(state.tPair(i).Value)
                    Case "phone_ring_speak"
                        a.phone_ring_speak = state.tPair(i).Value

                    Case "dial_connection_name"
                        a.dial_connection_name = state.tPair(i).Value

                    Case "dial_disconnect_name"
                        a.dial_connection_name = state.tPair(i).Value

                    Case "zwave_action"
                        a.zwave_action_subtype = Val(state.tPair(i).Value.Trim)
                    Case "zwave_scene_data"
                        ' Values starting with K are keys into colMD; a missing key throws, which
                        ' leaves mea Nothing and the action unchanged. Any other value is taken as
                        ' a numeric scene ID.
                        If state.tPair(i).Value.ToUpper.StartsWith("K") Then
                            mea = Nothing
                            Try
                                mea = colMD(state.tPair(i).Value.Trim)
                            Catch ex As Exception
                                ' not there
                                mea = Nothing
                            End Try
                            If mea IsNot Nothing Then
                                ' The ref stays -1 unless the scene type is Manual or
                                ' SavedHSDevice, which also carry a device reference; the other
                                ' listed types store only the scene ID and scene text.
                                a.zwave_action_ref = -1
                                Select Case mea.SceneType
                                    Case ZWave_Scene_Type.Manual, ZWave_Scene_Type.SavedHSDevice
                                        a.zwave_action_ref = mea.dvRef
                                        a.zwave_action_int = mea.SceneID
                                        a.zwave_action_string = mea.dvScene
                                    Case ZWave_Scene_Type.Aspire, ZWave_Scene_Type.Standalone
                                        a.zwave_action_int = mea.SceneID
                                        a.zwave_action_string = mea.dvScene
                                End Select
                            End If

                        Else
                            a.zwave_action_int = Val(state.tPair(i).Value.Trim)
                        End If
                    Case "zwave_led_device", "zwave_poll_device", "zwave_resetmeter_device"
                        a.zwave_action_ref = Val(state.tPair(i).Value.Trim)

                    Case "zwave_led_button"
                        a.zwave_action_int = Val(state.tPair(i).Value.Trim)
                    Case "zwave_led_level"
                        a.zwave_action_string = state.tPair(i).Value.Trim
                    Case "protection_mode"
                        a.zwave_action_int = Val(state.tPair(i).Value.Trim)

                    Case "zwave_location"
                        ' The two location fields are joined with '[//]', so 'Kitchen' and 'East'
                        ' give 'Kitchen[//]East'; when zwave_location2 is posted empty, the joined
                        ' text ends in the separator and nothing is stored.
                        jv = state.tPair(i).Value.Trim
                        For z = 0 To state.lPairs - 1
                            If state.tPair(z).Name.ToLower = "zwave_location2" Then
                                jv = jv & "[//]" & state.tPair(z).Value
                                Exit For
                            End If
                        Next

                        If jv.EndsWith("[//]") Then Continue For

                        a.zwave_action_string = jv

                End Select
skip_this:
            Next

        Catch ex As Exception
            WriteMon("Error", "Handling post, Section 3 (Main) - Contact Support: " & ex.Message, "")
            Exit Sub
        End Try


        Try
            ' handle any plugin post-backs
            For i = 0 To state.lPairs - 1
                ' Each plugin_name pair hands the whole post to HandlePluginActionPost, along with
                ' the currently selected action index.
                If state.tPair(i).Name = "plugin_name" Then
                    HandlePluginActionPost(state, ea, ea.action_index)
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Handling post, Section 4 - Contact Support: " & ex.Message, "")
            Exit Sub
        End Try

        Try
            ' if we are to update...params.... then do it
            ' locate the command, make sure it is before
            'continuing

            For i = 0 To state.lPairs - 1
                ' action_update.x ends editing of the action: a selection of -1 means none, and
                ' the orders are renumbered. a is reused as the loop variable, so afterwards it no
                ' longer refers to the edited action.
                If (state.tPair(i).Name = "action_update.x") Then
                    ' deselect any selections. we are going to a new action.
                    ea.action_index = -1
                    ' go through the plugin actions and refresh the array
                    m = 1
                    For Each a In ea.actions
                        a.action_order = m
                        m = m + 1
                    Next
                    Exit For
                End If
            Next


        Catch ex As Exception
            WriteMon("Error", "Handling post, Section 5 - Contact Support: " & ex.Message, "")
            Exit Sub
        End Try

        Try
            ' if someone clicked the save button, perform it!
            For i = 0 To state.lPairs - 1
                ' Only an update.x pair saves the event; SaveEvent receives the page text and
                ' False.
                If state.tPair(i).Name = "update.x" Then

                    SaveEvent(page, False)

                    Exit For
                End If
            Next


        Catch ex As Exception
            WriteMon("Error", "Handling post, Section 6 - Contact Support: " & ex.Message, "")
            Exit Sub
        End Try


        ' The event list is refreshed whenever no earlier stage has exited; a failure here is only
        ' logged.
        Try
            ' update the event list. 
            UpdateEventList()
        Catch ex As Exception
            WriteMon("Error", "Handling post, Section 7 - Contact Support: " & ex.Message, "")
        End Try

    End Sub

    ''' <summary>
    ''' Decides whether filePath lies inside baseFolder after both are resolved to full paths, so
    ''' '..' segments are resolved before the comparison.
    ''' </summary>
    Private Function IsPathInFolder(ByVal baseFolder As String, ByVal filePath As String) As Boolean
        ' The root gets exactly one trailing separator, so a sibling such as scripts2 does not
        ' match scripts. Example: base C:\app\scripts and file C:\app\scripts\..\x.txt resolve to
        ' C:\app\scripts\ and C:\app\x.txt, giving False.
        Dim root As String = Path.GetFullPath(baseFolder).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
        ' The prefix test ignores case, matching how Windows compares paths.
        Return Path.GetFullPath(filePath).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

End Module
