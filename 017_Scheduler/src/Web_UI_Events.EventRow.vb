Imports System.Text
Imports System.Web
Imports Scheduler.Classes
Imports Scheduler.Global_Enums

Partial Module Web_UI_Events

    Friend Function GetEventsPage_EventRow(ByRef ev As Classes.EventClass, ByRef evnum As Integer, ByRef rowcolor As String, Optional ByVal IgnoreGroup As Boolean = False) As String
        Dim NewAct As EventActionClass
        Dim s As New StringBuilder
        Dim actlist As String
        Dim eventname As String
        Dim grp As String
        Dim titleText, picAction, ename, groupname, tlist As String
        Dim i As Integer
        Dim actnum As Integer

        actlist = ""
        eventname = ""
        titleText = ""
        grp = ""
        groupname = ""
        tlist = ""

        ' Any runtime error from here on moves execution to the next statement, so a failing step
        ' leaves its part of the row out instead of stopping the page.
        On Error Resume Next

        grp = gSelectedGroupWeb

        ' If this event is in the correct group then display it on this screen...
        If Not IgnoreGroup Then
            ' The group match ignores case and surrounding spaces. "All Groups" shows every event,
            ' and an event with an empty group is shown only under "Not Grouped".
            If Not (ev.group.Trim.ToUpper = grp.Trim.ToUpper) And Not (grp = "All Groups") Then
                If ev.group = "" And grp = "Not Grouped" Then
                    'event found
                Else
                    ' current event is not in selected group, exit
                    Return ""
                End If
            End If
        End If

        eventname = ""
        ' we will alternate the row color for each event
        titleText = eventname
        rowcolor = rowcolor

        s.Append("<tr>")

        ' This form wraps only the run button cell and is closed after it. Its name carries evref
        ' so that each row's form is distinct.
        s.Append("<form method=""post"" name=""chkOPForm" & ev.evref.ToString & """>")
        ' Run button
        s.Append(HTML_StartCell(rowcolor, 1, 3, True))
        picAction = "window.open('swpb?operation=eventnote&title=Event%20Note&dvevref=" & ev.evref.ToString & "', '_blank', 'width=600,height=200,top=0,left=0,location=no,menubar=no,resizable=yes,scrollbars=no,status=no,titlebar=yes,toolbar=no');"
        If ev.UserNote.Trim = "" Then
            s.Append("<a onClick=""" & picAction & """ href=""javascript://""><img src=""/images/BravoBex/note.gif"" alt=""Display or Edit User Note for " & HttpUtility.HtmlEncode(ev.Name) & """ border=""0""></a>")
        Else
            s.Append("<a onClick=""" & picAction & """ href=""javascript://""><img src=""/images/BravoBex/note-filled.gif"" alt=""Display or Edit User Note for " & HttpUtility.HtmlEncode(ev.Name) & """ border=""0""></a>")
        End If

        s.Append("<input class=""formcheckbox"" type=""checkbox"" name=""chkOP" & ev.evref.ToString & """ value=""" & ev.evref.ToString & """ onChange=""buildList(this);"">" & vbCrLf)

        ' FullEvList collects every rendered evref, comma separated, across calls. Nothing here
        ' clears it, so repeated renders keep appending.
        If Len(FullEvList) = 0 Then
            FullEvList = ev.evref.ToString
        Else
            FullEvList = FullEvList & "," & ev.evref.ToString
        End If

        ' Check our Misc flag for MANUAL override setting (and put it next to the event name)
        If (ev.misc And 8) <> 0 Then
            ' Manual override (misc bit 8) shows " (M)", or " (B)" if misc2 bit 1 is also set.
            ' misc2 bit 1 alone shows " (P)".
            titleText = " (M)"
            If (ev.misc2 And 1) <> 0 Then
                titleText = " (B)"
            End If
        Else
            If (ev.misc2 And 1) <> 0 Then
                titleText = " (P)"
            Else
                titleText = ""
            End If
        End If

        ' If we have a DTMF code then add it to the name
        If Len(ev.dtmf) > 1 Then
            ' A DTMF code is shown only when it is longer than one character, so a single digit is
            ' never appended.
            titleText = titleText & " (DTMF=" & ev.dtmf & ")"
        End If

        tlist = "Last ran: " & FormatDate(ev.last_trigger_time)

        s.Append(FormGraphicInputButton("", "/images/BravoBex/button_run.gif", "Run", "Run " & HttpUtility.HtmlEncode(ev.Name) & ", " & tlist))
        'Add In Bookmark
        s.Append(AddHidden("bookmark", Trim(Str(evnum))))
        s.Append(AddHidden("ref_page", "evls"))
        s.Append(AddHidden("run_event", ev.Name))
        s.Append("</td>")
        s.Append("</form>" & vbCrLf)

        ' Name and status
        s.Append(HTML_StartCell(rowcolor, 1, 0, False, 0))
        ' Str puts a leading space before a non-negative number, for example Str(5) gives " 5",
        ' hence the Trim. This anchor "bm5" matches the posted bookmark value so the page can
        ' return to this row.
        s.Append("<a name=""bm" & Trim(Str(evnum)) & """></a>")

        ' Check the Event Disabled misc flag
        If (ev.misc And 32) <> 0 Then
            s.Append("<span style=""vertical-align: middle""><img border=""0"" src=""/images/BravoBex/disabled-sm.gif"">&nbsp;</span>")
        End If

        If (ev.misc2 And EventMisc2.PRIORITY_EVENT) <> 0 Then
            s.Append("<b>(!)</b>")
        End If

        ' name
        s.Append("<span style=""vertical-align: middle"">")
        If grp <> "All Groups" Then
            s.Append(AddLink("evnm" & Trim(Str(evnum)) & "&edit=1", HttpUtility.HtmlEncode(ev.Name & titleText)))
        Else
            s.Append(AddLink("evnm" & Trim(Str(evnum)) & "&edit=1", HttpUtility.HtmlEncode(ev.Name & titleText)))
        End If
        s.Append("</span>")

        s.Append("</td>")

        ' the trigger/condition
        actlist = FormatTrigger(ev, "trig" & Trim(Str(evnum)) & "&edit=1", False)
        s.Append("<td class=""" & rowcolor & """>" & actlist & "</td>")

        ' the actions
        s.Append(HTML_StartCell(rowcolor, 1, 2, True))

        s.Append(HTML_StartTable(0, 0, 100))
        ' start the table
        s.Append(HTML_StartCellW("", 1, 160, 2))
        s.Append(AddLink("actn" & evnum.ToString & "&edit=1", "", "/images/BravoBex/Button_AddAction.gif"))

        s.Append("</td>")
        s.Append("</table>" & vbCrLf)

        i = 1
        If ev.actions.Count > 0 Then
            ' loop thru each action
            For Each NewAct In ev.actions
                s.Append(HTML_StartTable(0, 0, 100))
                ' action_index counts from 1, so the first action links with action_index=1.
                s.Append(FormatAction(NewAct, "actn" & evnum.ToString & "&action_index=" & i & "&edit=1", ev))
                i = i + 1
                s.Append("</table>" & vbCrLf)
            Next
        End If
        s.Append("</td>")

        s.Append("</tr>" & vbCrLf & vbCrLf)

        Return s.ToString
    End Function

    ''' <summary>
    ''' Applies a posted edit form to the event held in gTempEV, changing it in place, then saves
    ''' only if "update.x" was posted.
    ''' </summary>
    Public Sub HandleEditEventNamePost(ByRef state As StateObject, ByRef page As String)
        Dim k As Integer
        Dim evname As String
        Dim newgroup As String
        Dim retrig_delay As String
        Dim evref As Integer
        Dim i As Integer
        Dim dtmf As String
        Dim evspec As EventClass
        Dim s As String
        Dim f As Integer
        Dim evrefs As Integer
        Dim misc As Integer
        Dim misc2 As Integer
        Dim tmpcmd As String
        Dim manenbl As Boolean

        Dim name As String

        newgroup = ""
        misc = 0
        tmpcmd = ""
        manenbl = False
        evspec = Nothing

        ' ****************************************
        ' process general notes (and NAME) edits
        ' ****************************************

        evspec = gTempEV

        ' No event is being edited, so there is nothing to apply.
        If evspec Is Nothing Then Exit Sub

        evref = gTempEV.evref

        ' save the current vcommand for seeing if we have made any changes to it later
        If evspec.vcmd Is Nothing Then evspec.vcmd = ""
        ' The old voice command, manual override and voice-confirm-enabled state are kept here.
        ' The later change test compares against them. The EventMisc and EventMisc2 bits share the
        ' one misc integer and are masked separately when compared.
        tmpcmd = evspec.vcmd
        If (evspec.misc And EventMisc.MANUAL_OVERRIDE) = EventMisc.MANUAL_OVERRIDE Then misc = EventMisc.MANUAL_OVERRIDE
        If (evspec.misc2 And EventMisc2.VCONFIRM_ENABLED) = EventMisc2.VCONFIRM_ENABLED Then
            If misc = EventMisc.MANUAL_OVERRIDE Then
                misc = misc Or EventMisc2.VCONFIRM_ENABLED
            Else
                misc = EventMisc2.VCONFIRM_ENABLED
            End If
        End If
        If (evspec.misc And EventMisc.EVENT_LOCKED) = EventMisc.EVENT_LOCKED Then
            manenbl = True
        End If

        ' clear flags related passed back values
        evspec.misc = evspec.misc And Not 8    ' Manual flag
        ' Unchecked HTML checkboxes are not posted at all. Every flag the form controls is cleared
        ' first, and only the checked ones are set again below.
        evspec.misc = evspec.misc And Not EventMisc.EVENT_LOCKED
        evspec.misc = evspec.misc And Not EventMisc.GUEST_TRIGGERABLE
        evspec.misc = evspec.misc And Not EventMisc.DO_NOT_LOG
        evspec.misc = evspec.misc And Not EventMisc.DELETE_AFTER_RUN
        evspec.misc2 = evspec.misc2 And Not EventMisc2.VCONFIRM             ' virtual confirm, but not enabled flag
        evspec.misc2 = evspec.misc2 And Not EventMisc2.VCONFIRM_ENABLED     ' virtual confirm, enabled flag
        evspec.misc2 = evspec.misc2 And Not EventMisc2.INCLUDE_POWER_FAIL   ' include in power fail recovery
        evspec.misc2 = evspec.misc2 And Not EventMisc2.PRIORITY_EVENT       ' priority event

        ' Loop thru the list of items passed back from the webpage
        For k = 0 To state.lPairs - 1
            With state.tPair(k)
                ' Cancel is checked over the whole post before any field is applied, so a cancel
                ' anywhere returns without saving.
                If .Name = "cancel.x" Then
                    ' canceled out, exit...
                    Exit Sub
                End If
            End With
        Next

        ' Loop thru the list of items passed back from the webpage
        For k = 0 To state.lPairs - 1
            With state.tPair(k)
                name = .Name
                Select Case name
                    Case "priority_event"
                        evspec.misc2 = evspec.misc2 Or EventMisc2.PRIORITY_EVENT
                    Case "include_powerfail"
                        evspec.misc2 = evspec.misc2 Or EventMisc2.INCLUDE_POWER_FAIL
                    Case "retrigger_delay"
                        ' Val returns 0 for text that does not start with a number.
                        evspec.retrigger_delay = Val(.Value)
                    Case "dtmf"
                        evspec.dtmf = .Value
                    Case "vconfirm"
                        evspec.misc2 = evspec.misc2 Or EventMisc2.VCONFIRM
                    Case "delete_after"
                        evspec.misc = evspec.misc Or EventMisc.DELETE_AFTER_RUN
                    Case "vcenable"
                        ' A value that cannot be converted to Short raises an error. A value other
                        ' than 0 to 3 leaves both voice flags cleared.
                        f = CType(.Value, Short)
                        Select Case f
                            Case 0
                                ' disabled, do nothing
                            Case 1
                                ' enabled and manual override
                                evspec.misc = evspec.misc Or EventMisc.MANUAL_OVERRIDE
                            Case 2
                                ' enabled and auto complete
                                evspec.misc2 = evspec.misc2 Or EventMisc2.VCONFIRM_ENABLED
                            Case 3
                                ' enabled and both auto and manual
                                evspec.misc2 = evspec.misc2 Or EventMisc2.VCONFIRM_ENABLED
                                evspec.misc = evspec.misc Or EventMisc.MANUAL_OVERRIDE
                        End Select
                    Case "group_name"
                        evspec.group = .Value
                        SetGroupsList()
                    Case "new_group"
                        ' new_group value returns a group name only if user is adding a NEW group...
                        ' otherwise we'll get a value of "" since group_name was set to "New Group"
                        ' in the dropdown list. In this case, we can ignore new_group (we already knew 
                        ' this was the group name last time since we got a value from group_name).
                        newgroup = .Value
                        ' Fields are applied in posted order. A non-empty new_group replaces
                        ' group_name only if it comes after it.
                        If newgroup <> "" Then evspec.group = newgroup   ' set new group name
                    Case "no_log"
                        evspec.misc = evspec.misc Or EventMisc.DO_NOT_LOG
                    Case "guest_trigger"
                        evspec.misc = evspec.misc Or EventMisc.GUEST_TRIGGERABLE
                    Case "disable"
                        evspec.misc = evspec.misc Or EventMisc.EVENT_LOCKED
                    Case "del_event.x"
                        ' the user hit the delete event button
                        evspec = CType(Lists.EventListSL.Item("K" & evref.ToString), EventClass)
                        ' The delete acts on the live event list entry keyed "K" plus evref, not
                        ' on gTempEV. Exit For then skips every field after the delete button.
                        If evspec IsNot Nothing Then
                            SaveConfigItem(DBSaveWhat.DeleteEvent, Nothing, False, evspec.evref)
                            EV_Request(EventList_Request.Delete_Event_ByRef, evref)
                            UpdateEventList()
                            evspec = Nothing
                        End If
                        Exit For    ' stop processing the remaining items
                    Case "evname"
                        evspec.Name = .Value
                    Case "vcmd"
                        evspec.vcmd = .Value
                End Select
            End With
        Next

        ' check to see if any changes were made, if so then save event details...
        For f = 0 To state.lPairs - 1
            With state.tPair(f)
                s = LCase(state.tPair(f).Name)
                ' The button name is lowercased, so "Update.x" also triggers the save.
                If s = "update.x" Then
                    ' save changes...
                    If ((misc And EventMisc2.VCONFIRM_ENABLED) = (evspec.misc2 And EventMisc2.VCONFIRM_ENABLED) And _
                        (misc And EventMisc.MANUAL_OVERRIDE) = (evspec.misc And EventMisc.MANUAL_OVERRIDE) And _
                        tmpcmd = evspec.vcmd) = False Then
                        ' update the events list and actions file
                        If (evspec.misc And EventMisc.EVENT_LOCKED) = EventMisc.EVENT_LOCKED And manenbl Then
                            ' The second argument is True only when the voice command, manual
                            ' override or voice-confirm-enabled state changed, unless the event
                            ' was locked both before and after this edit.
                            SaveEvent(page, False)   ' will save Actions Deleted list
                        Else
                            SaveEvent(page, True)    ' will save Actions Deleted list
                        End If
                    Else
                        ' update the events list and actions file
                        SaveEvent(page, False)       ' will save Actions Deleted list
                    End If
                End If
            End With
        Next

    End Sub

End Module
