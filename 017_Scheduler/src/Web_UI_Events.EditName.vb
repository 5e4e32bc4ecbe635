' Builds the HTML form for editing an event's name, voice command, DTMF trigger, group and option
' flags, and returns the whole page as a string. The event comes from EventListSL by the number in
' the link. For number zero it comes from the shared working copy gTempEV, which is created with
' defaults when the link asks for a new event. The form always shows gTempEV: an existing event is
' first copied into it unless it already holds that event, so edits work on a copy. Flag bits in
' misc and misc2 become checkbox and drop-down states, and the event number and rewritten link
' travel as hidden fields.
Option Strict Off
Option Explicit On

Imports Scheduler.Classes
Imports System.Web
Imports System.Text
Imports System.Web.HttpUtility

Partial Module Web_UI_Events
    ''' <summary>
    ''' lnk is ByRef, so the caller sees it rewritten from an "even" to an "evnm" link, with any
    ''' "&amp;edit=1" removed; the result is a full page, or a short error or refusal page.
    ''' </summary>
    Friend Function ModEditEventName(ByRef lnk As String, ByRef state As StateObject) As String

        Dim V As New System.Text.StringBuilder
        Dim gtempclass As Boolean
        Dim EV As EventClass
        Dim evnum As Integer
        Dim de As DictionaryEntry

        EV = Nothing
        Dim evnamesetting As String = ""
        Dim evnamecount As Integer
        Dim tempevname As String
        Dim vcenableindex As Integer

        ' With this in force, a failing step is skipped and page building goes on, so a bad lookup
        ' or helper call yields a partial page rather than an exception.
        On Error Resume Next

        ' The event number is read from the fifth character on; Val stops at the first non-numeric
        ' character, so a link with no number gives 0 and takes the new-event branch.
        evnum = CInt(Val(Mid(lnk, 5)))

        lnk = Replace(lnk, "even", "evnm")

        Dim ev_pair() As Global_Enums.pair

        Dim anz_list As Integer

        ' Number zero means the working copy in gTempEV rather than an event from the event list.
        If (evnum = 0) Then

            'Create Access Check for Guest
            Dim gAccessLevel As Integer = 2
            ' Creating events needs access level 2; below it, a page explaining the guest
            ' restriction, with a link back to the events list, is returned instead.
            If Not CheckUserAccess(gAccessLevel) Then

                V.Append("<html>" & vbCrLf & "<h3>")
                V.Append("Unable to Create Events During Guest Login")
                V.Append("</h3>")
                V.Append("<p>")
                V.Append(Global_Utils.AddLink("evls", "Events List", Nothing, 0, 0, ""))
                V.Append("</p>" & vbCrLf)
                V.Append(PageFooter(False))

                ModEditEventName = V.ToString
                Exit Function
            End If

            ' edit=1 starts a fresh event with defaults, placed in the currently selected web
            ' group unless that selection is one of the two pseudo groups.
            If InStr(lnk, "edit=1") <> 0 Then
                'load for a new item
                'want to create form for a new item
                gTempEV = New EventClass
                DefaultEvent(gTempEV, True, Nothing)
                If gSelectedGroupWeb <> "All Groups" And gSelectedGroupWeb <> "Not Grouped" Then
                    gTempEV.group = gSelectedGroupWeb
                End If
                EV = gTempEV

                ' Removing the flag keeps the later edit=1 test from copying this new event over
                ' itself and keeps it out of ref_page.
                lnk = Replace(lnk, "&edit=1", "")
            Else
                ' Without edit=1 the form re-shows the working copy from an earlier request, which
                ' must still exist.
                EV = gTempEV
                If EV Is Nothing Then
                    ModEditEventName = "<html><body><br><i>BravoBex internal error</i><br>Bad Event reference, please refresh event list</body></html>" & vbCrLf
                    Exit Function
                End If
            End If
        Else
            ' Listed events are keyed "K" plus the number, e.g. number 12 is looked up as "K12".
            EV = EventListSL.Item("K" & evnum.ToString)

            If EV Is Nothing Then
                ModEditEventName = "<html><body><br><i>BravoBex internal error</i><br>Bad Event reference, please refresh event list</body></html>" & vbCrLf
                Exit Function
            End If
        End If

        ' A copy is needed when there is no working copy, when it belongs to a different event
        ' (evref differs), or when the link still asks for edit=1, which throws away earlier
        ' unsaved changes.
        If gTempEV Is Nothing Then
            gtempclass = True
        Else
            If gTempEV.evref = EV.evref Then
            Else
                gtempclass = True
            End If
        End If

        If InStr(lnk, "edit=1") <> 0 Then
            gtempclass = True

        End If

        If gtempclass Then
            'want to create form for this item
            gTempEV = Nothing
            gTempEV = New EventClass
            CopyEventClass(gTempEV, EV)
            ' evref is set after the copy so the working copy matches its source on the next
            ' request and is not copied again.
            gTempEV.evref = EV.evref
        End If
        EV = gTempEV

        ' The title shows "(No Group)" when the group is blank or only spaces.
        V.Append(PageTitle("Event Properties - " & IIf(Len(Trim(EV.group)) = 0, "(No Group)", EV.group) & ":" & EV.Name, state, "", "", False, False, False, False, False))


        V.Append(HTML_StartForm(""))


        V.Append("<img src=""images\bravobex\button_name_h.gif"" border=""0"">")
        V.Append("&nbsp;")
        V.Append(Global_Utils.FormGraphicInputButton("go2_trigger_button", "images\bravobex\button_trigger_n.gif", "nothing", "Go to Event Triggers", ""))
        V.Append(Global_Utils.FormGraphicInputButton("go2_actions_button", "images\bravobex\button_action_n.gif", "nothing", "Go to Event Actions", ""))
        V.Append("<br><br>")
        V.Append(Global_Utils.HTML_StartTable(0, 0, 0))
        V.Append("<tr>")
        V.Append(HTML_StartCell("", 6, 0, False, 0))

        V.Append(FormTextBox("Name:", "evname", EV.Name, 64))

        V.Append("</td>")
        V.Append("</tr>" & vbCrLf)

        V.Append("<tr>")
        V.Append(HTML_StartCell("", 6, 0, False, 0))

        V.Append(FormTextBox("Voice Command:", "vcmd", EV.vcmd, 64))

        V.Append("</td>")
        V.Append("</tr>" & vbCrLf)

        V.Append("<tr>")
        ' ReDim(4) gives five slots; only the first four are filled and four are passed to the
        ' drop-down.
        ReDim ev_pair(4)

        ev_pair(0).Name = "Disabled"
        ev_pair(0).Value = "0"
        ev_pair(1).Name = "Mic Only"
        ev_pair(1).Value = "1"
        ev_pair(2).Name = "Phone Only"
        ev_pair(2).Value = "2"
        ev_pair(3).Name = "Mic and Phone"
        ev_pair(3).Value = "3"

        ' misc bit 8 means mic and misc2 bit 1 means phone; together they pick the entry, e.g.
        ' misc 8 with misc2 0 gives index 1, "Mic Only", and both bits set give 3.
        If (EV.misc And 8) Then

            If (EV.misc2 And 1) Then
                vcenableindex = 3
            Else
                vcenableindex = 1
            End If
        Else
            If (EV.misc2 And 1) Then
                vcenableindex = 2
            Else
                vcenableindex = 0
            End If
        End If

        V.Append(HTML_StartCell("", 2, 0, False, 0))
        V.Append(FormDropDown("Voice Command Enable:", "vcenable", ev_pair, 4, vcenableindex, False, False))
        V.Append("</td>")

        V.Append(HTML_StartCell("", 2, 0, False, 0))
        ' The confirm box mirrors misc2 bit 2.
        V.Append(FormCheckBox("Confirm Voice Command", "vconfirm", "ON", (EV.misc2 And 2) <> 0, False))

        ' Without a phone application, or with no lines and gEvDTMF off, the DTMF code goes into a
        ' hidden field so that posting the form keeps it.
        If gPhoneApp Is Nothing Then
            V.Append(AddHidden("dtmf", EV.dtmf))
            V.Append("</td>")
            V.Append("</tr>" & vbCrLf & vbCrLf)
        Else
            If (gPhoneApp.NumLines > 0 Or gEvDTMF) Then
                V.Append("</td>")
                V.Append("</tr>" & vbCrLf & vbCrLf)
                V.Append("<tr>")
                V.Append(HTML_StartCell("", 2, 0, True, 0))
                V.Append("DTMF Trigger (at least 2 digits):")
                V.Append("</td>")

                V.Append(HTML_StartCell("", 2, 0, False, 0))
                V.Append(FormTextBox("", "dtmf", EV.dtmf, 6))
                V.Append("</td>")
                V.Append("</tr>" & vbCrLf & vbCrLf)
            Else
                V.Append(AddHidden("dtmf", EV.dtmf))
                V.Append("</td>")
                V.Append("</tr>" & vbCrLf & vbCrLf)
            End If

        End If

        V.Append("</tr>" & vbCrLf)

        anz_list = gGroupsList.Count
        ' Slot 0 stays blank for "no group"; real groups fill from slot 1, skipping "All Groups"
        ' and "Not Grouped".
        ReDim ev_pair(anz_list)


        ev_pair(0).Name = ""
        ev_pair(0).Value = ""
        evnamecount = 1
        tempevname = ""
        For Each de In gGroupsList
            tempevname = de.Value
            If tempevname <> "All Groups" And tempevname <> "Not Grouped" Then
                ev_pair(evnamecount).Name = tempevname
                ev_pair(evnamecount).Value = tempevname
                evnamecount += 1
            End If
        Next

        Dim coun As Integer
        Dim indexev As Integer
        Dim done As Boolean
        Dim new_group_name As String

        indexev = 0
        done = False

        new_group_name = ""
        ' The search covers slots 0 through anz_list-1. A group not found leaves the drop-down on
        ' the blank entry and puts the name in the New Group box instead. Example: groups "All
        ' Groups", "Not Grouped" and "Lights" give slots "" and "Lights"; a group "Garage" then
        ' shows the blank entry plus "Garage".
        For coun = 0 To anz_list - 1
            If ev_pair(coun).Name = EV.group Then
                indexev = coun
                done = True
                Exit For
            End If
        Next

        If done = False Then
            new_group_name = EV.group
        End If

        V.Append("<tr>")
        V.Append(HTML_StartCell("", 2, 0, False, 0))
        V.Append(FormDropDown("Group:", "group_name", ev_pair, anz_list - 1, indexev, False, False))
        V.Append("</td>")

        V.Append(HTML_StartCell("", 4, 0, False, 0))
        V.Append(FormTextBox("New Group:", "new_group", new_group_name, 32))

        V.Append("</td>")
        V.Append("</tr>" & vbCrLf)

        V.Append("<tr>")
        V.Append(HTML_StartCell("", 6, 0, False, 0))
        V.Append("&nbsp;")
        V.Append("</td>")
        V.Append("</tr>" & vbCrLf)

        V.Append("</table>" & vbCrLf)
        V.Append("<FIELDSET style=""WIDTH: 400px""><LEGEND>Options</LEGEND><blockquote>")


        ' Each option box mirrors one flag bit: misc 32, 2048, 16384 and 16, then misc2 128 and
        ' 256.
        V.Append(FormCheckBox("Disable Automatic Event Triggering", "disable", "ON", (EV.misc And 32) <> 0, False) & "<br>" & vbCrLf)
        V.Append(FormCheckBox("Web guests can trigger this event?", "guest_trigger", "ON", (EV.misc And 2048) <> 0, False) & "<br>" & vbCrLf)
        V.Append(FormCheckBox("Do Not Log This Event", "no_log", "ON", (EV.misc And 16384) <> 0, False) & "<br>" & vbCrLf)
        V.Append(FormCheckBox("Delete Event After Trigger", "delete_after", "ON", (EV.misc And 16) <> 0, False) & "<br>" & vbCrLf)
        V.Append(FormCheckBox("Include in Power Fail Recovery", "include_powerfail", "ON", (EV.misc2 And 128) <> 0, False) & "<br>" & vbCrLf)
        V.Append(FormCheckBox("Priority event (does not queue)", "priority_event", "ON", (EV.misc2 And 256) <> 0, False) & "<br>" & vbCrLf)
        V.Append("<br>" & vbCrLf & vbCrLf)


        V.Append("Cannot&nbsp;Retrigger&nbsp;For:&nbsp;")
        V.Append(Global_Utils.FormTextBox("", "retrigger_delay", EV.retrigger_delay.ToString, 2))

        V.Append("&nbsp;(Seconds)" & vbCrLf)
        V.Append("<br>" & vbCrLf & vbCrLf)
        V.Append("</blockquote></fieldset><br><br>")
        V.Append(AddHidden("Submit", "Submit Changes"))
        V.Append(FormGraphicInputButton("update", "/images/BravoBex/button_save.gif", "xxSubmit Changes", "Update Event Property Changes", ""))

        V.Append(Global_Utils.FormGraphicInputButton("del_event", "/images/BravoBex/button_delete.gif", "Delete Event", "Delete this Event", ""))
        V.Append(Global_Utils.FormGraphicInputButton("cancel", "/images/BravoBex/button_cancel_bg.gif", "Cancel", "Cancel Editing", ""))

        V.Append("<br>" & vbCrLf)

        ' Hidden fields carry the event number (0 for a new event) and the rewritten link back
        ' with the post.
        V.Append(AddHidden("eventreference", evnum.ToString))
        V.Append(AddHidden("ref_page", lnk))


        V.Append("</form>" & vbCrLf)
        V.Append(PageFooter(False))

        ModEditEventName = V.ToString
    End Function

End Module
