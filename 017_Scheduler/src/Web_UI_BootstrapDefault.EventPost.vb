' Handles form posts from the event editing pages. EventPost parses the posted query string and
' picks a branch by its action field. Each branch changes the matching event, event group, trigger
' or action held by EventManager, and queues page commands such as REFRESH, newpage or
' popwarningmessage for the browser. A post with no action field but an hs3post=true pair is
' routed to plugin trigger or action handling by decoding its control names. Most branches find
' their target from refid plus posted index fields, and a branch that sets did_work makes the
' method save the whole configuration once at the end. IsPathInsideFolder backs the file-name
' checks in the audio upload and new-script branches.
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Scheduler.AlvoTra
Partial Public Class Web_UI_BootstrapDefault

    Inherits PageBuilderAndMenu.clsPageBuilder
    ''' <summary>
    ''' Most branches swallow their own exceptions, so a bad post usually ends with no change, or
    ''' with only a REFRESH. Branches written outside a Try, and the jui branches that throw on a
    ''' plugin message, let the exception leave this method, and then the closing save does not run.
    ''' A missing numeric or flag field reads as 0 or False, because Convert.ToInt32 and
    ''' Convert.ToBoolean return those for a null string, so an absent grpact or grpcond selects the
    ''' event rather than the group.
    ''' </summary>
    Private Sub EventPost(ByRef state As StateObject, ByVal querystring As String)

        ' ParseQueryString URL-decodes each pair. A key posted twice comes back from the
        ' collection as one comma-joined value, which matters for the checkbox and client-list
        ' loops further down that read every key.
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        ' This is Nothing when the post has no action field, which is the case for plugin-built
        ' forms that are detected below.
        Dim action As String = parts("action")

        ' refid is read from a shared global, not from this post. If that conversion throws, refid
        ' keeps its default of 0 and every later lookup by refid uses 0. Only enable_event and
        ' disable_event take their event reference from the posted ref field instead.
        Dim refid As Integer
        Try
            refid = CInt(Global_UtilsHS4.functions.refid)
        Catch ex As Exception

        End Try

        ' Do Action by what action variable contains
        Dim did_work As Boolean = False

        ' ctrl keeps the last control info decoded in the second pass. It is read only by
        ' select_plugin_trigger and select_plugin_action, and both test hs3post AndAlso
        ' ctrl.Decoded, so the short-circuit keeps ctrl unread when no hs3post pair was posted.
        Dim hs3post As Boolean = False
        Dim ctrl As eventsPageBuilder.EventWebControlInfo
        If action Is Nothing Then
            ' see if HS4 post
            For x = 0 To parts.Count - 1
                ' This first pass only looks for an hs3post key whose trimmed value is exactly
                ' "true"; every other key is ignored here.
                Dim key As String = parts.GetKey(x)
                Dim value As String = parts(key).Trim
                If Not (StringIsNullOrEmpty(key)) Then
                    If key = "hs3post" AndAlso value = "true" Then
                        hs3post = True
                    End If
                End If
            Next

            ' we know if its HS4 or 3 post
            If hs3post = True Then
                ' This second pass looks for the first key that names a plugin trigger or action
                ' control. Exit For stops at that key, so any later keys do not change action or
                ' ctrl.
                For x = 0 To parts.Count - 1
                    Dim key As String = parts.GetKey(x)
                    Dim value As String = parts(key).Trim
                    If Not StringIsNullOrEmpty(key) Then
                        If key = "hs3post" AndAlso value = "true" Then
                            hs3post = True
                        End If
                        ' The id key is skipped because it is never decoded as a control name.
                        ' Every other key goes to Util_Get_Control_Info, and only a result with
                        ' Decoded set is considered for routing.
                        If key.Trim <> "id" Then
                            ctrl = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                            If ctrl.Decoded = True Then
                                ' Name_or_ID "Trig" routes to select_plugin_trigger and "Act"
                                ' routes to select_plugin_action. A decoded control with any other
                                ' name leaves action as Nothing, and the scan goes on.
                                If ctrl.Name_or_ID = "Trig" Then
                                    action = "select_plugin_trigger"
                                    Exit For
                                ElseIf ctrl.Name_or_ID = "Act" Then
                                    action = "select_plugin_action"
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next

            End If
        End If

        ' When action is still Nothing, or names no case below, no Case matches. Nothing changes,
        ' no page command is added, and did_work stays False.
        Select Case action
            ' The whole event is dropped by refid. did_work is not set, so this request does not
            ' call the closing save. Any failure is swallowed, and the browser is still sent to
            ' events.html.
            Case "delete_event"
                Try
                    'delete the event
                    EventManager.GetEvent(refid)
                    ' GetEvent is called just before this and its result is discarded, so an
                    ' exception it raises skips RemoveEvent and lands in the empty Catch.
                    EventManager.RemoveEvent(refid)
                Catch ex As Exception
                End Try
                'redirect to events page
                pageCommands.Add("newpage", "events.html")

            ' Only asks the page to reload. Nothing in memory changes and no save happens.
            Case "cancel_options"
                Try
                    'send back to event page
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception
                End Try

            ' Applies the event options form. Each checkbox flag is updated first, then the four
            ' rerun fields are combined into Retrigger_Delay in seconds. did_work, and so the
            ' save, is set only when every step succeeds.
            Case "save_options"
                Try

                    'Get the event
                    Dim evt As EventClass = EventManager.GetEvent(refid)
                    Dim rerun_days, rerun_hours, rerun_minutes, rerun_seconds As String
                    Dim time_val As TimeSpan

                    If Not (evt Is Nothing) Then
                        'Parse options
                        If StringIsNullOrEmpty(parts("advanced")) Then
                            evt.Misc_Clear(evMISC.ADVANCED_OPTIONS)
                        Else
                            ' A field that is present but not "on" leaves ADVANCED_OPTIONS as it
                            ' was. The same rule holds for every flag below.
                            If parts("advanced") = "on" Then
                                evt.Misc_Set(evMISC.ADVANCED_OPTIONS)
                            End If
                        End If
                        If StringIsNullOrEmpty(parts("no_log")) Then
                            evt.Misc_Clear(evMISC.EVNO_LOG)
                        Else
                            If parts("no_log") = "on" Then
                                evt.Misc_Set(evMISC.EVNO_LOG)
                            End If
                        End If
                        If StringIsNullOrEmpty(parts("voice_command")) Then
                            evt.Misc_Clear(evMISC.VOICE_COMMAND)
                        Else
                            If parts("voice_command") = "on" Then
                                evt.Misc_Set(evMISC.VOICE_COMMAND)
                            End If
                        End If

                        ' The cloud_amazon and cloud_google checkboxes map to
                        ' AMAZON_DISCOVERY_ENABLED and GOOGLE_DISCOVERY_ENABLED, using the same
                        ' clear-if-absent, set-if-on rule.
                        If StringIsNullOrEmpty(parts("cloud_amazon")) Then
                            evt.Misc_Clear(evMISC.AMAZON_DISCOVERY_ENABLED)
                        Else
                            If parts("cloud_amazon") = "on" Then
                                evt.Misc_Set(evMISC.AMAZON_DISCOVERY_ENABLED)
                            End If
                        End If

                        If StringIsNullOrEmpty(parts("cloud_google")) Then
                            evt.Misc_Clear(evMISC.GOOGLE_DISCOVERY_ENABLED)
                        Else
                            If parts("cloud_google") = "on" Then
                                evt.Misc_Set(evMISC.GOOGLE_DISCOVERY_ENABLED)
                            End If
                        End If
                        If StringIsNullOrEmpty(parts("delete_after_run")) Then
                            evt.Misc_Clear(evMISC.DEL_AFTER_TRIG)
                        Else
                            If parts("delete_after_run") = "on" Then
                                evt.Misc_Set(evMISC.DEL_AFTER_TRIG)
                            End If
                        End If
                        If StringIsNullOrEmpty(parts("powerfail")) Then
                            evt.Misc_Clear(evMISC.INCLUDE_PF)
                        Else
                            If parts("powerfail") = "on" Then
                                evt.Misc_Set(evMISC.INCLUDE_PF)
                            End If
                        End If
                        If StringIsNullOrEmpty(parts("security")) Then
                            evt.Misc_Clear(evMISC.SECURITY)
                        Else
                            If parts("security") = "on" Then
                                evt.Misc_Set(evMISC.SECURITY)
                            End If
                        End If
                        If StringIsNullOrEmpty(parts("priority_event")) Then
                            evt.Misc_Clear(evMISC.PRIORITY_EVENT)
                        Else
                            If parts("priority_event") = "on" Then
                                evt.Misc_Set(evMISC.PRIORITY_EVENT)
                            End If
                        End If
                        ' TrimStart removes leading minus signs, so "-5" is read as 5 and the
                        ' delay can never be negative. A missing rerun field is Nothing, so
                        ' TrimStart throws and the Catch shows the warning. The flags already
                        ' changed above stay changed in memory but are not saved.
                        rerun_days = parts("rerun_days").TrimStart("-"c)
                        rerun_hours = parts("rerun_hours").TrimStart("-"c)
                        rerun_minutes = parts("rerun_minutes").TrimStart("-"c)
                        rerun_seconds = parts("rerun_seconds").TrimStart("-"c)
                        ' Example: days "1", hours "2", minutes "30", seconds "0" gives a TimeSpan
                        ' of 1.02:30:00. TotalSeconds is then 86400 + 7200 + 1800 = 95400, which
                        ' is stored below. Text that CInt cannot convert throws and is reported
                        ' through the warning.
                        time_val = New TimeSpan(CInt(rerun_days), CInt(rerun_hours), CInt(rerun_minutes), CInt(rerun_seconds))
                        ' Convert.ToInt32 rounds TotalSeconds. It throws OverflowException when
                        ' the total exceeds Int32.MaxValue seconds (about 24855 days), and that
                        ' case reaches the same warning.
                        evt.Retrigger_Delay = Convert.ToInt32(time_val.TotalSeconds)

                        did_work = True
                    End If
                Catch ex As Exception
                    ' This warning replaces the success path but does not stop the REFRESH that
                    ' follows, so the page reloads with whatever was set before the failure.
                    pageCommands.Add("popwarningmessage", "Error saving options, check input.")
                End Try
                ' Sent on every outcome of save_options, including when evt is Nothing.
                pageCommands.Add("REFRESH", "TRUE")

            ' The target comes from the posted ref field, not refid. A missing ref converts to 0.
            ' If GetEvent returns Nothing, the chained Misc_Clear throws, the inner Catch swallows
            ' it, and no REFRESH or save follows.
            Case "enable_event"
                Try
                    Try
                        'Get the event, and enable it
                        EventManager.GetEvent(Convert.ToInt32(parts("ref"))).Misc_Clear(evMISC.DISABLED)
                        did_work = True
                        pageCommands.Add("REFRESH", "TRUE")
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            Case "disable_event"
                Try
                    'Get the event and disable it
                    EventManager.GetEvent(Convert.ToInt32(parts("ref"))).Misc_Set(evMISC.DISABLED)
                    did_work = True
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception

                End Try
            ' Finishes an audio upload for a play-audio action. The file already sits in the temp
            ' folder under the name in PlayFileUpload_Temp_File. It is copied into Media under the
            ' name in qqfile, and the action is pointed at it.
            Case "action_playaudio_set_file"
                Try
                    Dim fileName As String = parts("qqfile")
                    Dim fileNameTemp As String = parts("PlayFileUpload_Temp_File")
                    Dim pa As EvACT_PLAYAUDIOFILE
                    Dim index As Integer = Convert.ToInt32(parts("index"))

                    ' grpact chooses between the group's GlobalActions and the event's Actions,
                    ' both found by refid. Convert.ToBoolean accepts only "True" or "False" in any
                    ' case, so other text throws and the outer Catch drops the whole request.
                    If Convert.ToBoolean(parts("grpact")) Then
                        pa = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Else
                        pa = EventManager.GetEvent(refid).Actions.GetOne(index)
                    End If


                    ' When there is no action at that index or no file name was posted, nothing
                    ' happens and no REFRESH is sent.
                    If pa Is Nothing Then
                    ElseIf StringIsNullOrEmpty(fileName) Then
                    Else
                        Try
                            ' The destination is built from the posted file name, so it is
                            ' resolved and checked to lie below Media before anything is written.
                            Dim destPath As String = FixPath(gExePath & "\Media\" & fileName)
                            ' When the file name would resolve outside Media, or to Media itself,
                            ' the ArgumentException is reported through the same warning path as a
                            ' copy failure.
                            If Not IsPathInsideFolder(FixPath(gExePath & "\Media\"), destPath) Then
                                Throw New ArgumentException("Invalid file name.")
                            End If
                            ' Path.GetFileName keeps only the last segment of the temp name, so
                            ' the source is always looked up directly inside temp. File.Copy
                            ' without an overwrite flag throws when the destination already
                            ' exists, and that also becomes a warning.
                            System.IO.File.Copy(FixPath(gExePath & "\temp\" & System.IO.Path.GetFileName(fileNameTemp)), destPath)
                            ' The action stores a path relative to the program folder, so it can
                            ' be combined with gExePath later. It is set only after the copy
                            ' succeeded.
                            pa.file_to_play = FixPath("Media\" & fileName)
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Error uploading file:  " & ex.Message)
                        End Try
                        ' REFRESH is queued whether the copy worked or not. did_work is never set
                        ' in this branch, so the new file_to_play is not saved by this request.
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch ex As Exception

                End Try
            ' Sets the timer name and timer action code on a timer action. Nothing changes when
            ' the action is missing or no name was posted.
            Case "select_timer_action"
                Try
                    Dim pa As EvACT_TIMER
                    Dim index As Integer = Convert.ToInt32(parts("index"))

                    If Convert.ToBoolean(parts("grpact")) Then
                        pa = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Else
                        pa = EventManager.GetEvent(refid).Actions.GetOne(index)
                    End If

                    Dim timer_action As String = parts("timer_action")
                    Dim timer_name As String = parts("timer_name")

                    If pa Is Nothing Then
                    ElseIf StringIsNullOrEmpty(timer_name) Then
                    Else
                        pa.TimerName = timer_name
                        ' CInt throws on a non-numeric timer_action after TimerName has already
                        ' been assigned. The Catch then leaves the action with the new name and
                        ' the old code, and without a REFRESH.
                        pa.TimerAction = CInt(timer_action)
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch ex As Exception

                End Try

            ' Same pattern as select_timer_action, but for a counter action's name and action
            ' code.
            Case "select_counter_action"
                Try
                    Dim pa As EvACT_COUNTER
                    Dim index As Integer = Convert.ToInt32(parts("index"))

                    If Convert.ToBoolean(parts("grpact")) Then
                        pa = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Else
                        pa = EventManager.GetEvent(refid).Actions.GetOne(index)
                    End If

                    Dim counter_action As String = parts("counter_action")
                    Dim counter_name As String = parts("counter_name")

                    If pa Is Nothing Then
                    ElseIf StringIsNullOrEmpty(counter_name) Then
                    Else
                        pa.CounterName = counter_name
                        pa.CounterAction = CInt(counter_action)
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch ex As Exception

                End Try

            ' Trigger lookups use two coordinates: index within a trigger group and groupindex of
            ' that group. grpcond selects the group's GlobalConditions instead of the event's
            ' Triggers.
            Case "trigger_value_change_specific"
                Try
                    Dim pt As EvTrig_DEVICE_VALUE
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupTrigOrder As Integer = Convert.ToInt32(parts("groupindex"))

                    If Convert.ToBoolean(parts("grpcond")) Then
                        pt = EventManager.GetEvGroup(refid).GlobalConditions.GetOne(index, groupTrigOrder)
                    Else
                        pt = EventManager.GetEvent(refid).Triggers.GetOne(index, groupTrigOrder)
                    End If

                    If pt Is Nothing Then
                    Else
                        Dim checkval As String = parts("checked")

                        ' A missing checked field leaves the trigger unchanged. Any present value
                        ' other than exactly "true" passes False.
                        If Not StringIsNullOrEmpty(checkval) Then
                            Dim tvalue As Boolean
                            If checkval = "true" Then
                                tvalue = True
                            Else : tvalue = False
                            End If
                            pt.SetSpecificUserForced(tvalue)
                            pageCommands.Add("REFRESH", "TRUE")
                        End If

                    End If
                Catch ex As Exception

                End Try

            Case "select_trigger_specific_value"
                Try
                    Dim pt As EvTrig_DEVICE_VALUE
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupTrigOrder As Integer = Convert.ToInt32(parts("groupindex"))

                    If Convert.ToBoolean(parts("grpcond")) Then
                        pt = EventManager.GetEvGroup(refid).GlobalConditions.GetOne(index, groupTrigOrder)
                    Else
                        pt = EventManager.GetEvent(refid).Triggers.GetOne(index, groupTrigOrder)
                    End If

                    If pt Is Nothing Then
                    Else
                        ' The raw posted value is handed to the trigger to parse.
                        ' select_trigger_value below does exactly the same, so both actions reach
                        ' the same code.
                        pt.ProcessPostDeviceValue(parts("value"))
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch ex As Exception

                End Try

            Case "select_trigger_value"
                Try
                    Dim pt As EvTrig_DEVICE_VALUE
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupTrigOrder As Integer = Convert.ToInt32(parts("groupindex"))

                    If Convert.ToBoolean(parts("grpcond")) Then
                        pt = EventManager.GetEvGroup(refid).GlobalConditions.GetOne(index, groupTrigOrder)
                    Else
                        pt = EventManager.GetEvent(refid).Triggers.GetOne(index, groupTrigOrder)
                    End If

                    If pt Is Nothing Then
                    Else
                        pt.ProcessPostDeviceValue(parts("value"))
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch ex As Exception

                End Try

            ' Rebuilds the field name that the trigger's own ProcessPostUI expects and posts a
            ' single day checkbox through it. A missing trigger or day field leaves through Exit
            ' Select, with no refresh.
            Case "trigger_select_day"
                Try
                    Dim pt As EvTrig_DATE_DAY
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupTrigOrder As Integer = Convert.ToInt32(parts("groupindex"))

                    If Convert.ToBoolean(parts("grpcond")) Then
                        pt = EventManager.GetEvGroup(refid).GlobalConditions.GetOne(index, groupTrigOrder)
                    Else
                        pt = EventManager.GetEvent(refid).Triggers.GetOne(index, groupTrigOrder)
                    End If

                    Dim dayVal As String = parts("day")
                    Dim checkedVal As String = parts("checked")

                    If pt Is Nothing Then
                        Exit Select
                    ElseIf StringIsNullOrEmpty(parts("day")) Then
                        Exit Select
                    End If

                    ' Example: day value D, groupindex 1, index 2 and checked "true" give
                    ' D_12_G1_T2=true as the text handed to ProcessPostUI.
                    Dim differentiator As String = "_12_G" & groupTrigOrder.ToString & "_T" & index.ToString & "="
                    Dim postText = dayVal & differentiator & checkedVal
                    pt.ProcessPostUI(postText, index)

                    pageCommands.Add("REFRESH", "TRUE")


                Catch ex As Exception

                End Try

            ' Adds one date to a date trigger's list. Convert.ToDateTime parses using the current
            ' culture, so the date format the page posts has to match the server's culture, or the
            ' parse throws and the Catch drops the request.
            Case "trigger_add_date"
                Try
                    Dim pt As EvTrig_DATE_DAY
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupTrigOrder As Integer = Convert.ToInt32(parts("groupindex"))

                    If Convert.ToBoolean(parts("grpcond")) Then
                        pt = EventManager.GetEvGroup(refid).GlobalConditions.GetOne(index, groupTrigOrder)
                    Else
                        pt = EventManager.GetEvent(refid).Triggers.GetOne(index, groupTrigOrder)
                    End If

                    If pt Is Nothing Then
                        Exit Select
                    ElseIf StringIsNullOrEmpty(parts("date")) Then
                        Exit Select
                    End If

                    pt.AddDateToList(Convert.ToDateTime(parts("date")))
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception

                End Try

            Case "trigger_delete_date"
                Try
                    Dim pt As EvTrig_DATE_DAY
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupTrigOrder As Integer = Convert.ToInt32(parts("groupindex"))

                    If Convert.ToBoolean(parts("grpcond")) Then
                        pt = EventManager.GetEvGroup(refid).GlobalConditions.GetOne(index, groupTrigOrder)
                    Else
                        pt = EventManager.GetEvent(refid).Triggers.GetOne(index, groupTrigOrder)
                    End If

                    If pt Is Nothing Then
                        Exit Select
                    ElseIf StringIsNullOrEmpty(parts("date")) Then
                        Exit Select
                    End If

                    ' The date is passed through as the posted string, with no parsing, so it must
                    ' match the list entry the way DeleteDateFromList compares them.
                    pt.DeleteDateFromList(parts("date"))
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception

                End Try

            ' Changes the label shown for one device inside a device action. Devices are keyed "K"
            ' plus their reference, for example "K57" for dvref 57. This branch sends no REFRESH
            ' and sets no did_work.
            Case "select_device_control"
                Try
                    Dim pa As EvACT_DEVICE
                    Dim da As EvACT_DEVICE.clsDevAction
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim dvRef As Integer = Convert.ToInt32(parts("dvref"))

                    If Convert.ToBoolean(parts("grpact")) Then
                        pa = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Else
                        pa = EventManager.GetEvent(refid).Actions.GetOne(index)
                    End If
                    Dim displayText As String

                    If pa Is Nothing Then
                        Exit Select
                    End If

                    displayText = parts("value")

                    ' Contains is checked first so that a device which is not in this action is
                    ' skipped instead of throwing on Item.
                    If pa.devices.Contains("K" & dvRef.ToString) Then
                        da = CType(pa.devices.Item("K" & dvRef.ToString), EvACT_DEVICE.clsDevAction)
                        da.ControlLabel = displayText

                    End If
                Catch ex As Exception

                End Try
            Case "delete_device_from_action"
                Try
                    Dim pa As EvACT_DEVICE
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim dvRef As Integer = Convert.ToInt32(parts("dvref"))

                    If Convert.ToBoolean(parts("grpact")) Then
                        pa = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Else
                        pa = EventManager.GetEvent(refid).Actions.GetOne(index)
                    End If

                    If pa Is Nothing Then
                        Exit Select
                    End If

                    ' Removal uses the same "K"-prefixed key. REFRESH is sent only when something
                    ' was actually removed.
                    If pa.devices.Contains("K" & dvRef.ToString) Then
                        pa.devices.Remove("K" & dvRef.ToString)
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch ex As Exception

                End Try

            Case "delete_delayed_device_ref"
                Try
                    Dim pa As EvACT_REM_DEL_DEVICE
                    Dim index As Integer = Convert.ToInt32(parts("index"))

                    If Convert.ToBoolean(parts("grpact")) Then
                        pa = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Else
                        pa = EventManager.GetEvent(refid).Actions.GetOne(index)
                    End If

                    If pa Is Nothing Then
                        Exit Select
                    End If

                    ' dvRef is handed to selected_devices.Remove. REFRESH follows whether or not
                    ' that device was in the list.
                    Dim dvRef As Integer = Convert.ToInt32(parts("dvref"))
                    pa.selected_devices.Remove(dvRef)
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception

                End Try

            ' Adds a device to a remove-delayed-device action by faking the post that the action's
            ' own form would send. Only a value that GetDeviceByRef resolves is used.
            Case "select_remove_delayed_device_action"
                Try
                    Dim pa As EvACT_REM_DEL_DEVICE
                    Dim index As Integer = Convert.ToInt32(parts("index"))

                    If Convert.ToBoolean(parts("grpact")) Then
                        pa = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Else
                        pa = EventManager.GetEvent(refid).Actions.GetOne(index)
                    End If

                    If Not pa Is Nothing Then
                        Dim selectval As Integer = Convert.ToInt32(parts("value"))
                        Dim hsDev As Object = GetDeviceByRef(selectval)
                        If Not hsDev Is Nothing Then
                            ' Example: index 3 and value 57 give the text
                            ' ActionDeviceList_12_A3_xxx1_dvRef57=57 for ProcessPostUI.
                            Dim differentiator As String = "ActionDeviceList_12_A" & index.ToString & "_xxx1_dvRef" & selectval.ToString
                            Dim postText = differentiator & "=" & selectval.ToString
                            pa.ProcessPostUI(postText, index)
                        End If
                    End If
                Catch ex As Exception

                End Try
                ' This sits outside the Try, so the page reloads even when the lookup or
                ' conversion failed.
                pageCommands.Add("REFRESH", "TRUE")

            ' Adds a new device entry, holding only its reference, to a device action.
            ' device_index -1 appends and any other value inserts at that position. A missing
            ' device_index converts to 0 and so inserts at the front.
            Case "select_device_action"
                Try
                    Dim pa As EvACT_DEVICE
                    Dim da As EvACT_DEVICE.clsDevAction
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim deviceindex As Integer = Convert.ToInt32(parts("device_index"))

                    If Convert.ToBoolean(parts("grpact")) Then
                        pa = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Else
                        pa = EventManager.GetEvent(refid).Actions.GetOne(index)
                    End If

                    If Not pa Is Nothing Then
                        Dim selectval As Integer = Convert.ToInt32(parts("value"))
                        Dim hsDev As Object = GetDeviceByRef(selectval)
                        If Not hsDev Is Nothing Then
                            ' The new clsDevAction carries nothing but dvRef. Its control label
                            ' and value are filled in later, for example by select_device_control
                            ' or the edit_then device fields.
                            da = New EvACT_DEVICE.clsDevAction
                            da.dvRef = selectval

                            ' DVAdd
                            If deviceindex = -1 Then
                                pa.DVAdd(da)
                            Else
                                pa.DVInsert(deviceindex, da)
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
                pageCommands.Add("REFRESH", "TRUE")

            ' Points a device value trigger at a device. The posted value is stored as
            ' ev_trig_dvRef in every case.
            Case "select_device"
                Try
                    Dim pt As EvTrig_DEVICE_VALUE
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupTrigOrder As Integer = Convert.ToInt32(parts("groupindex"))

                    If Convert.ToBoolean(parts("grpcond")) Then
                        pt = EventManager.GetEvGroup(refid).GlobalConditions.GetOne(index, groupTrigOrder)
                    Else
                        pt = EventManager.GetEvent(refid).Triggers.GetOne(index, groupTrigOrder)
                    End If

                    If Not pt Is Nothing Then
                        ' The value "-2" also sets AnyDevice, and ev_trig_dvRef then holds -2. Any
                        ' other value clears AnyDevice.
                        If parts("value") = "-2" Then
                            pt.AnyDevice = True
                        Else
                            pt.AnyDevice = False
                        End If
                        pt.ev_trig_dvRef = Convert.ToInt32(parts("value"))
                    End If
                Catch ex As Exception

                End Try
                pageCommands.Add("REFRESH", "TRUE")

            ' Saves the event note. The field only has to be present, so an empty note text clears
            ' the note.
            Case "edit_notes"
                Try
                    Dim evt As EventClass

                    If Not (parts("event_note") Is Nothing) Then
                        evt = EventManager.GetEvent(refid)

                        If Not (evt Is Nothing) Then
                            'Parse options
                            evt.UserNote = parts("event_note")
                            did_work = True
                        End If
                    End If
                    ' did_work is False here both when event_note was missing and when refid named
                    ' no event, and both cases get the same warning.
                    If Not (did_work) Then
                        pageCommands.Add("popwarningmessage", "Error saving note, reselect the event and try again.")
                    End If
                Catch ex As Exception

                End Try

            ' Saves the name form. An optional group move comes first, then the voice command,
            ' then a rename that must not clash with another event's name, and finally navigation
            ' back to the event page.
            Case "edit_name"
                Dim evt As EventClass
                Try

                    evt = EventManager.GetEvent(refid)
                    Dim oldGroupName As String
                    ' The group move is skipped when group_reassign is missing or empty, and also
                    ' when it equals the event's trimmed current group name. The posted name
                    ' itself is not trimmed for that comparison.
                    If Not StringIsNullOrEmpty(parts("group_reassign")) Then
                        Dim groupName As String
                        groupName = parts("group_reassign")

                        If Not evt Is Nothing Then
                            oldGroupName = evt.EvGroup.Group.Trim
                            If Not oldGroupName = groupName Then
                                Dim groupReference As Integer = evt.EvGroup.Ref
                                Dim checkGrp As EventGroup = Nothing
                                Try
                                    ' A lookup by name that throws is treated the same as no such
                                    ' group, which leads to creating the group below.
                                    checkGrp = EventManager.GetEvGroup(groupName)
                                Catch ex As Exception
                                    checkGrp = Nothing
                                End Try

                                If Not checkGrp Is Nothing Then
                                    ' The move is made by setting the group reference, and
                                    ' EvGroupChangeCheck then receives the old group name.
                                    evt.SetEvGroup = checkGrp.Ref
                                    EventManager.EvGroupChangeCheck(evt, oldGroupName)
                                Else
                                    'add it
                                    checkGrp = New EventGroup
                                    ' The new group gets the trimmed name. Its Ref is read only
                                    ' after AddGroup, and that value is what the event is moved
                                    ' to.
                                    checkGrp.Group = groupName.Trim
                                    EventManager.AddGroup(checkGrp)
                                    evt.SetEvGroup = checkGrp.Ref
                                    If Not EventManager Is Nothing Then
                                        EventManager.EvGroupChangeCheck(evt, oldGroupName)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If Not evt Is Nothing Then
                        ' voice_command is written on every edit_name post, so a form that leaves
                        ' the field out stores Nothing.
                        evt.VoiceCommand = parts("voice_command")
                    End If
                    Dim newName = parts("neweventname")
                    If Not evt Is Nothing Then
                        If Not evt.Name = newName Then
                            ' GetEvent is called with the new name here, looking the event up by
                            ' name. Any event found under that name blocks the rename.
                            If Not (EventManager.GetEvent(newName) Is Nothing) Then
                                pageCommands.Add("popwarningmessage", "Event name is in use, please choose a different name.")
                                ' Exit Sub returns before the closing save, so the group move and
                                ' voice command set earlier in this post stay in memory without
                                ' being written by this request.
                                Exit Sub
                            End If
                            ' RenameName receives the event reference together with the old and
                            ' new names. It is only called when the name actually changed.
                            EventManager.RenameName(refid, evt.Name, newName)
                        End If
                    End If

                    'go back to event page
                    pageCommands.Add("newpage", "events.html?ref=" & evt.evRef.ToString & "&subpage=event.html")
                Catch ex As Exception

                End Try
                ' did_work is set after the Try, so the save runs even if a step inside failed,
                ' for example when evt was Nothing and building the newpage URL threw.
                did_work = True

            Case "cancel_edit_name"
                Try
                    Dim evt As EventClass
                    ' If refid names no event, evt.evRef throws, the Catch swallows it, and no
                    ' page command is sent.
                    evt = EventManager.GetEvent(refid)
                    'go back to event page
                    pageCommands.Add("newpage", "events.html?ref=" & evt.evRef.ToString & "&subpage=event.html")
                Catch ex As Exception

                End Try


            ' Changes how one trigger is joined to its neighbours. "or if" moves the chosen
            ' trigger out into an empty trigger group, and "and if" folds it into an existing
            ' group. index is the trigger's place in its group and groupindex is the group.
            Case "select_and_or"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupTrigOrder As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim eventTrig As Boolean = Convert.ToBoolean(parts("grpcond"))
                    ' Only the exact strings "or if" and "and if" do anything. Any other value
                    ' still reaches the REFRESH and the save after the inner Select.
                    Dim address As String = parts("value")
                    Dim ptg As EvTrig_BASE
                    Dim eventTrigGroup As EventGroup
                    Dim eventTrigEvent As EventClass
                    Dim z As Integer

                    Select Case address
                        Case "or if"

                            'check if its the main if, or first if in a group, or an individual if
                            ptg = Nothing
                            ' Four cases come from whether groupindex and index are zero: the very
                            ' first trigger, a later trigger in group 0, the first trigger of a
                            ' later group, and a later trigger in a later group.
                            If groupTrigOrder = 0 And index = 0 Then
                                'we are clicking the main if (or first if in a group)
                                If eventTrig = True Then
                                    'get the group in question
                                    eventTrigGroup = EventManager.GetEvGroup(refid)
                                    'move all if statments down to then end
                                    If eventTrigGroup.GlobalConditions.CountInGroup(0) > 1 Then
                                        'get the main if in the group
                                        ptg = eventTrigGroup.GlobalConditions.GetOne(0, 0)
                                        ' The first trigger is moved only when group 0 holds more
                                        ' than one trigger, so a lone first trigger stays where it
                                        ' is.
                                        If (ptg IsNot Nothing) Then
                                            'we have the main if
                                            'get the main if out of the group
                                            eventTrigGroup.GlobalConditions.RemoveAt(Index:=0, GroupIdx:=0)
                                            'put the old main if in the next group
                                            ptg.TriggerGroupID = CShort(eventTrigGroup.GlobalConditions.GetNextEmptyGroup)
                                            eventTrigGroup.GlobalConditions.Add(ptg, Index:=0)
                                        End If
                                    End If
                                Else
                                    'get the event in question
                                    eventTrigEvent = EventManager.GetEvent(refid)
                                    'move all if statments down to then end
                                    If eventTrigEvent.Triggers.CountInGroup(0) > 1 Then
                                        'get the main if in the group
                                        ptg = eventTrigEvent.Triggers.GetOne(0, 0)
                                        If (ptg IsNot Nothing) Then
                                            'we have the main if
                                            'get the main if out of the group
                                            eventTrigEvent.Triggers.RemoveAt(0, 0)
                                            'put the old main if in the next group
                                            ptg.TriggerGroupID = CShort(eventTrigEvent.Triggers.GetNextEmptyGroup)
                                            ' Same move as for group conditions, applied to the
                                            ' event's own Triggers.
                                            eventTrigEvent.Triggers.Add(ptg, Index:=0)
                                        End If
                                    End If

                                End If
                            ElseIf groupTrigOrder = 0 And index <> 0 Then
                                'we are working with an individual if
                                If eventTrig = True Then
                                    'get the group in question
                                    eventTrigGroup = EventManager.GetEvGroup(refid)
                                    'get the specific if in question
                                    ptg = eventTrigGroup.GlobalConditions.GetOne(index, 0)
                                    If (ptg IsNot Nothing) Then
                                        'we have the specific if
                                        'get it out of the group
                                        eventTrigGroup.GlobalConditions.RemoveAt(Index:=index, GroupIdx:=0)
                                        'put the if in the next group
                                        'and renumber positions
                                        ptg.TriggerGroupID = CShort(eventTrigGroup.GlobalConditions.GetNextEmptyGroup)
                                        ' A later trigger of group 0 is taken out and re-added as
                                        ' the first member of a new empty group, which separates
                                        ' it from group 0 by "or".
                                        eventTrigGroup.GlobalConditions.Add(ptg, Index:=0)
                                    End If
                                Else
                                    'get the if in question
                                    ptg = EventManager.GetEvent(refid).Triggers.GetOne(index, 0)
                                    If (ptg IsNot Nothing) Then
                                        'we have the specific if
                                        'get it out of the group
                                        EventManager.GetEvent(refid).Triggers.RemoveAt(Index:=index, GroupIdx:=0)
                                        'put the if in the next group
                                        'and renumber positions
                                        ptg.TriggerGroupID = CShort(EventManager.GetEvent(refid).Triggers.GetNextEmptyGroup)
                                        ' GetEvent is called again for each step here. Every call
                                        ' must return the same event for the removal and the
                                        ' re-add to land in the same collection.
                                        EventManager.GetEvent(refid).Triggers.Add(ptg, Index:=0)
                                    End If
                                End If
                            ElseIf groupTrigOrder <> 0 And index = 0 Then
                                'do nothing, trig is already the first if in a grp

                            ElseIf groupTrigOrder <> 0 And index <> 0 Then
                                'we are working with an individual if
                                If eventTrig = True Then
                                    'get the group in question
                                    eventTrigGroup = EventManager.GetEvGroup(refid)
                                    'get the specific if in question
                                    ptg = If(eventTrigGroup IsNot Nothing, eventTrigGroup.GlobalConditions.GetOne(index, groupTrigOrder), Nothing)
                                    If (ptg IsNot Nothing) Then
                                        'we have the specific if
                                        'get it out of the group
                                        eventTrigGroup.GlobalConditions.RemoveAt(Index:=index, GroupIdx:=groupTrigOrder)
                                        'put the if in the next group
                                        'and renumber positions
                                        ptg.TriggerGroupID = CShort(eventTrigGroup.GlobalConditions.GetNextEmptyGroup)
                                        eventTrigGroup.GlobalConditions.Add(ptg, Index:=0)
                                    End If
                                Else
                                    'get the if in question
                                    eventTrigEvent = EventManager.GetEvent(refid)
                                    ptg = If(eventTrigEvent IsNot Nothing, eventTrigEvent.Triggers.GetOne(index, groupTrigOrder), Nothing)
                                    If (ptg IsNot Nothing) Then
                                        'we have the specific if
                                        'get it out of the group
                                        eventTrigEvent.Triggers.RemoveAt(Index:=index, GroupIdx:=groupTrigOrder)
                                        'put the if in the next group
                                        'and renumber positions
                                        ptg.TriggerGroupID = CShort(eventTrigEvent.Triggers.GetNextEmptyGroup)
                                        eventTrigEvent.Triggers.Add(ptg, Index:=0)
                                    End If
                                End If
                            End If
                        Case "and if"
                            'check if its the main if, or first if in a group, or an individual if
                            ptg = Nothing
                            ' "and if" on the very first trigger takes it out of position 0 and
                            ' adds it back with Index 1, keeping its group id. As with "or if",
                            ' this happens only when group 0 holds more than one trigger.
                            If groupTrigOrder = 0 And index = 0 Then
                                'we are clicking the main if (or first if in a group)
                                If eventTrig = True Then
                                    'get the group in question
                                    eventTrigGroup = EventManager.GetEvGroup(refid)
                                    'move all if statments down to then end
                                    If eventTrigGroup.GlobalConditions.CountInGroup(0) > 1 Then
                                        'get the main if in the group
                                        ptg = eventTrigGroup.GlobalConditions.GetOne(0, 0)
                                        If ptg IsNot Nothing Then
                                            'we have the main if, get it out of the group
                                            eventTrigGroup.GlobalConditions.RemoveAt(Index:=0, GroupIdx:=0)
                                            'put the old main into group 2
                                            eventTrigGroup.GlobalConditions.Add(ptg, Index:=1)
                                        End If
                                    End If
                                Else
                                    'get the event in question
                                    If EventManager.GetEvent(refid).Triggers.CountInGroup(0) > 1 Then
                                        'get the main if in the group
                                        ptg = EventManager.GetEvent(refid).Triggers.GetOne(0, 0)
                                        If ptg IsNot Nothing Then
                                            'we have the main if, get it out of the group
                                            EventManager.GetEvent(refid).Triggers.RemoveAt(Index:=0, GroupIdx:=0)
                                            'put the old main into group 2
                                            EventManager.GetEvent(refid).Triggers.Add(ptg, Index:=1)
                                        End If
                                    End If

                                End If
                            ElseIf groupTrigOrder = 0 And index <> 0 Then
                                'do nothing, trig is already the first if in a grp

                            ElseIf groupTrigOrder <> 0 And index = 0 Then
                                'we are clicking the main if of a sub-trig group
                                If eventTrig = True Then
                                    'get the group in question
                                    eventTrigGroup = EventManager.GetEvGroup(refid)
                                    'move all if statments down to then end
                                    If eventTrigGroup.GlobalConditions.CountInGroup(GroupIdx:=groupTrigOrder) > 1 Then
                                        'get the main if in the group
                                        ptg = eventTrigGroup.GlobalConditions.GetOne(0, GroupIdx:=groupTrigOrder)
                                        If (ptg IsNot Nothing) Then
                                            'we have the main if, get it out of the group
                                            eventTrigGroup.GlobalConditions.RemoveAt(Index:=0, GroupIdx:=groupTrigOrder)
                                            'put the old main into group 2
                                            eventTrigGroup.GlobalConditions.Add(ptg, Index:=1)
                                        End If
                                    Else
                                        'this is the only if,
                                        'so we want to move it to the previous group
                                        'get the main if in the group
                                        ptg = eventTrigGroup.GlobalConditions.GetOne(0, GroupIdx:=groupTrigOrder)
                                        If (ptg IsNot Nothing) Then
                                            'get the if out of the group
                                            eventTrigGroup.GlobalConditions.RemoveAt(Index:=0, GroupIdx:=groupTrigOrder)
                                            'put the if in the previous group
                                            z = groupTrigOrder - 1
                                            ' The loop walks down from groupindex - 1 until it
                                            ' finds a non-empty group or reaches group 0. Example:
                                            ' groupindex 3, group 2 empty, group 1 with triggers
                                            ' gives z = 1.
                                            While Not (eventTrigGroup.GlobalConditions.CountInGroup(CShort(z)) > 0 Or z = 0)
                                                z = z - 1
                                            End While
                                            If z < 0 Then
                                                z = 0
                                            End If
                                            ptg.TriggerGroupID = CShort(z)
                                            ' The trigger keeps the found group id and is added
                                            ' with Index -1. This path always uses the
                                            ' previous-group move, while the event branch below
                                            ' never checks the group's count first.
                                            eventTrigGroup.GlobalConditions.Add(ptg, Index:=-1)
                                        End If
                                    End If
                                Else
                                    'get the event in question
                                    eventTrigEvent = EventManager.GetEvent(refid)
                                    'this is the first if of the group,
                                    'so we want to move it to the previous group
                                    ptg = If(eventTrigEvent IsNot Nothing, eventTrigEvent.Triggers.GetOne(0, GroupIdx:=groupTrigOrder), Nothing)
                                    If (ptg IsNot Nothing) Then
                                        'get the if out of the group
                                        eventTrigEvent.Triggers.RemoveAt(Index:=0, GroupIdx:=groupTrigOrder)
                                        'put the if in the previous group
                                        z = groupTrigOrder - 1
                                        While Not (eventTrigEvent.Triggers.CountInGroup(CShort(z)) > 0 Or z = 0)
                                            z = z - 1
                                        End While
                                        If z < 0 Then
                                            z = 0
                                        End If
                                        ptg.TriggerGroupID = CShort(z)
                                        eventTrigEvent.Triggers.Add(ptg, Index:=-1)
                                    End If

                                End If
                            End If
                    End Select


                    ' These run for every address value that did not throw, so even an unknown
                    ' address value triggers a save.
                    pageCommands.Add("REFRESH", "TRUE")
                    did_work = True
                Catch ex As Exception

                End Try

            ' Runs the event now by queueing a manual trigger evaluation. This branch is outside
            ' any Try, sends no REFRESH and sets no did_work, so no save follows.
            Case "run_event"
                Dim evt As EventClass = EventManager.GetEvent(refid)
                Dim EvalArgs As clsEventTriggerEval_MANUAL

                If Not evt Is Nothing Then
                    ' The log entry names the event through EventName(evt.evRef) and records that
                    ' the page's Run button started it.
                    WriteMon("Event", "Event " & EventName(evt.evRef) & " triggered by the event page 'Run' button.", "", 0, "HomeSeer", 0, True)
                    EvalArgs = New clsEventTriggerEval_MANUAL
                    EvalArgs.evRef = evt.evRef
                    ' TimeVal is stamped with the server's local time at the moment of the post.
                    EvalArgs.TimeVal = Now
                    ' TriggerEvalEnqueue receives the evaluation arguments together with False, so
                    ' the event is handled through the trigger evaluation queue and not from this
                    ' method.
                    Trigger.TriggerEvalEnqueue(EvalArgs, False)
                End If

            ' Changes a trigger's sub type. This branch has no Try, so a missing group or event
            ' lets a NullReferenceException leave EventPost.
            Case "select_sub_trigger"
                'do one thing for a main if statement
                'do another thing for a sub_if statement (exactly vs has been=dif names)
                Dim newVal As Integer = Convert.ToInt32(parts("value"))
                Dim index As Integer = Convert.ToInt32(parts("index"))
                Dim subIndex As Integer = Convert.ToInt32(parts("groupindex"))
                Dim eventTrig As Boolean = Convert.ToBoolean(parts("grpcond"))

                Dim te As EvTrig_BASE

                If eventTrig Then
                    te = EventManager.GetEvGroup(refid).GlobalConditions.GetOne(index, subIndex)
                Else
                    te = EventManager.GetEvent(refid).Triggers.GetOne(index, subIndex)
                End If

                If Not te Is Nothing Then
                    ' A device value trigger (not a condition) may not be switched to sub type 2.
                    ' The user gets a warning and the sub type stays as it was.
                    If (te.GetType Is GetType(EvTrig_DEVICE_VALUE)) And newVal = 2 And te.Condition = False Then
                        pageCommands.Add("popwarningmessage", "This trigger is no longer supported, use ""has been/for exactly""")
                    Else
                        te.TriggerSubType = newVal
                        ' For plugin triggers the stored DataIn is cleared after the sub type
                        ' changes. Any error from that is ignored.
                        If te.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                            Try
                                CType(te, EvTrig_PLUGIN).mvarTI.DataIn = Nothing
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
                pageCommands.Add("REFRESH", "TRUE")

            ' Adds a new time trigger as a placeholder for the user to change. For a group it is
            ' inserted at index + 1 within the given trigger group, with negative inputs clamped
            ' to 0. For an event it is added with Index -1 and marked EDIT_TRIGGER.
            Case "add_trigger"
                Dim selVal As Integer = Convert.ToInt32(parts("groupindex"))
                Dim index As Integer = Convert.ToInt32(parts("index"))
                Dim trigVal As EvTrig_TIME
                If Convert.ToBoolean(parts("grpcond")) Then
                    Dim eventTrigGroup As EventGroup = EventManager.GetEvGroup(refid)
                    If eventTrigGroup IsNot Nothing Then
                        ' The clamping applies only to the group path. The event path passes
                        ' groupindex straight into TriggerGroupID.
                        If selVal < 0 Then selVal = 0
                        If index < 0 Then index = 0
                        trigVal = New EvTrig_TIME
                        trigVal.TriggerGroupID = CShort(selVal)
                        ' Example: index 2 and groupindex 1 add the new trigger under group 1 with
                        ' Index 3.
                        eventTrigGroup.GlobalConditions.Add(trigVal, Index:=index + 1)
                    End If
                Else
                    Dim evt As EventClass = EventManager.GetEvent(refid)
                    If evt IsNot Nothing Then
                        If evt IsNot Nothing Then
                            trigVal = New EvTrig_TIME
                            trigVal.TriggerGroupID = CShort(selVal)
                            trigVal.Misc_Set(evTrigMISC.EDIT_TRIGGER)
                            evt.Triggers.Add(trigVal, Index:=-1)
                        End If
                    End If
                End If

                pageCommands.Add("REFRESH", "TRUE")

            ' Deletes a trigger. A condition, or any trigger of a group, goes alone. A
            ' non-condition event trigger takes its whole trigger group with it.
            Case "delete_trigger"
                Dim index As Integer = Convert.ToInt32(parts("index"))
                Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                Dim tr As EvTrig_BASE
                If Convert.ToBoolean(parts("grpcond")) Then
                    'trigger in the global conditions
                    tr = Nothing
                    With EventManager.GetEvGroup(refid)
                        Try
                            ' A lookup that throws is treated as no trigger, and nothing is
                            ' removed.
                            tr = .GlobalConditions.GetOne(index, CShort(groupindex))
                        Catch ex As Exception
                            tr = Nothing
                        End Try
                        If (Not tr Is Nothing) Then
                            .GlobalConditions.RemoveAt(index, CShort(groupindex))
                        End If
                    End With
                Else
                    'trigger in the event, not global cond.
                    Dim evt As EventClass = EventManager.GetEvent(refid)
                    If evt IsNot Nothing Then

                        tr = Nothing
                        Try
                            tr = evt.Triggers.GetOne(index, CShort(groupindex))
                        Catch ex As Exception
                            tr = Nothing
                        End Try
                        If (Not tr Is Nothing) Then
                            ' Conditions are removed singly, at their own position.
                            If tr.Condition Then
                                evt.Triggers.RemoveAt(index, CShort(groupindex))
                            Else
                                ' tList counts the group's triggers other than its main one.
                                ' Example: a main trigger plus two more gives tList 2, and the
                                ' loop below calls RemoveAt for positions 2, 1 and 0, removing all
                                ' three, highest first so each removal leaves the lower positions
                                ' where they were.
                                Dim tList As Integer = evt.Triggers.GetAllButMain(CShort(groupindex)).Count
                                If tList > 0 Then
                                    For t = tList To 0 Step -1
                                        evt.Triggers.RemoveAt(t, CShort(groupindex))
                                    Next
                                Else
                                    ' A group with only its main trigger just has that one
                                    ' position removed.
                                    evt.Triggers.RemoveAt(index, CShort(groupindex))
                                End If
                            End If


                        End If
                    End If
                End If
                pageCommands.Add("REFRESH", "TRUE")

            ' Hands the whole raw query string to a plugin trigger identified by the decoded
            ' control. The event's Triggers are tried first and the group's GlobalConditions only
            ' when refid names no event.
            Case "select_plugin_trigger"
                If hs3post AndAlso ctrl.Decoded Then
                    Dim evevt As EventClass = EventManager.GetEvent(refid)
                    Dim trig As EvTrig_PLUGIN
                    If evevt IsNot Nothing Then
                        ' ctrl carries the trigger's position as TriggerORActionID and its group
                        ' as EventTriggerGroupID, both taken from the posted control name.
                        trig = evevt.Triggers.GetOne(ctrl.TriggerORActionID, CShort(ctrl.EventTriggerGroupID))
                        If Not (trig Is Nothing) Then
                            trig.ProcessPostUI(querystring, ctrl.TriggerORActionID)
                        End If
                    Else
                        Dim evgroup As EventGroup = EventManager.GetEvGroup(refid)
                        If evgroup IsNot Nothing Then
                            trig = evgroup.GlobalConditions.GetOne(ctrl.TriggerORActionID, CShort(ctrl.EventTriggerGroupID))
                            ' The group path calls ProcessPostUI without a Nothing check, and this
                            ' branch has no Try, so a missing trigger there lets the exception
                            ' leave EventPost.
                            trig.ProcessPostUI(querystring, ctrl.TriggerORActionID)
                        End If
                    End If
                End If
                pageCommands.Add("REFRESH", "TRUE")


            ' Chooses a trigger type for a slot. A plain number is a built-in TRIGGER_TYPE. Text
            ' ending in "_n" is a plugin trigger, whose number n follows the last underscore and
            ' whose plugin name, and optional instance after a colon, come before it.
            Case "select_trigger"
                Dim select_val As Integer
                Dim selectval As Integer = 1
                Dim plugname As String = ""
                Dim confignowtext As String = ""
                Dim valSel As String = parts("value")

                ' Example: "X_7" gives plugname "X", an empty confignowtext, selectval 7 and
                ' select_val TYPE_PLUGIN. With a colon in the part before the last underscore,
                ' MidString fields 1 and 2 split on ":" supply plugname and confignowtext.
                If valSel.Contains("_") Then
                    Dim lastloc As Integer = valSel.LastIndexOf("_")
                    Dim tmp1 As String = valSel.Substring(0, lastloc)
                    If tmp1.Contains(":") Then
                        plugname = MidString(tmp1, 1, ":").Trim
                        confignowtext = MidString(tmp1, 2, ":").Trim
                    Else
                        plugname = tmp1.Trim
                    End If
                    selectval = Convert.ToInt32(valSel.Substring(lastloc + 1))
                    select_val = Convert.ToInt32(TRIGGER_TYPE.TYPE_PLUGIN)
                Else
                    ' A plain number leaves selectval at 1, so a built-in type picked here is
                    ' always compared with sub type 1 below.
                    select_val = Convert.ToInt32(parts("value"))
                End If

                Dim eventTrig As Boolean = Convert.ToBoolean(parts("grpcond"))
                Dim index As Integer
                ' Missing index or groupindex means slot 0 of group 0, used when the event has no
                ' trigger yet.
                If StringIsNullOrEmpty(parts("index")) Then
                    index = 0
                Else
                    index = Convert.ToInt32(parts("index"))
                End If
                Dim groupTrigOrder As Integer
                If StringIsNullOrEmpty(parts("groupindex")) Then
                    groupTrigOrder = 0
                Else
                    groupTrigOrder = Convert.ToInt32(parts("groupindex"))
                End If

                Dim evgroup As EventGroup
                Dim evevt As EventClass
                Dim pt As EvTrig_BASE
                ' No Nothing check is made on the group or event, so a bad refid throws out of
                ' EventPost here.
                If eventTrig Then
                    evgroup = EventManager.GetEvGroup(refid)
                    pt = evgroup.GlobalConditions.GetOne(index, groupTrigOrder)
                Else
                    evevt = EventManager.GetEvent(refid)
                    pt = evevt.Triggers.GetOne(index, groupTrigOrder)
                End If

                Dim recreate As Boolean = False
                Dim create As Boolean = False

                If Not pt Is Nothing Then
                    If select_val <> TRIGGER_TYPE.TYPE_PLUGIN Then
                        ' A built-in type keeps the existing trigger only when both the type
                        ' matches and its TriggerSubType equals selectval, which is 1 on this
                        ' path. Any other combination rebuilds the trigger.
                        If CInt(pt.TriggerType) = select_val Then
                            If selectval = pt.TriggerSubType Then
                                'no need to change or create
                            Else
                                recreate = True
                            End If
                        Else
                            recreate = True
                        End If
                    Else
                        ' A plugin choice always rebuilds, so reselecting the same plugin trigger
                        ' starts it over unconfigured.
                        recreate = True

                    End If

                Else
                    ' An empty slot gets a new trigger instead of a replacement.
                    create = True
                End If

                If recreate Or create Then

                    'remove the trigger from event, it will be put in the correct spot based on the select
                    If recreate Then
                        ' The old trigger is removed first so that the new one can take its place
                        ' at the same index.
                        If eventTrig Then
                            evgroup.GlobalConditions.RemoveAt(index, CShort(groupTrigOrder))
                        Else
                            evevt.Triggers.RemoveAt(index, CShort(groupTrigOrder))
                        End If
                    End If

                    'create the new trigger (type selected)
                    pt = EventManager.CreateTrigger(CType(select_val, TRIGGER_TYPE))

                    pt.Misc_Set(evTrigMISC.EDIT_TRIGGER) 'make sure the new trigger is in edit mode (special look)
                    pt.Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED) ' make sure the new trigger starts NOT configured on the UI
                    ' The new trigger takes the posted group and sub type -1, which leaves the sub
                    ' type unset until the user chooses one.
                    pt.TriggerGroupID = CShort(groupTrigOrder)
                    pt.TriggerSubType = -1

                    If Not eventTrig Then
                        ' Only event triggers carry the event reference. Group conditions are left
                        ' without one.
                        pt.evRef = evevt.evRef 'make sure the new trigger evref matches the event'
                    End If

                    If select_val = TRIGGER_TYPE.TYPE_PLUGIN Then
                        With CType(pt, EvTrig_PLUGIN)
                            ' The plugin's trigger info gets the group refid or the event's
                            ' reference, the chosen number, and the plugin name and instance
                            ' parsed above.
                            .mvarTI.evRef = If(eventTrig, refid, evevt.evRef)
                            .mvarTI.TANumber = selectval
                            .mvarPIName = plugname
                            .mvarPIInstance = confignowtext

                        End With
                    End If
                    'put new trigger in the event
                    If eventTrig Then
                        ' A replaced trigger goes back at its old index, and a newly created one
                        ' is added at 0.
                        If recreate Then
                            evgroup.GlobalConditions.Add(pt, index)
                        Else
                            evgroup.GlobalConditions.Add(pt, 0)
                        End If
                        ' Everything in a group's GlobalConditions is marked as a condition.
                        pt.Condition = True
                    Else
                        If recreate Then
                            evevt.Triggers.Add(pt, index)
                        Else
                            'add to the beginning
                            evevt.Triggers.Add(pt, 0)
                        End If
                    End If

                End If
                pageCommands.Add("REFRESH", "TRUE")


            ' Clears the DISABLED flag on one action. A missing action makes Misc_Clear throw, the
            ' Catch swallows it, and there is no refresh or save.
            Case "enable_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim act As EvAct_BASE
                    If Convert.ToBoolean(parts("grpact")) Then
                        'act in the global actions
                        act = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Else
                        'act in the event, not global action
                        act = EventManager.GetEvent(refid).Actions.GetOne(index)
                    End If

                    act.Misc_Clear(evActMISC.DISABLED)

                    pageCommands.Add("REFRESH", "TRUE")
                    did_work = True
                Catch ex As Exception

                End Try

            Case "disable_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))

                    Dim act As EvAct_BASE
                    If Convert.ToBoolean(parts("grpact")) Then
                        'act in the global actions
                        act = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Else
                        'act in the event, not global action
                        act = EventManager.GetEvent(refid).Actions.GetOne(index)
                    End If

                    ' The mirror of enable_action: sets DISABLED and then queues REFRESH and the
                    ' save.
                    act.Misc_Set(evActMISC.DISABLED)
                    pageCommands.Add("REFRESH", "TRUE")
                    did_work = True
                Catch ex As Exception

                End Try

            ' Moves an action one place earlier. It is taken out, its Action_Order set to index -
            ' 1, and it is added back, so Add receives it already carrying its new order. Example:
            ' the action at 3 goes back with Action_Order 2.
            Case "move_up"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim act As EvAct_BASE
                    If Convert.ToBoolean(parts("grpact")) Then
                        'act in the global actions
                        act = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                        ' Remove receives the same index that GetOne used, and GetEvGroup is
                        ' called again for each step.
                        EventManager.GetEvGroup(refid).GlobalActions.Remove(index)
                        act.Action_Order = index - 1
                        EventManager.GetEvGroup(refid).GlobalActions.Add(act)
                    Else
                        'act in the event, not global action
                        act = EventManager.GetEvent(refid).Actions.GetOne(index)
                        EventManager.GetEvent(refid).Actions.Remove(index)
                        act.Action_Order = index - 1
                        EventManager.GetEvent(refid).Actions.Add(act)
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                    did_work = True
                Catch ex As Exception

                End Try


            ' Moves an action one place later by the same remove, reorder and add steps. Example:
            ' the action at 3 goes back with Action_Order 4.
            Case "move_down"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim act As EvAct_BASE
                    If Convert.ToBoolean(parts("grpact")) Then
                        'act in the global actions
                        act = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                        EventManager.GetEvGroup(refid).GlobalActions.Remove(index)
                        act.Action_Order = index + 1
                        EventManager.GetEvGroup(refid).GlobalActions.Add(act)
                    Else
                        'act in the event, not global action
                        act = EventManager.GetEvent(refid).Actions.GetOne(index)
                        EventManager.GetEvent(refid).Actions.Remove(index)
                        act.Action_Order = index + 1
                        EventManager.GetEvent(refid).Actions.Add(act)
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                    did_work = True
                Catch ex As Exception

                End Try


            ' Inserts a new device action after the one at index and opens it for editing.
            ' RenumberActions(-1) then runs over the whole list after the add.
            Case "add_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim isgrpact As Boolean = Convert.ToBoolean(parts("grpact"))
                    Dim newact As EvAct_BASE = New EvACT_DEVICE

                    ' Example: pressing add below the action at index 2 gives the new action
                    ' Action_Order 3.
                    newact.Action_Order = index + 1
                    newact.Misc_Set(evActMISC.EDIT_ACTION) 'make sure the new action is in edit mode (special look)
                    Dim eventgroup As EventGroup
                    Dim eventevt As EventClass
                    If isgrpact Then
                        EventManager.GetEvGroup(refid).GlobalActions.Add(newact)
                        eventgroup = EventManager.GetEvGroup(refid)
                        If eventgroup IsNot Nothing Then
                            ' The Add call above has no Nothing check, so a missing group throws
                            ' before this guard is reached, and the Catch ends the request.
                            eventgroup.GlobalActions.RenumberActions(-1)
                        End If
                    Else
                        EventManager.GetEvent(refid).Actions.Add(newact)
                        eventevt = EventManager.GetEvent(refid)
                        If eventevt IsNot Nothing Then
                            eventevt.Actions.RenumberActions(-1)
                        End If
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                    did_work = True
                Catch ex As Exception

                End Try

            ' Deletes one action and then renumbers the rest, so the remaining Action_Order values
            ' stay in step after the gap.
            Case "delete_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim isgrpact As Boolean = Convert.ToBoolean(parts("grpact"))
                    Dim remact As EvAct_BASE = Nothing
                    If isgrpact Then
                        remact = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Else
                        remact = EventManager.GetEvent(refid).Actions.GetOne(index)
                    End If
                    If remact IsNot Nothing Then
                        Dim eventgroup As EventGroup
                        Dim evt As EventClass
                        If isgrpact Then
                            ' Removal happens only after GetOne found something at that index, so
                            ' a stale index changes nothing but still refreshes and saves.
                            EventManager.GetEvGroup(refid).GlobalActions.Remove(index)
                            eventgroup = EventManager.GetEvGroup(refid)
                            If (eventgroup IsNot Nothing) Then
                                eventgroup.GlobalActions.RenumberActions(-1)
                            End If

                        Else
                            EventManager.GetEvent(refid).Actions.Remove(index)
                            evt = EventManager.GetEvent(refid)
                            If (evt IsNot Nothing) Then
                                evt.Actions.RenumberActions(-1)
                            End If
                        End If
                    End If

                    pageCommands.Add("REFRESH", "TRUE")
                    did_work = True
                Catch ex As Exception

                End Try

            ' Chooses or confirms an action type for a slot. The value is parsed like
            ' select_trigger. When the slot is empty a new action is created, when the type or
            ' plugin choice differs the action is rebuilt, and otherwise the form post is passed
            ' to the action itself.
            Case "select_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim isgrpact As Boolean = Convert.ToBoolean(parts("grpact"))

                    Dim plugname As String = ""
                    Dim confignowtext As String = ""
                    Dim valSel As String = parts("value")
                    Dim selectval As Integer
                    Dim select_val As Integer

                    ' Example: "X_7" gives plugname "X", selectval 7 and select_val ACTION_PLUGIN.
                    ' A plain value such as "4" is taken as the action type itself.
                    If valSel.Contains("_") Then
                        Dim lastloc As Integer = valSel.LastIndexOf("_")
                        Dim tmp1 As String = valSel.Substring(0, lastloc)
                        If tmp1.Contains(":") Then
                            plugname = MidString(tmp1, 1, ":").Trim
                            confignowtext = MidString(tmp1, 2, ":").Trim
                        Else
                            plugname = tmp1.Trim
                        End If
                        selectval = Convert.ToInt32(valSel.Substring(lastloc + 1))
                        select_val = Convert.ToInt32(ACTION_TYPE.ACTION_PLUGIN)
                    Else
                        select_val = Convert.ToInt32(valSel)
                    End If

                    Dim act As EvAct_BASE
                    ' A negative selection does nothing at all here: no lookup, no refresh and no
                    ' save.
                    If select_val >= 0 Then
                        If isgrpact Then
                            act = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                        Else
                            act = EventManager.GetEvent(refid).Actions.GetOne(index)
                        End If

                        Dim atype As ACTION_TYPE = CType(select_val, ACTION_TYPE)
                        'if the selection changes, need to create the new action

                        Dim recreate As Boolean = False
                        ' CreateAction may return Nothing, and then the slot stays empty.
                        If act Is Nothing Then
                            act = EventManager.CreateAction(atype)
                            If Not act Is Nothing Then
                                '  main events are Zero, sub events ignore there action order
                                act.Action_Order = 0
                                ' A global-actions type is marked configured and not new right
                                ' away. Every other type starts new and unconfigured, so the page
                                ' shows it for setup.
                                If atype <> ACTION_TYPE.ACTION_GLOBAL_ACTIONS Then
                                    act.Misc_Set(evActMISC.NEW_ACTION)
                                    act.Misc_Clear(evActMISC.ACTION_CONFIGURED)
                                Else
                                    act.Misc_Clear(evActMISC.NEW_ACTION)
                                    act.Misc_Set(evActMISC.ACTION_CONFIGURED)
                                End If

                                act.Misc_Set(evActMISC.EDIT_ACTION)
                                If act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                                    With CType(act, EvACT_PLUGIN)
                                        .mvarAI.TANumber = selectval
                                        .mvarPlugName = plugname
                                        .mvarInstance = confignowtext
                                        .mvarAI.evRef = refid
                                    End With
                                End If
                                If isgrpact Then
                                    EventManager.GetEvGroup(refid).GlobalActions.Add(act)
                                Else
                                    EventManager.GetEvent(refid).Actions.Add(act)
                                End If
                            End If
                        Else
                            'we have an act from the event or group, do we need to change it ?
                            If CInt(act.Action_Type) <> select_val Then
                                recreate = True
                            End If
                            ' A plugin action is also rebuilt when the number, plugin name or
                            ' instance differ from the selection. The instance is compared through
                            ' pi_Instance.
                            If act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                                Dim xpi As EvACT_PLUGIN = CType(act, EvACT_PLUGIN)
                                If xpi.mvarAI.TANumber <> selectval Then
                                    recreate = True
                                End If
                                If xpi.mvarPlugName <> plugname Then
                                    recreate = True
                                End If
                                If xpi.pi_Instance <> confignowtext Then
                                    recreate = True
                                End If
                            End If

                            If recreate Then
                                ' The old Action_Order is carried over so that the rebuilt action
                                ' keeps its place in the list.
                                Dim actionorderContinuity As Integer = act.Action_Order
                                If isgrpact Then
                                    EventManager.GetEvGroup(refid).GlobalActions.Remove(index)
                                Else
                                    EventManager.GetEvent(refid).Actions.Remove(index)
                                End If
                                act = EventManager.CreateAction(atype)
                                If Not act Is Nothing Then
                                    act.Action_Order = actionorderContinuity
                                    If atype <> ACTION_TYPE.ACTION_GLOBAL_ACTIONS Then
                                        act.Misc_Set(evActMISC.NEW_ACTION)
                                        act.Misc_Clear(evActMISC.ACTION_CONFIGURED)
                                    Else
                                        act.Misc_Clear(evActMISC.NEW_ACTION)
                                        act.Misc_Set(evActMISC.ACTION_CONFIGURED)
                                    End If
                                    'set the additional info if plugin
                                    If act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                                        With CType(act, EvACT_PLUGIN)
                                            .mvarAI.TANumber = selectval
                                            .mvarPlugName = plugname
                                            .mvarInstance = confignowtext
                                            .mvarAI.evRef = refid
                                        End With
                                    End If
                                    act.Misc_Set(evActMISC.EDIT_ACTION)
                                    If isgrpact Then
                                        EventManager.GetEvGroup(refid).GlobalActions.Add(act)
                                    Else
                                        EventManager.GetEvent(refid).Actions.Add(act)
                                    End If
                                End If

                            Else
                                ' When the type is unchanged this post is the action's own form.
                                ' NEW_ACTION is cleared and ProcessPostUI receives the raw query
                                ' string and the type number.
                                act.Misc_Clear(evActMISC.NEW_ACTION)
                                Dim tmpMsg As String = ""
                                ' Whatever message ProcessPostUI returns is kept on the action as
                                ' UIMessage, with Nothing stored as an empty string.
                                tmpMsg = act.ProcessPostUI(querystring, select_val)
                                If StringIsNullOrEmpty(tmpMsg) Then
                                    tmpMsg = ""
                                End If
                                act.UIMessage = tmpMsg

                            End If

                        End If

                        ' REFRESH and the save follow every path with a non-negative selection,
                        ' including when CreateAction returned Nothing.
                        pageCommands.Add("REFRESH", "TRUE")
                        did_work = True
                    End If ' If selval < 0 then we will return to a blank screen, should only see this when there is a class control present.
                Catch ex As Exception

                End Try

            ' Hands the whole raw query string to a plugin action found by the decoded control's
            ' TriggerORActionID. The event is tried first and the group only when refid names no
            ' event.
            Case "select_plugin_action"
                'need to determine whether event or group of events; is on a Plug-in trigger or Trigger?
                If hs3post AndAlso ctrl.Decoded Then
                    ' The local named evgroup holds an event, while eventgroup below holds the
                    ' group.
                    Dim evgroup As EventClass = EventManager.GetEvent(refid)
                    If evgroup Is Nothing Then
                        Dim eventgroup As EventGroup = EventManager.GetEvGroup(refid)
                        If eventgroup IsNot Nothing Then
                            Dim act As EvACT_PLUGIN = eventgroup.GlobalActions.GetOne(ctrl.TriggerORActionID)
                            If Not (act Is Nothing) Then
                                act.ProcessPostUI(querystring, ctrl.TriggerORActionID)
                            End If
                        End If
                    Else
                        Dim act As EvACT_PLUGIN = evgroup.Actions.GetOne(ctrl.TriggerORActionID)
                        If Not (act Is Nothing) Then
                            act.ProcessPostUI(querystring, ctrl.TriggerORActionID)
                        End If
                    End If
                End If

                ' did_work and REFRESH are set even when no hs3post control was decoded, so a save
                ' follows every such post.
                did_work = True
                pageCommands.Add("REFRESH", "TRUE")



            ' Works as a toggle on the edit state of one trigger. A trigger not in edit mode is
            ' put into it. A trigger already in edit mode takes the posted fields for its type and
            ' leaves edit mode only when it then reports TriggerConfigured.
            Case "edit_if"
                Dim te As EvTrig_BASE
                Dim et As EvTrig_TIME
                Dim sv As String
                Dim pmin As Integer
                Dim phr As Integer
                Dim pval2 As TimeSpan
                Dim td As EvTrig_DATE_DAY
                Dim daywc As Dictionary(Of Integer, DateWildcards)
                Dim HasCheckedAnyDayMonth As Boolean
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim indexgrp As Integer = Convert.ToInt32(parts("groupindex"))
                    If Convert.ToBoolean(parts("grpcond")) Then
                        te = EventManager.GetEvGroup(refid).GlobalConditions.GetOne(index, CType(indexgrp, Short))
                    Else
                        te = EventManager.GetEvent(refid).Triggers.GetOne(index, indexgrp)
                    End If

                    If te IsNot Nothing Then
                        If te.Misc(evTrigMISC.EDIT_TRIGGER) Then

                            If te.TriggerType = TRIGGER_TYPE.TYPE_TIME Then 'we have a time trigger'

                                et = CType(te, EvTrig_TIME)

                                ' The sub type picks which time fields the form posts. An empty
                                ' time keeps the old value.
                                Select Case te.TriggerSubType
                                    Case 1, 2, 3, 12, 13, 14, 15
                                        'print on/after/before
                                        sv = parts("time")
                                        If Not StringIsNullOrEmpty(sv) Then
                                            ' Convert.ToDateTime parses with the current culture,
                                            ' and only the time of day is meant here.
                                            et.ev_time = Convert.ToDateTime(sv)
                                        End If
                                    Case 5, 6, 8, 9
                                        ' here relative offsets 
                                        pmin = Convert.ToInt32(parts("hours"))
                                        phr = Convert.ToInt32(parts("minutes"))
                                        ' pmin holds the posted hours and phr the posted minutes,
                                        ' so the offset is built as hours, minutes, zero seconds.
                                        ' Example: hours "1" and minutes "30" give 01:30:00.
                                        pval2 = New TimeSpan(pmin, phr, 0)

                                        et.ev_offset = pval2
                                End Select

                            ElseIf te.TriggerType = TRIGGER_TYPE.TYPE_DATE_DAY Then 'we have a day and date trigger'
                                td = CType(te, EvTrig_DATE_DAY)
                                ' For these sub types each date in the list can have parts
                                ' replaced by wildcards. Checkbox keys of the form HSDateAny…_n
                                ' name the date at position n of td.mvarDates.
                                If (te.TriggerSubType = 3) Or (te.TriggerSubType = 2) Or (te.TriggerSubType = 1) Then
                                    'specific date, create dictionary of date text int, key
                                    'the integer portion of the postback value will be the key for the dictionary
                                    'use the key to store 1 if wildcard through month or wildcard through years for the wilcard text
                                    'after we e are done, create a string to help us break apart the date when we check the trigger

                                    daywc = New Dictionary(Of Integer, DateWildcards)
                                    'add an entry in the dictionary for each wildcarded product
                                    For x As Integer = 0 To parts.Count - 1
                                        Dim key As String = parts.GetKey(x)
                                        Dim value As String = parts(key).Trim
                                        If Not StringIsNullOrEmpty(key) Then
                                            If key.StartsWith("HSDateAny") Then
                                                Dim keyparams() As String
                                                Dim keyidx As Integer
                                                keyparams = key.Split("_"c)
                                                ' The number after the first underscore is the
                                                ' date's position. A key whose second part is not a
                                                ' number throws here, before the inner Try, so the
                                                ' outer Catch ends the whole edit_if without saving.
                                                keyidx = Convert.ToInt32(keyparams(1))

                                                Try
                                                    Select Case keyparams(0)
                                                        Case "HSDateAnyMonth"
                                                            If daywc.ContainsKey(keyidx) = False Then
                                                                daywc.Add(keyidx, New DateWildcards)
                                                            End If
                                                            daywc(keyidx).AnyMonth = True
                                                        Case "HSDateAnyDay"
                                                            If daywc.ContainsKey(keyidx) = False Then
                                                                daywc.Add(keyidx, New DateWildcards)
                                                            End If
                                                            daywc(keyidx).AnyDay = True
                                                        Case "HSDateAnyYear"
                                                            If daywc.ContainsKey(keyidx) = False Then
                                                                daywc.Add(keyidx, New DateWildcards)
                                                            End If
                                                            daywc(keyidx).AnyYear = True
                                                        ' HSDateAnyWildcard only makes sure an entry exists
                                                        ' with no wildcard flags set. That date is still
                                                        ' passed through DateStringReplaceWithWildcards
                                                        ' below.
                                                        Case "HSDateAnyWildcard"
                                                            If daywc.ContainsKey(keyidx) = False Then
                                                                daywc.Add(keyidx, New DateWildcards)
                                                            End If
                                                    End Select

                                                Catch ex As Exception
                                                    Console.WriteLine("error with HSDateAny...: " & ex.Message)
                                                End Try
                                            End If
                                        End If
                                    Next
                                    HasCheckedAnyDayMonth = False
                                    For Each mydate As KeyValuePair(Of Integer, DateWildcards) In daywc

                                        Try
                                            ' Example: HSDateAnyDay_0 and HSDateAnyYear_0 give
                                            ' entry 0 AnyDay and AnyYear, so date 0 is rewritten
                                            ' with those parts wildcarded. All three flags
                                            ' together leave the date unchanged and raise the
                                            ' warning below.
                                            If mydate.Value.AnyDay = True AndAlso mydate.Value.AnyMonth = True AndAlso mydate.Value.AnyYear = True Then
                                                HasCheckedAnyDayMonth = True
                                            Else
                                                Dim datetext As String = td.mvarDates(mydate.Key)
                                                ' The stored date text at that key is rewritten in
                                                ' place. A key with no date there throws, is logged
                                                ' to the console, and the other dates are still
                                                ' processed.
                                                td.mvarDates(mydate.Key) = DateStringReplaceWithWildcards(datetext, mydate.Value)
                                                'we have a complete date saved into the trigger
                                            End If
                                        Catch ex As Exception
                                            Console.WriteLine("error with dates wildcard: " & ex.Message)
                                        End Try

                                    Next
                                    If HasCheckedAnyDayMonth Then pageCommands.Add("popwarningmessage", "Cannot wildcard month, day, and year")

                                ElseIf te.TriggerSubType = 5 Then

                                    Dim DayType As String = parts("DayType")
                                    Dim SingleHSDay As String = parts("SingleHSDay")
                                    Dim MonthName As String = parts("MonthName")
                                    Dim differentiator As String = "12_G" & indexgrp.ToString & "_T" & index.ToString & "="
                                    ' These fields are renamed into the per-trigger names the
                                    ' trigger's form uses. Example: groupindex 0 and index 1 give
                                    ' DayType_12_G0_T1=value, joined with the other two pairs by
                                    ' "&".
                                    Dim postText = "DayType_" & differentiator & DayType & "&" & "SingleHSDay_" & differentiator & SingleHSDay & "&" & "MonthName_" & differentiator & MonthName
                                    td.ProcessPostUI(postText, index)

                                ElseIf te.TriggerSubType = 10 Then

                                    Dim NumberLeftType As String = parts("NumberLeftType")
                                    Dim DateCompareType2 As String = parts("DateCompareType2")
                                    Dim AmountLeft As String = parts("AmountLeft")
                                    Dim differentiator As String = "12_G" & indexgrp.ToString & "_T" & index.ToString & "="
                                    Dim postText = "NumberLeftType_" & differentiator & NumberLeftType & "&" & "DateCompareType2_" & differentiator & DateCompareType2 & "&" & "AmountLeft_" & differentiator & AmountLeft
                                    td.ProcessPostUI(postText, index)

                                ElseIf te.TriggerSubType = 11 Then

                                    Dim NumberOfType As String = parts("NumberOfType")
                                    Dim DateCompareType2 As String = parts("DateCompareType2")
                                    Dim AmountOf As String = parts("AmountOf")
                                    Dim differentiator As String = "12_G" & indexgrp.ToString & "_T" & index.ToString & "="
                                    Dim postText = "NumberOfType_" & differentiator & NumberOfType & "&" & "DateCompareType2_" & differentiator & DateCompareType2 & "&" & "AmountOf_" & differentiator & AmountOf
                                    td.ProcessPostUI(postText, index)

                                ElseIf te.TriggerSubType = 12 Then

                                    Dim DaysBetweenType As String = parts("DaysBetweenType")
                                    Dim DateCompareType2 As String = parts("DateCompareType2")
                                    Dim DatePairStart As String = parts("DatePairStart")
                                    Dim DatePairEnd As String = parts("DatePairEnd")
                                    Dim AmountBetween As String = parts("AmountBetween")
                                    Dim differentiator As String = "12_G" & indexgrp.ToString & "_T" & index.ToString & "="
                                    Dim postText = "DaysBetweenType_" & differentiator & DaysBetweenType & "&" & "DateCompareType2_" & differentiator & DateCompareType2 & "&" & "AmountBetween_" & differentiator & AmountBetween & "&" & "DatePairStart_" & differentiator & DatePairStart & "&" & "DatePairEnd_" & differentiator & DatePairEnd
                                    td.ProcessPostUI(postText, index)

                                End If

                            ElseIf te.TriggerType = TRIGGER_TYPE.TYPE_VALUE_CHANGE Then

                                Dim tv As EvTrig_DEVICE_VALUE = CType(te, EvTrig_DEVICE_VALUE)

                                Dim vstart As String = parts("value_start")
                                Dim vend As String = parts("value_end")

                                If Not StringIsNullOrEmpty(vstart) Then
                                    tv.ValStart = Convert.ToDouble(vstart)
                                End If

                                If Not StringIsNullOrEmpty(vend) Then
                                    tv.ValEnd_Spec = Convert.ToDouble(vend)
                                End If

                                ' The duration is rebuilt only when days is posted. The other
                                ' three parts convert to 0 when missing. Example: 0 days, 2 hours,
                                ' 0 minutes, 30 seconds gives 02:00:30.
                                If Not StringIsNullOrEmpty(parts("days")) Then
                                    Dim pval As TimeSpan
                                    Dim pdays As Integer
                                    Dim phrs As Integer
                                    Dim pmins As Integer
                                    Dim psecs As Integer

                                    pdays = Convert.ToInt32(parts("days"))
                                    phrs = Convert.ToInt32(parts("hours"))
                                    pmins = Convert.ToInt32(parts("minutes"))
                                    psecs = Convert.ToInt32(parts("seconds"))

                                    pval = New TimeSpan(pdays, phrs, pmins, psecs)
                                    tv.SetDeviceTimeSpan(pval)

                                End If

                            ElseIf te.TriggerType = TRIGGER_TYPE.TYPE_RECURRING Then

                                Dim tr As EvTrig_RECURRING = CType(te, EvTrig_RECURRING)
                                ' All three fields must be present. Example: hours "0", minutes
                                ' "15", seconds "0" set a 15 minute interval.
                                If Not StringIsNullOrEmpty(parts("hours")) And Not StringIsNullOrEmpty(parts("minutes")) And Not StringIsNullOrEmpty(parts("seconds")) Then

                                    Dim recur As TimeSpan
                                    Dim rhours As Integer
                                    Dim rmin As Integer
                                    Dim rsecs As Integer

                                    rhours = Convert.ToInt32(parts("hours"))
                                    rmin = Convert.ToInt32(parts("minutes"))
                                    rsecs = Convert.ToInt32(parts("seconds"))
                                    recur = New TimeSpan(rhours, rmin, rsecs)
                                    tr.RecurringInterval = recur
                                End If
                            ElseIf te.TriggerType = TRIGGER_TYPE.TYPE_COUNTER Then
                                ' The trigger value and counter name are each updated only when
                                ' posted, so a partial form keeps the other setting.
                                Dim counter As EvTrig_COUNTER = CType(te, EvTrig_COUNTER)
                                If Not StringIsNullOrEmpty(parts("counter_value")) Then

                                    Dim counter_value As Double
                                    counter_value = Convert.ToDouble(parts("counter_value"))
                                    counter.Value_Trigger = counter_value

                                End If
                                If Not StringIsNullOrEmpty(parts("counter_name")) Then

                                    Dim counter_name As String
                                    counter_name = parts("counter_name")
                                    counter.mvarCounterName = counter_name

                                End If

                            ElseIf te.TriggerType = TRIGGER_TYPE.TYPE_TIMER Then
                                ' The timespan is rebuilt only when days is posted, and the name
                                ' only when timer_name is posted.
                                Dim timer As EvTrig_TIMER = CType(te, EvTrig_TIMER)
                                If Not StringIsNullOrEmpty(parts("days")) Then

                                    Dim timer_value As TimeSpan
                                    Dim timer_days As Integer
                                    Dim timer_hrs As Integer
                                    Dim timer_min As Integer
                                    Dim timer_secs As Integer

                                    timer_days = Convert.ToInt32(parts("days"))
                                    timer_hrs = Convert.ToInt32(parts("hours"))
                                    timer_min = Convert.ToInt32(parts("minutes"))
                                    timer_secs = Convert.ToInt32(parts("seconds"))
                                    timer_value = New TimeSpan(timer_days, timer_hrs, timer_min, timer_secs)
                                    timer.SetTimerTimespan(timer_value)

                                End If
                                If Not StringIsNullOrEmpty(parts("timer_name")) Then

                                    Dim timer_name As String
                                    timer_name = parts("timer_name")
                                    timer.SetTimerName(timer_name)

                                End If

                            ElseIf te.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC Then

                                Dim vtrig As EvTrig_VOICE_REC = CType(te, EvTrig_VOICE_REC)


                                ' check_vr_confirm is a checkbox: present means confirm and absent
                                ' means no confirm.
                                Dim g As String = parts("check_vr_confirm")
                                If StringIsNullOrEmpty(g) Then
                                    vtrig.SetVRConfirm(False)
                                Else
                                    vtrig.SetVRConfirm(True)
                                End If
                                If Not StringIsNullOrEmpty(parts("phrase")) Then
                                    vtrig.VoiceCommand = parts("phrase")
                                End If
                                ' For sub type 4 the client list is rebuilt from the checkboxes.
                                ' It is cleared first, then every posted key of the form
                                ' host:instance that matches a known speaker client is added back.
                                If vtrig.TriggerSubType = 4 Then
                                    'clear out old list
                                    vtrig.ClearClientList()
                                    'now check if any items on the UI where checked and then add back in
                                    Dim clientList = GetSpeakerClientList()
                                    For x As Integer = 0 To parts.Count - 1
                                        Dim key As String = parts.GetKey(x)
                                        Dim value As String
                                        Try
                                            value = parts(key).Trim
                                        Catch ex As Exception
                                            value = ""

                                        End Try
                                        If Not StringIsNullOrEmpty(key) Then
                                            If key.Contains(":") Then
                                                For Each client In clientList
                                                    ' Keys are compared with Host & ":" & Instance
                                                    ' exactly, so case and spacing must match the client
                                                    ' list.
                                                    If (client.Host & ":" & client.Instance) = key Then
                                                        vtrig.AddClient(client)
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Next
                                End If

                            ElseIf te.TriggerType = TRIGGER_TYPE.TYPE_POP_MAIL Then


                                ' Text fields are updated only when posted and not empty.
                                Dim em As EvTrig_EMAIL = DirectCast(te, EvTrig_EMAIL)
                                Dim em1 As String = parts("email_from")
                                Dim em2 As String = parts("email_subject")
                                Dim em3 As String = parts("email_body")

                                If Not StringIsNullOrEmpty(em1) Then
                                    em.EmailFrom = em1
                                End If

                                If Not StringIsNullOrEmpty(em2) Then

                                    em.EmailSubject = em2
                                End If
                                If Not StringIsNullOrEmpty(em3) Then

                                    em.EmailBody = em3
                                End If
                                ' All six match flags are reset first, because an unchecked
                                ' checkbox is not posted and would otherwise leave the flag set.
                                ' Each one present in the post is then set again.
                                em.EmailFrom_Anybody = False
                                em.EmailFrom_RegEx = False
                                em.EmailSubject_CaseSensitive = False
                                em.EmailSubject_RegEx = False
                                em.EmailBody_CaseSensitive = False
                                em.EmailBody_RegEx = False
                                If Not StringIsNullOrEmpty(parts("from_check_anybody")) Then

                                    em.EmailFrom_Anybody = True
                                End If
                                If Not StringIsNullOrEmpty(parts("from_check_regex")) Then

                                    em.EmailFrom_RegEx = True
                                End If
                                If Not StringIsNullOrEmpty(parts("subject_check_case_sensitive")) Then
                                    em.EmailSubject_CaseSensitive = True
                                End If
                                If Not StringIsNullOrEmpty(parts("subject_check_regex")) Then
                                    em.EmailSubject_RegEx = True
                                End If
                                If Not StringIsNullOrEmpty(parts("body_check_case_sensitive")) Then
                                    em.EmailBody_CaseSensitive = True
                                End If
                                If Not StringIsNullOrEmpty(parts("body_check_regex")) Then
                                    em.EmailBody_RegEx = True
                                End If
                            End If

                            ' Edit mode ends only when the trigger reports itself configured after
                            ' the changes. Otherwise it stays open for more input.
                            If te.TriggerConfigured Then
                                te.Misc_Clear(evTrigMISC.EDIT_TRIGGER)
                            End If
                        Else
                            ' The first click on a trigger not in edit mode only opens it.
                            ' did_work below saves that state.
                            te.Misc_Set(evTrigMISC.EDIT_TRIGGER)
                        End If

                        did_work = True
                    End If

                Catch ex As Exception

                End Try

                pageCommands.Add("REFRESH", "TRUE")

            ' Works as the same toggle as edit_if, but for one action. A closed action is opened
            ' for editing, an open one takes the fields for its ACTION_TYPE and closes only when
            ' ActionConfigured holds afterwards.
            Case "edit_then"
                Try
                    Dim aIndex As Integer = Convert.ToInt32(parts("index"))
                    Dim eventAct As Boolean = Convert.ToBoolean(parts("grpact"))
                    Dim act As EvAct_BASE
                    If eventAct Then
                        act = EventManager.GetEvGroup(refid).GlobalActions.GetOne(aIndex)
                    Else
                        act = EventManager.GetEvent(refid).Actions.GetOne(aIndex)
                    End If

                    If Not (act Is Nothing) Then


                        If act.MiscCheck(evActMISC.EDIT_ACTION) Then 'do we have the action in edit mode ?

                            Select Case act.Action_Type
                                Case ACTION_TYPE.ACTION_WAIT
                                    Dim psecs As Integer
                                    Dim pmin As Integer
                                    Dim phr As Integer
                                    Dim pval2 As TimeSpan
                                    'this is a delay
                                    phr = Convert.ToInt32(parts("hours"))
                                    pmin = Convert.ToInt32(parts("minutes"))
                                    psecs = Convert.ToInt32(parts("seconds"))
                                    ' Example: hours "0", minutes "5", seconds "30" give a wait of
                                    ' 00:05:30. Missing parts read as 0.
                                    pval2 = New TimeSpan(phr, pmin, psecs)
                                    CType(act, EvACT_WAIT).WaitPeriod = pval2

                                Case ACTION_TYPE.ACTION_SPEAK

                                    Dim pstr As String = parts("phrase")
                                    If pstr Is Nothing OrElse pstr = "" Then
                                        pageCommands.Add("popwarningmessage", "A phrase must be entered.")
                                        ' Exit Sub skips the closing save and the REFRESH, so the
                                        ' action stays in edit mode with its previous settings.
                                        Exit Sub
                                    End If
                                    Dim pman As String = parts("manual_client_name")

                                    With CType(act, EvACT_SPEAK)
                                        .speak_string = pstr
                                        .audio_wait = False
                                        If Not StringIsNullOrEmpty(parts("check_speak_wait")) Then
                                            .audio_wait = True
                                        End If
                                        ' The destination list is reset and then rebuilt from the
                                        ' post. Only keys of the form host:instance whose value is
                                        ' "on" are added, with both halves trimmed.
                                        .SCListReset()

                                        GetSpeakerClientList()

                                        For x As Integer = 0 To parts.Count - 1
                                            Dim key As String = parts.GetKey(x)
                                            Dim value As String
                                            Try
                                                value = parts(key).Trim
                                            Catch ex As Exception
                                                Continue For
                                            End Try

                                            If Not StringIsNullOrEmpty(key) Then
                                                If key.Contains(":") And value.ToLower = "on" Then
                                                    Dim mo = New clsSpeakerClientInfo
                                                    mo.Host = key.Substring(0, key.IndexOf(":")).Trim
                                                    mo.Instance = key.Substring(key.IndexOf(":") + 1).Trim
                                                    .AddDestination(mo)
                                                End If
                                            End If
                                        Next

                                        ' A manual client name is split at its first colon into
                                        ' host and instance. A name without a colon only raises a
                                        ' warning, and the checked clients are still kept.
                                        If Not pman Is Nothing AndAlso pman <> "" Then
                                            If Not pman.Contains(":") Then
                                                pageCommands.Add("popwarningmessage", "Speaker Client name must be in the format HOST:INSTANCE.")
                                            Else
                                                Dim mo = New clsSpeakerClientInfo
                                                mo.Host = pman.Substring(0, pman.IndexOf(":"))
                                                mo.Instance = pman.Substring(pman.IndexOf(":") + 1)
                                                .AddDestination(mo)
                                            End If
                                        End If
                                    End With

                                Case ACTION_TYPE.ACTION_DEVICE

                                    Dim pd As Integer
                                    Dim phrs As Integer
                                    Dim pmin As Integer
                                    Dim psec As Integer

                                    pd = Convert.ToInt32(parts("days"))
                                    phrs = Convert.ToInt32(parts("hours"))
                                    pmin = Convert.ToInt32(parts("minutes"))
                                    psec = Convert.ToInt32(parts("seconds"))

                                    ' The delay parts are read without checks, and missing ones
                                    ' become 0.
                                    CType(act, EvACT_DEVICE).delay = New TimeSpan(pd, phrs, pmin, psec)


                                    For x As Integer = 0 To parts.Count - 1
                                        Dim key As String = parts.GetKey(x)
                                        Dim value As String

                                        Try
                                            value = parts(key).Trim
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        If Not StringIsNullOrEmpty(key) Then
                                            Try
                                                ' Color keys are "select_color_" followed by a
                                                ' device entry number. Substring(13) skips that
                                                ' 13-character prefix. Example: "select_color_2"
                                                ' with value "#FF8000" passes "FF8000" to HexToDec
                                                ' and labels entry 2 "Custom Color".
                                                If key.Contains("select_color") Then

                                                    Dim keyvalue As Integer = Convert.ToInt32(key.Substring(13))
                                                    Dim tda As EvACT_DEVICE.clsDevAction = CType(CType(act, EvACT_DEVICE).devices.Item(keyvalue), EvACT_DEVICE.clsDevAction)
                                                    If Not tda Is Nothing Then
                                                        tda.ControlLabel = "Custom Color"
                                                        tda.ControlValue = HexToDec(value.Substring(1))
                                                    End If

                                                End If
                                            Catch ex As Exception

                                            End Try

                                            Try
                                                ' Status keys are "device_status_" followed by an
                                                ' entry number. Substring(14) skips that prefix, and
                                                ' the posted text is stored as dvString. Errors for
                                                ' a single key are swallowed so that the remaining
                                                ' keys are still read.
                                                If key.Contains("device_status") Then

                                                    Dim keyvalue As Integer = Convert.ToInt32(key.Substring(14))
                                                    Dim tda As EvACT_DEVICE.clsDevAction = CType(CType(act, EvACT_DEVICE).devices.Item(keyvalue), EvACT_DEVICE.clsDevAction)
                                                    If Not tda Is Nothing Then
                                                        tda.dvString = value

                                                    End If

                                                End If
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    Next

                                Case ACTION_TYPE.ACTION_TIMER
                                    Dim pact As EvACT_TIMER = CType(act, EvACT_TIMER)
                                    Dim pd As Integer
                                    Dim phrs As Integer
                                    Dim pmin As Integer
                                    Dim psec As Integer

                                    pd = Convert.ToInt32(parts("days"))
                                    phrs = Convert.ToInt32(parts("hours"))
                                    pmin = Convert.ToInt32(parts("minutes"))
                                    psec = Convert.ToInt32(parts("seconds"))

                                    Dim padata As String = parts("timer_action")
                                    Dim pname As String = parts("timer_name")

                                    If pact IsNot Nothing Then
                                        If Not StringIsNullOrEmpty(pname) Then pact.TimerName = pname

                                        If Not StringIsNullOrEmpty(padata) Then pact.TimerAction = CInt(padata)
                                        ' Exit Select here leaves only the inner action-type
                                        ' Select, so the configured check below still runs.
                                        ' Without days the reset value is not touched.
                                        If StringIsNullOrEmpty(parts("days")) Then Exit Select
                                        ' The reset timespan is stored only when the posted timer
                                        ' action is exactly "1".
                                        If padata = "1" Then
                                            pact.TimerActionResetTo = New TimeSpan(pd, phrs, pmin, psec)
                                        End If

                                    End If

                                Case ACTION_TYPE.ACTION_COUNTER
                                    Dim cact As EvACT_COUNTER = CType(act, EvACT_COUNTER)
                                    Dim catype As String = parts("counter_action")
                                    Dim cname As String = parts("counter_name")
                                    ' A missing counter_value converts to 0, and that 0 is stored
                                    ' as CounterActionValue.
                                    Dim cval As Double = Convert.ToDouble(parts("counter_value"))

                                    If cact IsNot Nothing Then
                                        If Not StringIsNullOrEmpty(cname) Then cact.CounterName = cname

                                        If Not StringIsNullOrEmpty(catype) Then cact.CounterAction = CInt(catype)
                                        cact.CounterActionValue = cval

                                    End If

                                Case ACTION_TYPE.ACTION_SEND_EMAIL
                                    Dim ea As EvACT_SEND_EMAIL = CType(act, EvACT_SEND_EMAIL)
                                    ' Every email field is overwritten, so a field left out of the
                                    ' post becomes Nothing.
                                    ea.email_to = parts("email_to")
                                    ea.email_cc = parts("email_cc")
                                    ea.email_bcc = parts("email_bcc")
                                    ea.email_subject = parts("email_subject")
                                    ea.email_body = parts("email_body")
                                    ea.email_attachment = parts("email_attachment")
                                Case ACTION_TYPE.ACTION_RECORD_VIDEO
                                    If StringIsNullOrEmpty(parts("camera_mac")) Then Exit Select

                                    Dim pc As String = parts("camera_mac")

                                    ' The duration defaults to 10 when record_duration is missing
                                    ' or empty.
                                    Dim pmin As Integer = 10
                                    If Not StringIsNullOrEmpty(parts("record_duration")) Then pmin = Convert.ToInt32(parts("record_duration"))

                                    Dim ea As EvACT_RECORD_VIDEO = CType(act, EvACT_RECORD_VIDEO)
                                    ea.CameraMac = pc
                                    ea.RecordDurationSeconds = pmin

                                Case ACTION_TYPE.ACTION_WAVE_FILE
                                    Try
                                        Dim pf As EvACT_PLAYAUDIOFILE = CType(act, EvACT_PLAYAUDIOFILE)
                                        ' Unlike the speak case, every posted key containing a
                                        ' colon is added as a destination whatever its value.
                                        pf.file_to_play = FixPath(parts("file_to_play"))
                                        Dim pa As String = parts("manual_client_name")
                                        pf.audio_wait = False
                                        If Not StringIsNullOrEmpty(parts("check_audio_wait")) Then
                                            pf.audio_wait = True
                                        End If
                                        pf.SCListReset()

                                        GetSpeakerClientList()
                                        For x As Integer = 0 To parts.Count - 1
                                            Dim key As String = parts.GetKey(x)
                                            Dim value As String
                                            Try
                                                value = parts(key).Trim
                                            Catch ex As Exception
                                                Continue For
                                            End Try

                                            If Not StringIsNullOrEmpty(key) Then
                                                If key.Contains(":") Then
                                                    Dim mo As New clsSpeakerClientInfo
                                                    mo.Host = key.Substring(0, key.IndexOf(":")).Trim
                                                    mo.Instance = key.Substring(key.IndexOf(":") + 1).Trim
                                                    pf.AddDestination(mo)
                                                End If
                                            End If
                                        Next

                                        ' A manual client name is split at its first colon, and a
                                        ' name without a colon only raises a warning.
                                        If (Not pa Is Nothing) Then
                                            If (Not pa = "") Then
                                                If Not pa.Contains(":") Then
                                                    pageCommands.Add("popwarningmessage", "Speaker Client name must be in the format HOST:INSTANCE.")
                                                Else
                                                    Dim mo = New clsSpeakerClientInfo
                                                    mo.Host = pa.Substring(0, pa.IndexOf(":"))
                                                    mo.Instance = pa.Substring(pa.IndexOf(":") + 1)
                                                    pf.AddDestination(mo)
                                                End If
                                            End If

                                        End If
                                    Catch ex As Exception

                                    End Try


                                Case ACTION_TYPE.ACTION_RUN_EVENT

                                    Try
                                        Dim ea As EvACT_RUN_EVENT = CType(act, EvACT_RUN_EVENT)
                                        ea.run_event_ref = Convert.ToInt32(parts("run_event_ref"))
                                        ' The delay is built from hours, minutes and seconds.
                                        ' check_conditions is a checkbox, so it is reset to False
                                        ' and set again only when posted.
                                        ea.Delay_Time = New TimeSpan(CInt(parts("hours")), CInt(parts("minutes")), CInt(parts("seconds")))
                                        ea.Check_Conditions = False
                                        If Not StringIsNullOrEmpty(parts("check_conditions")) Then
                                            ea.Check_Conditions = True
                                        End If

                                    Catch ex As Exception

                                    End Try

                                Case ACTION_TYPE.ACTION_EMAIL_COMMAND

                                    Try
                                        Dim ea As EvACT_eMail_COMMAND = CType(act, EvACT_eMail_COMMAND)
                                        ea.Enabled = False
                                        If Not StringIsNullOrEmpty(parts("email_enabled")) Then
                                            ea.Enabled = True
                                        End If
                                    Catch ex As Exception

                                    End Try

                                Case ACTION_TYPE.ACTION_LAUNCH_APP

                                    Try
                                        Dim ea As EvACT_LAUNCH = CType(act, EvACT_LAUNCH)
                                        ea.launch_application = parts("command")
                                        ea.launch_application_params = parts("parameters")
                                    Catch ex As Exception

                                    End Try

                                Case ACTION_TYPE.ACTION_CANCEL_EVENT
                                    Try
                                        Dim ea As EvACT_CANCEL_EVENT = CType(act, EvACT_CANCEL_EVENT)
                                        Dim evref As Integer
                                        evref = Convert.ToInt32(parts("evref"))
                                        ' The value -2 selects any event and is also stored as
                                        ' Cancel_evRef. Other values name one event.
                                        If evref = -2 Then
                                            ea.Cancel_ANY_Event = True
                                            ea.Cancel_evRef = -2
                                        Else
                                            ea.Cancel_ANY_Event = False
                                            ea.Cancel_evRef = evref
                                        End If
                                    Catch ex As Exception

                                    End Try

                                Case ACTION_TYPE.ACTION_REMOVE_DELAYED_EV
                                    Try
                                        Dim ea As EvACT_REM_DEL_EVENT = CType(act, EvACT_REM_DEL_EVENT)
                                        Dim evref As Integer
                                        evref = Convert.ToInt32(parts("evref"))
                                        ea.evRef_Remove = evref
                                    Catch ex As Exception

                                    End Try

                                Case ACTION_TYPE.ACTION_CHANGE_AUDIO
                                    Try
                                        Dim ea As EvACT_CHANGE_AUDIO = CType(act, EvACT_CHANGE_AUDIO)
                                        ea.audio_value = Convert.ToInt32(parts("audio_action"))
                                        ' The destination list is reset and filled only with
                                        ' posted host:instance keys that match a client from
                                        ' GetSpeakerClientList.
                                        ea.SCListReset()
                                        Dim grp = GetSpeakerClientList()

                                        For x As Integer = 0 To parts.Count - 1
                                            Dim key As String = parts.GetKey(x)
                                            Dim value As String
                                            Try
                                                value = parts(key).Trim
                                            Catch ex As Exception
                                                Continue For
                                            End Try

                                            If Not StringIsNullOrEmpty(key) Then
                                                If key.Contains(":") Then
                                                    For Each client In grp
                                                        If (client.Host & ":" & client.Instance) = key Then
                                                            ea.AddDestination(client)
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        Next
                                    Catch ex As Exception

                                    End Try

                                Case ACTION_TYPE.ACTION_PLUGIN
                                    Try
                                        Dim ea As EvACT_PLUGIN = CType(act, EvACT_PLUGIN)
                                        ' Plugin actions parse the full raw query string
                                        ' themselves. aIndex tells them which action on the page
                                        ' is meant.
                                        act.ProcessPostUI(querystring, aIndex)
                                    Catch ex As Exception

                                    End Try
                                Case ACTION_TYPE.ACTION_SCRIPT
                                    Try
                                        Dim ea As EvACT_SCRIPT = CType(act, EvACT_SCRIPT)
                                        Dim x, params As String
                                        Dim strScriptSystem As String
                                        x = parts("script_file")
                                        Dim scriptfile As String
                                        ' When new_script is posted, a new script file is created
                                        ' under scripts and becomes the chosen script. A name that
                                        ' resolves outside scripts, or a file that already exists,
                                        ' stops the method with a warning and no save.
                                        If Not StringIsNullOrEmpty(parts("new_script")) Then
                                            'need to create a new script
                                            scriptfile = parts("new_script")
                                            If Not scriptfile = "" Then
                                                If Not IsPathInsideFolder(FixPath(gExePath & "\scripts\"), FixPath(gExePath & "\scripts\" & scriptfile)) Then
                                                    pageCommands.Add("popwarningmessage", "Invalid script name.")
                                                    Exit Sub
                                                End If
                                                If System.IO.File.Exists(gExePath & "\scripts\" & scriptfile) Then
                                                    'file already exists
                                                    pageCommands.Add("popwarningmessage", "Script exists, pick a different name.")
                                                    Exit Sub
                                                Else
                                                    x = scriptfile
                                                    strScriptSystem = FixPath(gExePath & "\scripts\" & x)

                                                    ' A starter body is written according to the
                                                    ' extension. Other extensions create no file, but
                                                    ' the name is still stored below.
                                                    If x.EndsWith(".txt") Then
                                                        System.IO.File.WriteAllText(strScriptSystem, "sub main" & vbCrLf & "End Sub" & vbCrLf)
                                                    ElseIf x.EndsWith(".vb") Then
                                                        System.IO.File.WriteAllText(strScriptSystem, "Sub Main(parm as object)" & vbCrLf & "End Sub" & vbCrLf)
                                                    ElseIf x.EndsWith(".cs") Then
                                                        System.IO.File.WriteAllText(strScriptSystem, "public Object Main(Object[] parm) {" & vbCrLf & "return null;" & vbCrLf & "}" & vbCrLf)
                                                    ElseIf x.EndsWith(".js") Then
                                                        System.IO.File.WriteAllText(strScriptSystem, "function Main(parm)" & vbCrLf & "{" & vbCrLf & "}" & vbCrLf)

                                                    End If

                                                End If

                                            End If
                                        End If

                                        ' Method and parameters are updated only when posted, so
                                        ' an empty field keeps the old value.
                                        If Not StringIsNullOrEmpty(parts("script_method")) Then

                                            params = parts("script_method")
                                            ea.ScriptMethod = params
                                        End If

                                        If Not StringIsNullOrEmpty(parts("script_parms")) Then
                                            params = parts("script_parms")

                                            ea.ScriptParms = params
                                        End If

                                        ea.script_wait = False
                                        If Not StringIsNullOrEmpty(parts("script_wait")) Then

                                            ea.script_wait = True
                                        End If
                                        ea.script_single_instance = False
                                        If Not StringIsNullOrEmpty(parts("script_single_instance")) Then

                                            ea.script_single_instance = True
                                        End If

                                        ' The script name comes from script_file or the newly
                                        ' created script, and script_command, when posted,
                                        ' overrides it.
                                        If Not StringIsNullOrEmpty(x) Then
                                            ea.mvarScript = x

                                        End If

                                        If Not StringIsNullOrEmpty(parts("script_command")) Then

                                            x = parts("script_command")
                                            ea.mvarScript = x

                                        End If
                                        ' In immediate mode the stored script is a command marked
                                        ' by a leading "&". Example: command "x" becomes "&x", and
                                        ' an empty or "-1" script becomes "&some_command". Method
                                        ' and parameters are cleared.
                                        If Not StringIsNullOrEmpty(parts("script_immediate")) Then

                                            If Not ea.mvarScript.StartsWith("&") Then
                                                If ea.mvarScript = "" Or ea.mvarScript = "-1" Then
                                                    ea.mvarScript = "some_command"
                                                End If

                                                ea.mvarScript = "&" & ea.mvarScript

                                            End If
                                            ea.mvarParams = ""
                                            ea.mvarMethod = ""
                                        Else
                                            ' Without immediate mode, a leftover "&" command is
                                            ' cleared so that it is not taken for a script file
                                            ' name.
                                            If ea.mvarScript.StartsWith("&") Then
                                                'last item entered was a command, move it to script parms
                                                ea.mvarScript = ""
                                            End If
                                        End If

                                    Catch ex As Exception

                                    End Try
                            End Select

                            ' The action leaves edit mode only when it reports itself configured
                            ' after these changes.
                            If act.ActionConfigured Then
                                act.Misc_Clear(evActMISC.EDIT_ACTION)
                            End If

                        Else
                            act.Misc_Set(evActMISC.EDIT_ACTION)
                        End If

                        did_work = True
                    End If

                Catch ex As Exception

                End Try
                ' REFRESH is sent for every edit_then post, including when the action was missing,
                ' but not after the Exit Sub paths above.
                pageCommands.Add("REFRESH", "TRUE")
            ' Passes a plugin trigger's form post to the trigger without leaving edit mode. The
            ' event's Triggers are searched first and the group's GlobalConditions as a fallback,
            ' each lookup wrapped so that a missing owner just means not found.
            Case "update_jui_trig"


                Dim index As Integer = Convert.ToInt32(parts("index"))
                Dim tgindex As Integer = Convert.ToInt32(parts("tgindex"))
                Dim trig As EvTrig_PLUGIN = Nothing
                Dim msg As String = ""
                Try
                    trig = EventManager.GetEvent(refid).Triggers.GetOne(index, tgindex)
                Catch ex As Exception
                    trig = Nothing
                End Try
                If trig Is Nothing Then
                    Try
                        trig = EventManager.GetEvGroup(refid).GlobalConditions.GetOne(index, tgindex)
                    Catch ex As Exception

                    End Try

                End If
                If trig Is Nothing Then Exit Select
                msg = trig.ProcessPostUI(querystring, index)
                ' A non-empty message from the plugin is thrown out of EventPost, so there is no
                ' REFRESH and no save, and the caller receives the message as the exception text.
                If msg <> "" Then Throw New Exception(msg)

            ' Like update_jui_trig, but on success it closes edit mode when the trigger reports
            ' itself configured and then saves.
            Case "save_jui_trig"


                Dim index As Integer = Convert.ToInt32(parts("index"))
                Dim tgindex As Integer = Convert.ToInt32(parts("tgindex"))
                Dim trig As EvTrig_PLUGIN = Nothing
                Try
                    trig = EventManager.GetEvent(refid).Triggers.GetOne(index, tgindex)
                Catch ex As Exception
                    trig = Nothing
                End Try
                If trig Is Nothing Then
                    Try
                        trig = EventManager.GetEvGroup(refid).GlobalConditions.GetOne(index, tgindex)
                    Catch ex As Exception

                    End Try

                End If
                If trig Is Nothing Then Exit Select
                Dim msg As String = trig.ProcessPostUI(querystring, index)
                If msg <> "" Then Throw New Exception(msg)
                If trig.TriggerConfigured Then
                    trig.Misc_Clear(evTrigMISC.EDIT_TRIGGER)
                End If
                did_work = True

            ' Passes a plugin action's form post to the action, looking in the event's Actions
            ' first and the group's GlobalActions second. A plugin message is thrown, and nothing
            ' is saved.
            Case "update_jui_act"
                Dim index As Integer = Convert.ToInt32(parts("index"))
                Dim act As EvACT_PLUGIN = Nothing

                Try
                    act = EventManager.GetEvent(refid).Actions.GetOne(index)
                Catch ex As Exception
                    act = Nothing
                End Try
                If act Is Nothing Then
                    Try
                        act = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Catch ex As Exception

                    End Try

                End If

                If act Is Nothing Then Exit Select
                Dim msg As String = act.ProcessPostUI(querystring, index)
                If msg <> "" Then Throw New Exception(msg)


            ' Like update_jui_act, but it closes edit mode when the action reports itself
            ' configured and sets did_work for the save.
            Case "save_jui_act"


                Dim index As Integer = Convert.ToInt32(parts("index"))
                Dim act2 As EvACT_PLUGIN = Nothing

                Try
                    act2 = EventManager.GetEvent(refid).Actions.GetOne(index)
                Catch ex As Exception
                    act2 = Nothing
                End Try
                If act2 Is Nothing Then
                    Try
                        act2 = EventManager.GetEvGroup(refid).GlobalActions.GetOne(index)
                    Catch ex As Exception

                    End Try

                End If
                If act2 Is Nothing Then Exit Select
                Dim msg As String = act2.ProcessPostUI(querystring, index)
                If msg <> "" Then Throw New Exception(msg)
                If act2.ActionConfigured Then
                    act2.Misc_Clear(evActMISC.EDIT_ACTION)
                End If
                did_work = True

        End Select

        ' A single save covers every change made by the branch that ran. Branches that change
        ' objects without setting did_work leave those changes in memory only.
        If did_work Then
            Database_Utils.DoDBConfigItem(DBDoWhat.SaveEverything, Global_Vars.gConfigFilename, 0)
        End If

    End Sub

    ''' <summary>
    ''' Tells whether candidate resolves to a path strictly inside folder. Both paths are resolved
    ''' with GetFullPath, so ".." segments are applied before the comparison.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal folder As String, ByVal candidate As String) As Boolean
        ' A single separator is appended after trimming, so that a sibling such as Media2 does not
        ' pass as being inside Media.
        Dim root As String = System.IO.Path.GetFullPath(folder).TrimEnd("\"c, "/"c) & System.IO.Path.DirectorySeparatorChar
        Dim full As String = System.IO.Path.GetFullPath(candidate)
        ' The comparison is ordinal and so case-sensitive. The length test rejects the folder
        ' itself. Example: folder Media and candidate Media\..\x.wav resolve to a path beside
        ' Media and return False.
        Return full.StartsWith(root, StringComparison.Ordinal) AndAlso full.Length > root.Length
    End Function


End Class
