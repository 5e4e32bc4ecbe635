' Handles the web forms for the event list: group selection and paging, bulk operations on
' selected events, manual runs, and saving one plug-in action's settings. Form fields arrive as
' name/value pairs in a StateObject (tPair, lPairs). Bulk operations take comma-separated event
' keys and look each one up as "K" & key in EventListSL. Changed events are saved with
' SaveConfigItem and announced with SetConfigChangeEvent. After a successful bulk change the event
' list is refreshed, voice commands are rebuilt when needed, and gPhoneApp is notified. Every
' handler runs under On Error Resume Next, so a failing step is skipped rather than aborting the
' post.
#Region "Imports"
Imports System
Imports System.IO
Imports System.Math
Imports System.Web
Imports Scheduler.Scheduler
Imports HomeSeerAPI
Imports Decoder
Imports Scheduler.Classes
Imports Scheduler.Classes.clsDeviceNumber
Imports Scheduler.Classes.clsJSONScheduledEvent
#End Region

Partial Module Web_UI_Events
    ''' <summary>
    ''' Pairs are processed in posted order, so a "bookmark" pair that comes after "group_update"
    ''' overrides the reset to 0 that the group change makes.
    ''' </summary>
    Public Sub HandleEventListPost(ByRef state As StateObject)
        Dim i As Short
        Dim g As Short
        Dim changed As Boolean
        Dim Name As String = ""

        On Error Resume Next

        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name
                Case "run_event"
                    HandleUserPost(state, changed)
                Case "group_update"
                    ' "group_update" does not carry the group itself; the whole pair list is
                    ' searched again for "sel_grp".
                    For g = 0 To state.lPairs - 1
                        Select Case state.tPair(g).Name
                            Case "sel_grp" 'process selected group update
                                Name = state.tPair(g).Value

                                gSelectedGroupWeb = Name
                                SaveConfigSetting("AutoHome", "Display", "gSelectedGroupWeb", gSelectedGroupWeb, False)
                                ' The stored group is saved to config and the bookmark returns to
                                ' 0, so the list reopens at the top of the newly selected group.
                                state.EvBookmark = 0
                        End Select
                    Next
                Case "bookmark"
                    state.EvBookmark = CInt(Val(state.tPair(i).Value))
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Gathers the operation (evop), the selected keys (evoplinklist) and the target settings, then
    ''' applies the operation to each key. The final refresh runs only when at least one event
    ''' changed with no error pending.
    ''' </summary>
    Public Sub HandleEventOperationPost(ByRef state As StateObject)
        Dim i As Integer
        Dim all_completed As Boolean = False
        Dim p As Integer
        Dim ev As EventClass
        Dim doit1 As Boolean
        Dim doit2 As Boolean
        Dim redo_list As String = ""
        Dim result As Boolean
        Dim evlist() As String
        Dim NewList As EventClass
        Dim refno As Integer
        Dim evrefno As Integer
        Dim tempstr As String
        Dim param2 As String = ""
        Dim tstr As String = ""
        Dim newlocation As String = ""
        Dim exportto As String = ""
        Dim exportover As Boolean = False

        ev = Nothing
        On Error Resume Next

        doit1 = False
        doit2 = False

        For i = 0 To state.lPairs - 1
            ' Any field whose name starts with "doit" in any case marks the post as a confirmed
            ' submit. All other fields are matched by their exact name.
            Select Case Left(LCase(state.tPair(i).Name), 4)
                Case "doit"
                    doit1 = True
                Case Else
                    Select Case state.tPair(i).Name
                        Case "evoplinklist"
                            redo_list = state.tPair(i).Value


                        Case "evop"
                            tstr = state.tPair(i).Value

                        Case "moveloc"
                            param2 = Trim(state.tPair(i).Value)
                        Case "copyloc"
                            param2 = Trim(state.tPair(i).Value)
                        Case "newlocation"
                            newlocation = Trim(state.tPair(i).Value)
                        Case "exportfile"
                            exportto = Trim(state.tPair(i).Value)
                        Case "exportover"
                            exportover = True
                    End Select
            End Select
        Next

        ' Without a confirming "doit" field the post only carries selections and changes nothing.
        If Not doit1 Then Exit Sub

        ' Only the text after the first "=" of moveloc/copyloc is used, so "grp=Kitchen" becomes
        ' "Kitchen"; a value without "=" is used whole.
        p = InStr(param2, "=")
        If p <> 0 Then param2 = Mid(param2, p + 1)

        all_completed = False

        Select Case UCase(tstr)

            Case "MOVE"
                If Len(Trim(redo_list)) = 0 Then Exit Sub
                ' Split of a non-blank list returns at least one element. The UBound and Err check
                ' stops the operation if the split failed under Resume Next.
                evlist = Split(Trim(redo_list), ",")
                Err.Clear()
                p = UBound(evlist)
                If p < 0 Or Err.Number <> 0 Then Exit Sub

                Err.Clear()
                ' A typed newlocation takes priority over the location chosen in moveloc/copyloc.
                If Len(Trim(newlocation)) > 0 Then
                    tempstr = newlocation
                Else
                    tempstr = param2
                End If
                tempstr = Trim(tempstr)
                For p = 0 To UBound(evlist)
                    Err.Clear()
                    ' Keys that no longer resolve to an event are skipped. An error raised by the
                    ' lookup leaves Err set and the event untouched.
                    ev = EventListSL("K" & evlist(p))
                    If ev Is Nothing Then Continue For
                    If Err.Number = 0 Then
                        WriteMon("MultiEvent Move", "Old Group: " & ev.group & ", New Group: " & tempstr & ", Event name is: " & ev.Name, "")
                        ev.group = tempstr
                        SaveConfigItem(DBSaveWhat.Events, ev, False, 0)
                        SetConfigChangeEvent(ConfigChangeType.change_event, 0, ev.evref, Delete_Add_Change.Change)
                        If Err.Number = 0 Then all_completed = True
                        ' An event with bit 1 of misc2 or bit 8 of misc set makes doit2 true, so
                        ' voice commands are rebuilt at the end.
                        If (ev.misc2 And 1) + (ev.misc And 8) > 0 Then
                            doit2 = True
                        End If
                    End If
                Next

            Case "COPY"
                If Len(Trim(redo_list)) = 0 Then Exit Sub
                evlist = Split(Trim(redo_list), ",")
                Err.Clear()
                p = UBound(evlist)
                If p < 0 Or Err.Number <> 0 Then Exit Sub

                Err.Clear()
                If Len(Trim(newlocation)) > 0 Then
                    tempstr = newlocation
                Else
                    tempstr = param2
                End If
                tempstr = Trim(tempstr)
                For p = 0 To UBound(evlist)
                    Err.Clear()
                    ev = EventListSL("K" & evlist(p))
                    If ev Is Nothing Then Continue For
                    If Err.Number = 0 Then
                        WriteMon("MultiEvent Copy", "Source: " & ev.group & " " & ev.Name & ", Destination group: " & tempstr, "")
                        NewList = New EventClass
                        ' The copy starts as a duplicate of the source but moves to the target
                        ' group and clears its trigger history, so it does not look as if it has
                        ' already fired.
                        CopyEventClass(NewList, ev)
                        NewList.group = tempstr
                        NewList.last_trigger_time = Date.MinValue
                        NewList.last_trigger_time_valid = False
                        Dim Name As String = ""
                        refno = 1
                        Dim cl As Integer = 0
                        ' Tries "name Copy(1)", "Copy(2)" and so on until hsiface.GetEventEx finds
                        ' no event with that name. This loop never ends while names keep matching.
                        Do
                            If NewList.Name.Contains("Copy(") Then
                                cl = InStr(NewList.Name, "Copy(")
                                If cl = 0 Then
                                    Name = NewList.Name & " Copy(" & refno.ToString & ")"
                                Else
                                    ' For a name that already contains "Copy(", the text is cut
                                    ' just after "Copy(" (cl+4 is the bracket) and renumbered.
                                    ' "Lights Copy(2)" gives cl=8 and Left of 12 characters,
                                    ' "Lights Copy(", then "Lights Copy(1)" is tried.
                                    Name = Left(NewList.Name, cl + 4) & refno.ToString & ")"
                                End If
                            Else
                                Name = NewList.Name & " Copy(" & refno.ToString & ")"
                            End If
                            ev = Nothing
                            ev = hsiface.GetEventEx(Name)
                            If ev Is Nothing Then
                                NewList.Name = Name
                                ' The copy is added to the list before it is saved, and the change
                                ' notice that follows reads NewList.evref.
                                EV_Request(EventList_Request.Add_Event, NewList)
                                SaveConfigItem(DBSaveWhat.Events, NewList, False, 0)
                                SetConfigChangeEvent(ConfigChangeType.change_event, 0, NewList.evref, Delete_Add_Change.Add)
                                If Err.Number = 0 Then all_completed = True
                                If (NewList.misc2 And 1) + (NewList.misc And 8) > 0 Then
                                    doit2 = True
                                End If
                                Exit Do
                            End If
                            refno += 1
                        Loop
                    End If
                Next

            Case "DELETE"
                If Len(Trim(redo_list)) = 0 Then Exit Sub
                evlist = Split(Trim(redo_list), ",")
                Err.Clear()
                p = UBound(evlist)
                If p < 0 Or Err.Number <> 0 Then
                    Exit Sub
                End If
                Err.Clear()
                ' The evref and the voice flags are read before the delete request removes the
                ' event. The database delete uses that ref, while the list delete uses the key
                ' string.
                evrefno = 0
                For p = 0 To UBound(evlist)
                    Err.Clear()
                    ev = EventListSL("K" & evlist(p))
                    If ev Is Nothing Then Continue For
                    If Err.Number = 0 Then
                        evrefno = ev.evref
                        If (ev.misc2 And 1) + (ev.misc And 8) > 0 Then doit2 = True
                        SaveConfigItem(DBSaveWhat.DeleteEvent, Nothing, False, evrefno)
                        EV_Request(EventList_Request.Delete_Event_ByRef, evlist(p))
                        If Err.Number = 0 Then all_completed = True
                    End If
                Next

            Case "DISABLE"
                If Len(Trim(redo_list)) = 0 Then Exit Sub
                evlist = Split(Trim(redo_list), ",")
                Err.Clear()
                p = UBound(evlist)
                If p < 0 Or Err.Number <> 0 Then
                    Exit Sub
                End If

                Err.Clear()
                For p = 0 To UBound(evlist)
                    Err.Clear()
                    ev = EventListSL("K" & evlist(p))
                    If ev Is Nothing Then Continue For
                    If Err.Number = 0 Then
                        ' Bit 32 of misc is the disabled flag set here. Events that are already
                        ' disabled are skipped and do not count toward all_completed.
                        If (ev.misc And 32) > 0 Then
                            Continue For
                        End If
                        WriteMon("MultiEvent", "Disabling event " & ev.group & " " & ev.Name, "")
                        ev.misc = ev.misc Or 32
                        SaveConfigItem(DBSaveWhat.Events, ev, False, 0)
                        SetConfigChangeEvent(ConfigChangeType.change_event, 0, ev.evref, Delete_Add_Change.Change)
                        If (ev.misc2 And 1) + (ev.misc And 8) > 0 Then
                            doit2 = True
                        End If
                        If Err.Number = 0 Then all_completed = True
                    End If
                Next

            Case "ENABLE"
                If Len(Trim(redo_list)) = 0 Then Exit Sub
                evlist = Split(Trim(redo_list), ",")
                Err.Clear()
                p = UBound(evlist)
                If p < 0 Or Err.Number <> 0 Then
                    Exit Sub
                End If
                Err.Clear()
                For p = 0 To UBound(evlist)
                    Err.Clear()
                    ev = EventListSL("K" & evlist(p))
                    If ev Is Nothing Then Continue For
                    If Err.Number = 0 Then
                        If (ev.misc And 32) > 0 Then
                            WriteMon("MultiEvent", "Enabling event " & ev.group & " " & ev.Name, "")
                            ' &HFFFFFFDF is every bit except 32, so only the disabled flag is
                            ' cleared. Events that were not disabled are left alone.
                            ev.misc = ev.misc And &HFFFFFFDF
                            SaveConfigItem(DBSaveWhat.Events, ev, False, 0)
                            SetConfigChangeEvent(ConfigChangeType.change_event, 0, ev.evref, Delete_Add_Change.Change)
                            If Err.Number = 0 Then all_completed = True
                            If (ev.misc2 And 1) + (ev.misc And 8) > 0 Then
                                doit2 = True
                            End If
                        End If
                    End If
                Next

            Case "EXPORT"
                If Len(Trim(redo_list)) = 0 Then Exit Sub

                If Len(Trim(exportto)) = 0 Then
                    WriteMon("Multi-Device Export", "Export failed due to not being provided a valid export database destination filename.", "")
                    Exit Sub
                End If

                ' A name with no drive colon and not containing gExePath is placed under gExePath.
                ' Doubled backslashes are then collapsed.
                If InStr(exportto, ":") = 0 And InStr(exportto.ToUpper, gExePath.ToUpper) = 0 Then exportto = gExePath & "\" & exportto
                exportto = Replace(exportto, "\\", "\")
                ' Scans back from the end for a dot, stopping at the first separator. p is left at
                ' the dot's position, or 0 when no dot comes before a separator or the start.
                For p = Len(exportto) To 1 Step -1
                    If Mid(exportto, p, 1) = "." Then Exit For
                    If Mid(exportto, p, 1) = "\" Or Mid(exportto, p, 1) = "/" Then p = 0 : Exit For
                Next
                ' "backup" gets ".mdb" appended. "C:\hs\events.txt" has its dot at p and becomes
                ' "C:\hs\events.mdb". An existing ".MDB" in any case is kept.
                If p < 2 Then
                    exportto = exportto & ".mdb"
                ElseIf Mid(exportto, p).ToUpper <> ".MDB" Then
                    exportto = Left(exportto, p) & "mdb"
                End If


                exportto = Trim(exportto)
                ' Exporting onto the file named by gConfigFilename is refused silently.
                If Trim(exportto.ToUpper) = gConfigFilename.ToUpper Then Exit Sub
                ' The target must resolve inside gExePath, otherwise the export is logged as
                ' failed and stops.
                If Not IsPathInFolder(gExePath, exportto) Then
                    WriteMon("Multi-Device Export", "Export failed due to not being provided a valid export database destination filename.", "")
                    Exit Sub
                End If
                Err.Clear()
                ' An existing target is deleted only when "exportover" was posted. Otherwise
                ' events are added to the existing database.
                If My.Computer.FileSystem.FileExists(exportto) And exportover = True Then File.Delete(exportto)

                WriteMon("Multi-Device Export", "Exporting devices to " & exportto, "")
                ' HSDB_IE is created on first use and pointed at the target, which is created
                ' first if it does not exist. Any error up to SetDB ends the export.
                If HSDB_IE Is Nothing Then HSDB_IE = New HomeSeerDB
                If My.Computer.FileSystem.FileExists(exportto) = False Then HSDB_IE.CreateDB(exportto)

                HSDB_IE.SetDB(exportto)
                If Err.Number <> 0 Then
                    WriteMon("Multi-Device Export", "Export failed: " & Err.Description, "")
                    Exit Sub
                End If

                evlist = Split(Trim(redo_list), ",")
                Err.Clear()
                p = UBound(evlist)
                If p < 0 Or Err.Number <> 0 Then
                    Exit Sub
                End If
                Err.Clear()
                For p = 0 To UBound(evlist)
                    Err.Clear()
                    ev = EventListSL("K" & evlist(p))
                    If ev Is Nothing Then Continue For

                    If Err.Number = 0 Then
                        ' True routes the save to the export database. A failed save is logged and
                        ' the loop goes on with the next key.
                        result = SaveConfigItem(DBSaveWhat.Events, ev, True, 0)
                        If result = False Then
                            WriteMon("Multi-Event Export", "Export failed.", "")
                        End If
                        ' Export resets all_completed for every event, so the list refresh and
                        ' notifications below do not run after an export.
                        all_completed = False
                    End If
                Next
                HSDB_IE.CDConnection()
                HSDB_IE.ChangePassword("")
        End Select

        ' Refresh and notification happen once per post, not once per event.
        If all_completed Then
            UpdateEventList()
            If doit2 Then
                gSpeech.CreateVoiceCommands()
            End If
            If Not gPhoneApp Is Nothing Then
                gPhoneApp.ConfigChange()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Runs one event on demand from a page request. The event key is the number starting at the
    ''' fifth character of page.
    ''' </summary>
    Public Sub HandleEventRun(ByRef page As String)
        Dim e As EventClass = Nothing
        Dim key As Integer

        On Error Resume Next

        ' Val reads digits up to the first non-digit, so "abcd42x" gives key 42. A page without
        ' digits there gives 0.
        key = CType(Val(Mid(page, 5)), Integer)
        e = EventListSL("K" & key.ToString)
        If e Is Nothing Then Exit Sub

        ' Not binds to e.misc before either And, so the 2048 test is made on the inverted flags.
        ' With a Boolean True from CheckUserAccess(1), an event whose misc bit 2048 is clear is
        ' refused.
        If CheckUserAccess(1) And Not e.misc And 2048 Then Exit Sub

        ' The final True argument is passed with the manual-trigger reason and the current time.
        EventEnqueue(e, "Manual trigger from web (" & e.Name & ")", Now, "", "", True)
    End Sub


    ''' <summary>
    ''' Rebuilds the pi_actions text of one event action from the posted plug-in form. Stored lines
    ''' are "plugin" Chr(4) "action" Chr(2) "-" Chr(2) values. Several lines are joined with Chr(3)
    ''' terminators. The event is changed before ValidateActionUI is asked, so a False result does
    ''' not undo the change.
    ''' </summary>
    Public Function HandlePluginActionPost(ByRef state As StateObject, ByRef ev As EventClass, ByVal evaction_index As Integer) As Boolean
        Dim i As Short
        Dim tpos As Integer
        Dim pluginname As String = ""
        Dim actionname As String = ""
        Dim paramname As String
        Dim found As Boolean
        Dim configstr As String = ""
        Dim is_selected As Boolean
        Dim actlist() As String
        Dim error_return As String
        Dim paramcount As Short
        Dim page_num As Short
        Dim value As String
        Dim label As String
        error_return = ""
        On Error Resume Next

        ' Chr(3) delimits legacy multiple plug-in action strings stored in a single event action; this repairs those
        If ev.actions(evaction_index).pi_actions.ToString.Contains(Chr(3)) Then
            actlist = Split(CStr(ev.actions(evaction_index).pi_actions), Chr(3))

            Dim throw_away As Boolean = False
            ' Only extra lines with content block the repair. Blank trailing entries, like those
            ' left by a Chr(3) terminator, let the first line replace the stored value.
            For page_num = 1 To UBound(actlist)
                If actlist(page_num) Is Nothing Then actlist(page_num) = ""
                If actlist(page_num).Trim <> "" Then throw_away = True
            Next

            If throw_away Then
                WriteMon("Error", "Event " & ev.group & " " & ev.Name & " contains legacy multiple plug-in action lines.  Please delete the event's actions and re-add them.", "")
            Else
                ev.actions(evaction_index).pi_actions = actlist(0).Trim   ' keeps the single legacy action; resaving the event removes the delimiter
                ReDim Preserve actlist(0)
            End If

        Else
            ' Without Chr(3) the stored value is a single line, or empty for a new action.
            ReDim actlist(0)
            actlist(0) = ev.actions(evaction_index).pi_actions.ToString.Trim
        End If

        For i = 0 To state.lPairs - 1

            Select Case state.tPair(i).Name

                Case "plugin_name"

                    pluginname = state.tPair(i).Value
                    configstr = pluginname
                    ' The jump leaves the loop at the first "plugin_name" pair. Without one,
                    ' pluginname stays empty.
                    GoTo next_page

            End Select

        Next


next_page:

        ' Without an "action_name" pair the line head is the plugin name alone, with no Chr(4).
        For i = 0 To state.lPairs - 1

            Select Case state.tPair(i).Name

                Case "action_name"

                    actionname = state.tPair(i).Value
                    configstr = pluginname & Chr(4) & actionname
                    Exit For

            End Select

        Next

        configstr = configstr & Chr(2) & "-"

        'get general params
        paramcount = 0
        paramname = ""
        is_selected = False

' Collects numbered values in order. "param" can appear anywhere in the name, and the number is
' read from the seventh character, e.g. "param_0". Each match appends Chr(2) & value and restarts
' the scan for the next number.
NextParam:
        found = False
        For i = 0 To state.lPairs - 1
            paramname = state.tPair(i).Name
            If InStr(1, paramname, "param") = 0 Then Continue For
            If Val(Mid(paramname, 7)) = paramcount Then
                configstr = configstr & Chr(2) & state.tPair(i).Value
                found = True
                ' Only a param value other than "0", empty or "No Action" marks the action as in
                ' use. Default values never do.
                If state.tPair(i).Value <> "0" And state.tPair(i).Value <> "" And state.tPair(i).Value <> "No Action" Then
                    is_selected = True
                End If
                paramcount += 1
                Exit For
            End If
        Next
        If found Then GoTo NextParam

        ' When no param has the current number, a "default_N" field (number from the ninth
        ' character) fills the gap and param scanning resumes. So param_0, default_1, param_2 all
        ' land in one sequence.
        For i = 0 To state.lPairs - 1
            paramname = state.tPair(i).Name
            If InStr(1, paramname, "default") = 0 Then Continue For
            If Val(Mid(paramname, 9)) = paramcount Then
                configstr = configstr & Chr(2) & state.tPair(i).Value
                found = True
                paramcount += 1
                GoTo NextParam
            End If
        Next


        value = ""
        label = ""
        found = False
        ' Finds the stored line for the same plugin and action by splitting its head at Chr(4).
        ' That line is replaced, or blanked when nothing is in use.
        For page_num = 0 To UBound(actlist)
            If actlist(page_num) Is Nothing Then actlist(page_num) = ""
            If actlist(page_num).Trim = "" Then Continue For
            label = MidString(actlist(page_num), 1, Chr(2))
            tpos = InStr(1, label, Chr(4))
            If tpos <> 0 Then
                value = Mid(label, tpos + 1)
                label = Mid(label, 1, tpos - 1)
            Else
                value = ""
            End If
            If label = pluginname And value = actionname Then
                If is_selected Then
                    actlist(page_num) = configstr
                Else
                    actlist(page_num) = ""
                End If
                found = True
                Exit For
            End If
        Next


        'now that have processed each line dont want all 
        ' parameters stored in the last line - clear it
        ev.actions(evaction_index).pi_actions = ""
        If found Then
            'no need to add another line just update current lineno
        Else
            ' After a full loop page_num is one past the end, so the array grows by one. A new
            ' line is appended even when nothing is in use.
            ReDim Preserve actlist(page_num)
            actlist(page_num) = configstr
        End If

        ' For a new action, actlist is {"", configstr}, so the join branch runs and stores
        ' configstr followed by Chr(3). On the next post that is split and reduced to one line
        ' again.
        If UBound(actlist) = 0 Then
            ev.actions(evaction_index).pi_actions = actlist(0).Trim
        Else
            ' Blank lines, including ones blanked above, are dropped from the joined text.
            For page_num = 0 To UBound(actlist)
                If actlist(page_num).Trim <> "" Then
                    ' each action line is terminated by Chr(3)
                    ev.actions(evaction_index).pi_actions = ev.actions(evaction_index).pi_actions & actlist(page_num) & Chr(3)
                End If
            Next
        End If


        'now get action specific configration line
        error_return = gHSPI.ValidateActionUI(pluginname, configstr)
        ' An empty reply or one containing the NO_ACTION status (any case) counts as valid. Any
        ' other text returns False.
        If error_return = "" Then
            Return True
        ElseIf InStr(UCase(error_return), UCase("ValidateActionUI Return Status:NO_ACTION")) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

End Module
