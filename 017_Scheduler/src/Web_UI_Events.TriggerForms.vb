' Builds the HTML form fragments for the trigger-editing page, with one function for each trigger
' kind: plug-in, email received, recurring, device status change, sunrise and sunset. Each
' function starts a StringBuilder with a bold heading, then appends controls from shared helpers
' such as FormTextBox, FormDropDown, FormCheckBox and AddHidden, pre-filling them from the event
' passed in, and returns the markup. The plug-in form does the most work: it parses the plug-in's
' trigger declarations and the event's saved parameter string, then emits numbered param= fields
' in declaration order. Every function runs under On Error Resume Next, so a failing step is
' skipped and the rest of the markup is still built.
#Region "Imports"
Imports System.Text
#End Region

Partial Module Web_UI_Events

    ''' <summary>
    ''' Renders the controls for the trigger named selected_trigger. Other triggers in the
    ''' declaration string are parsed but produce no output.
    ''' </summary>
    Friend Function TriggerFormPlugin(ByRef ev As Classes.EventClass, ByVal selected_trigger As String) As String
        Dim sb As New StringBuilder

        Dim i, ii As Integer
        Dim on_pos As Integer
        Dim width, lsel As Short
        Dim devparm As Integer
        ' t indexes selected_parms and advances once per input control of the selected trigger, so
        ' its field number is t - 2.
        Dim c, t, idx, last As Short
        Dim caption, stuff, err_string, current As String
        ' Name/value list built for a drop-down control.
        Dim p() As Global_Enums.pair
        Dim a As Object
        Dim parts As Object
        Dim temps() As String

        Dim selected_parms() As String

        ' Set when the previous control asked to stay on its line, and passed to the next control
        ' builder so that control joins the same line.
        Dim no_new_line As Boolean
        Dim def_checked As Boolean
        Dim parms As New Global_Enums.CONTROL_PARMS


        caption = ""
        stuff = ""
        err_string = ""
        current = ""
        Dim last_trigger As String = ""

        ' Any error, such as an index past the end of temps or selected_parms, skips that one
        ' statement, and rendering carries on with the next one.
        On Error Resume Next
        sb.Append("<b>Edit Plug-In Specific Trigger</b>" & vbCrLf)
        sb.Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

        ' The result holds trigger declarations separated by Chr(1). Each declaration holds parts
        ' separated by vbCr, and each part holds fields separated by vbTab.
        stuff = gHSPI.GetAllTriggers(ev.pi_trigger)

        If stuff <> "" Then
            'divide them
            t = 2 'first two values are plugin name and trigger name
            ' t is set once, outside this loop, so the parameter numbering for the selected
            ' trigger starts at 0.
            a = Split(stuff, Chr(1))
            For i = 0 To UBound(a)
                parts = Split(a(i), vbCr) 'first entry is trig:plugin
                'check out currently selected trigger, for each parameter we must parse it for the number of parameter
                '   options and all controls in those options
                If ev.pi_trigger = "" Then
                    ' With no saved trigger, this makes an array of empty entries, so the "=
                    ' Nothing" tests below fall back to the declared defaults.
                    ReDim selected_parms(UBound(parts) + 1)
                Else
                    ' The saved trigger is split on Chr(2). Entries 0 and 1 are plugin and trigger
                    ' name, so saved values start at index 2, matching the starting value of t.
                    selected_parms = Split(ev.pi_trigger, Chr(2))
                End If
                For ii = 0 To UBound(parts)
                    ' Fields used below are 2 for the control type, 3 for flags and attributes, 4
                    ' for the caption and 5 onward for the default value or list options.
                    temps = Split(parts(ii), vbTab) 'get the component parts out of the trigger declaration string
                    If ii = 0 Then
                        current = temps(0) 'plugin name
                        ' last_trigger is set only on the first part and carries over to the later
                        ' parts of the same declaration, which is how those parts are matched to
                        ' selected_trigger.
                        last_trigger = temps(1) 'last trigger name
                        If last_trigger = selected_trigger Then 'this is the one we are working with
                            Dim err_str As String
                            ' The plug-in checks the current saved trigger, and any message it
                            ' returns is shown in red above the controls.
                            err_str = gHSPI.ValidateTriggerUI(current, ev.pi_trigger)
                            If err_str <> "" Then
                                sb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>" & err_str & "</b></font><br>" & vbCrLf)
                            End If
                            ' Hidden fields that carry the trigger and plugin names back with the
                            ' posted form.
                            sb.Append(AddHidden("trig_name", last_trigger))
                            sb.Append(AddHidden("plugin_name", current))
                        End If
                    End If
                    ' The first part of the declaration also goes through this block, so its type
                    ' and attribute fields are rendered like those of every other part.
                    If last_trigger = selected_trigger Then 'process if item is for currently selected trigger
                        'figure out option sets and controls in those option sets, and add more vbTabs
                        If Len(temps(3)) > 1 AndAlso InStr(temps(3), "\") > 0 Then
                            ' A backslash in field 3 means the numeric flags come before it and
                            ' the layout attributes follow. For example "4\..." gives devparm 4,
                            ' and the whole field goes to ParseAttributes.
                            devparm = Val(Left(temps(3), InStr(temps(3), "\") - 1))
                            parms = ParseAttributes(temps(3))
                        Else
                            ' A plain number is only flags, so parms is reset to defaults here.
                            ' Without the reset, a previous control's attributes would carry over.
                            devparm = Val(temps(3))
                            With parms
                                .caption = "" 'command label
                                .Multiline = 1 'to show entire text string
                                .NoNewLine = False 'put output on new line
                                .password = False 'password item
                                .Sorted = True 'for a list drop down, is to be sorted
                                .Visible = True 'For Strings/Numbers
                                .width = -1 'for setting max chars allowed
                                .ListIndex = -1 ' for setting list default
                            End With
                        End If

                        ' Control types are 1 for a drop-down, 2 for an edit box, 3 for a check
                        ' box and 5 for a label. Labels do not advance t, so they take no
                        ' saved-value slot and no param number.
                        Select Case temps(2)
                            Case 1 'Drop down list box
                                c = 0
                                If parms.ListIndex <> -1 Then
                                    lsel = parms.ListIndex
                                Else
                                    lsel = 0
                                End If
                                ' The options are fields 5 to UBound. With UBound(temps) = 7 there
                                ' are three options in p(0) to p(2), and p gets four slots.
                                ReDim p(UBound(temps) - 4) 'first four entries, type, name, parmcnt, names
                                For idx = 5 To UBound(temps)
                                    If temps(idx) Is Nothing Then temps(idx) = ""

                                    ' An option holding Chr(5) is split by MidString into a
                                    ' display name (piece 1) and a submitted value (piece 2).
                                    ' Otherwise the text serves as both.
                                    If temps(idx).Contains(Chr(5)) Then
                                        p(c).Name = MidString(temps(idx), 1, Chr(5))
                                        p(c).Value = MidString(temps(idx), 2, Chr(5))

                                        ' A saved value that equals an option's value overrides
                                        ' the ListIndex default, so the previous choice is
                                        ' reselected.
                                        If p(c).Value = selected_parms(t) Then lsel = c 'found last one selected -- set the list default to this one
                                    Else
                                        p(c).Name = temps(idx)
                                        p(c).Value = temps(idx)

                                        If temps(idx) = selected_parms(t) Then lsel = c 'found last one selected -- set the list default to this one
                                    End If
                                    c += 1
                                Next idx

                                width = 1
                                If parms.Visible = True Then
                                    last = UBound(temps) - 4
                                    sb.Append(FormDropDownEx(temps(4), "param=" & Trim(Str(t - 2)), p, last, lsel, parms.OnChange, parms.Multiline, no_new_line, parms.NoNewLine, parms.ExpandColumns))
                                Else
                                    ' A hidden list posts the saved value back unchanged under the
                                    ' same param name.
                                    sb.Append(AddHidden("param=" & Trim(Str(t - 2)), selected_parms(t)))
                                End If

                                ' NoNewLine leaves the row open for the next control. Otherwise a
                                ' line break ends it and the flag is cleared.
                                If parms.NoNewLine = True Then
                                    no_new_line = True
                                Else
                                    sb.Append("<br>")
                                    no_new_line = False
                                End If
                                t += 1

                            Case 3 'Check box 'only works in pairs
                                ' With no saved value, the box starts checked when the default
                                ' field contains "on" in any letter case, such as "ON".
                                If selected_parms(t) = Nothing Then
                                    on_pos = InStr(LCase(temps(5)), "on")
                                    If InStr(LCase(temps(5)), "on") > 0 Then def_checked = True Else def_checked = False
                                Else
                                    ' A saved value of 1 means checked. Any other saved value
                                    ' means unchecked.
                                    If selected_parms(t) = 1 Then def_checked = True Else def_checked = False
                                End If

                                ' A browser does not post an unchecked box, so this hidden
                                ' default=N field with value 0 still reaches the server for
                                ' parameter N.
                                sb.Append(AddHidden("default=" & Trim(Str(t - 2)), "0"))
                                If parms.Visible = True Then
                                    sb.Append(FormCheckBoxEx(temps(4), "param=" & Trim(Str(t - 2)), "1", def_checked, no_new_line, parms.NoNewLine, parms.ExpandColumns))
                                Else
                                    ' The hidden form posts 1 or 0, the same values the visible
                                    ' check box would submit.
                                    sb.Append(AddHidden("param=" & Trim(Str(t - 2)), If(def_checked, "1", "0"))) 'pass value down we are not to be seen/changed
                                End If
                                If parms.NoNewLine = True Then
                                    no_new_line = True
                                Else
                                    sb.Append("<br>")
                                    no_new_line = False
                                End If

                                t = t + 1 'advance to next type entry, increment t by 1
                            Case 2 'Edit Box
                                ' A width of -1 means none was given in the attributes, so 64 is
                                ' used.
                                If parms.width <> -1 Then
                                    width = parms.width
                                Else
                                    width = 64
                                End If
                                ' A saved value wins over the declared default in field 5.
                                If selected_parms(t) = Nothing Then
                                    stuff = temps(5)
                                Else
                                    stuff = selected_parms(t)
                                End If

                                If parms.Visible = True Then
                                    ' Multiline 1 gives a single-line text box. Any other value
                                    ' gives a text area and passes that value on to
                                    ' FormPlugTextArea.
                                    If parms.Multiline = 1 Then
                                        sb.Append(FormTextBoxEx(temps(4), "param=" & Trim(Str(t - 2)), stuff, width, no_new_line, parms.NoNewLine, parms.password, parms.ExpandColumns))
                                    Else
                                        sb.Append(FormPlugTextArea(temps(4), "param=" & Trim(Str(t - 2)), stuff, width, parms.Multiline, no_new_line, parms.NoNewLine, parms.ExpandColumns))
                                    End If
                                Else
                                    sb.Append(AddHidden("param=" & Trim(Str(t - 2)), stuff)) 'pass value down we are not to be seen/changed
                                End If
                                If parms.NoNewLine = True Then
                                    no_new_line = True
                                Else
                                    sb.Append("<br>")
                                    no_new_line = False
                                End If
                                t = t + 1 'advance to next type entry, increment t by 1
                            Case 5 'label
                                ' The PARM_EV_SUBTITLE bit in the flags shows the label as a bold
                                ' blue subtitle.
                                If (devparm And Global_Enums.enumStatusValues.PARM_EV_SUBTITLE) <> 0 Then
                                    sb.Append("<b><font color=""#0000FF"">" & temps(4) & "</font></b>")
                                Else
                                    sb.Append(temps(4))

                                End If
                                If parms.NoNewLine = True Then
                                    no_new_line = True
                                Else
                                    sb.Append("<br>")
                                    'start a new line, and a second if this is a sub title
                                    If (devparm And Global_Enums.enumStatusValues.PARM_EV_SUBTITLE) <> 0 Then
                                        ' A subtitle gets a second break, leaving a blank line
                                        ' under it.
                                        sb.Append("<br>")
                                    End If
                                    no_new_line = False
                                End If

                        End Select

                    End If 'item is from currently selected trigger
                Next ii
            Next i
        End If

        Return sb.ToString
    End Function
    ''' <summary>
    ''' Pre-fills the sender address box from popfrom. The check box is checked when the Email_All
    ''' bit is set in misc.
    ''' </summary>
    Friend Function TriggerFormPOP(ByRef ev As Classes.EventClass) As String
        Dim sb As New StringBuilder
        On Error Resume Next
        sb.Append("<b>Edit email Received Trigger</b>")
        sb.Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
        sb.Append(FormTextBox("EMAIL received from the following address will trigger the event:", "popadd", ev.popfrom, 32))
        sb.Append("<br>" & vbCrLf)
        sb.Append(FormCheckBox("EMAIL from anyone causes trigger ", "alladd", "ON", ev.misc And Global_Enums.enumMisc.Email_All, True))
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Lays out a two-column table: minutes and seconds boxes in the first row, then the
    ''' reference-to-hour check box and an indented once-after-the-hour check box, each spanning
    ''' both columns.
    ''' </summary>
    Friend Function TriggerFormRecurring(ByVal ev As Classes.EventClass) As String
        Dim sb As New StringBuilder
        On Error Resume Next
        sb.Append("<b>Edit Recurring Trigger</b>")
        sb.Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

        ' A time that does not parse as a date is replaced with the current time of day.
        If IsDate(ev.ev_time) = False Then ev.ev_time = ToShortTimeString(TimeOfDay)
        sb.Append(HTML_StartTable(0, 0, 0))
        sb.Append("<tr>")
        sb.Append(HTML_StartCell("", 1, 0, False, 0))
        sb.Append(FormTextBox("Trigger every ", "mins", Trim(Str(ev.rec_mins)), 3) & "minutes")
        sb.Append("</td>")
        sb.Append(HTML_StartCell("", 1, 0, False, 0))
        sb.Append(FormTextBox("And", "secs", Trim(Str(ev.rec_secs)), 2) & "seconds")
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)
        sb.Append("<tr>")
        sb.Append(HTML_StartCell("", 2, 0, False, 0))
        sb.Append(FormCheckBox("Reference to hour ", "ref_hour", "ON", ev.misc And Global_Enums.enumMisc.Ref_Hour, True))
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)
        sb.Append("<tr>")
        sb.Append(HTML_StartCell("", 2, 0, False, 0))
        ' The once option is stored in misc2, while the reference-to-hour option is stored in
        ' misc.
        sb.Append("&nbsp;&nbsp;&nbsp;&nbsp;" & FormCheckBox("Only trigger once after the hour ", "ref_hour_once", "ON", ev.misc2 And enumMisc2.Ref_Hour_Once, True))
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)
        sb.Append("</table>" & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds a device drop-down with an "Any" entry, then a status drop-down whose position is
    ''' derived from the stored status code.
    ''' </summary>
    Friend Function TriggerFormStatusChange(ByVal ev As Classes.EventClass) As String
        Dim sb As New StringBuilder
        Dim sel As Integer
        Dim dv As clsDeviceEnumeration
        Dim p() As Global_Enums.pair
        Dim dev As Classes.DeviceClass = Nothing

        On Error Resume Next

        sb.Append("<b>Edit Device Status Change Trigger</b>")
        sb.Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

        ' Entry 0 is "Any" with no value. Devices are appended after it, and cnt is the next free
        ' slot.
        ReDim p(0)
        p(0).Name = "Any"
        Dim cnt As Integer = 1

        If DeviceListSL.Count <> 0 Then
            dv = DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator, 0)
            Do While dv.Finished = False
                dev = dv.GetNext
                If dev Is Nothing Then Continue Do
                ' Devices with bit 131072 set in misc are left out of the list.
                If (dev.misc And 131072) = 131072 Then Continue Do
                ReDim Preserve p(cnt)
                p(cnt).Name = DeviceName(dev)
                p(cnt).Value = dev.ref.ToString

                cnt += 1
            Loop
        End If
        ' Sorting can move "Any" away from index 0, so the search below checks names as well as
        ' values.
        SortAscending(p)

        ' The search starts at index 1. sel stays 0 when no device value equals ev_trig_hc, and
        ' also when no "Any" entry is found at index 1 or above while ev_trig_hc is 0.
        For i As Integer = 1 To UBound(p)

            If ev.ev_trig_hc = p(i).Value Then
                sel = i
                Exit For
            Else
                If ev.ev_trig_hc = 0 And (p(i).Name = "Any") Then
                    sel = i
                    Exit For
                End If
            End If

        Next

        sb.Append(FormDropDown("Device: ", "device_ref", p, UBound(p) + 1, sel, True, False))
        sb.Append(vbCrLf & "<br>" & vbCrLf & vbCrLf)


        ' Eight statuses fill p(0) to p(7) and the count passed is 8. Each Value is the stored
        ' status code.
        ReDim p(8)
        p(0).Name = "Changed to On"
        p(0).Value = "2"
        p(1).Name = "Changed to Off"
        p(1).Value = "3"
        p(2).Name = "Changed to Dim (or level change)"
        p(2).Value = "4"
        p(3).Name = "Changed to Any Status"
        p(3).Value = "18"
        p(4).Name = "Set On"
        p(4).Value = "21"
        p(5).Name = "Set Off"
        p(5).Value = "22"
        p(6).Name = "Set Any Status"
        p(6).Value = "23"
        p(7).Name = "Changed to Unknown"
        p(7).Value = "17"


        ' Codes are mapped to list position plus 2. For example 18 gives sel 5, and 5 - 2 = 3
        ' selects "Changed to Any Status". Codes 2, 3 and 4 pass through, giving positions 0, 1
        ' and 2.
        If CInt(ev.ev_trig_dc) = 18 Then
            sel = 5
        ElseIf CInt(ev.ev_trig_dc) = 21 Then
            sel = 6
        ElseIf CInt(ev.ev_trig_dc) = 22 Then
            sel = 7
        ElseIf CInt(ev.ev_trig_dc) = 23 Then
            sel = 8
        ElseIf CInt(ev.ev_trig_dc) = 17 Then
            sel = 9
        Else
            ' Any code not listed above passes through unchanged, so the selected position is that
            ' code minus 2.
            sel = CInt(ev.ev_trig_dc)
        End If
        sb.Append(FormDropDown("Status: ", "status", p, 8, sel - 2, True, False))
        sb.Append(vbCrLf & "<br>" & vbCrLf & vbCrLf)


        Return sb.ToString
    End Function

    ''' <summary>
    ''' Offers hour (0 to 12) and minute (0 to 59) drop-downs plus before and after radio buttons,
    ''' pre-selected from ev_offset and ev_offset_before.
    ''' </summary>
    Friend Function TriggerFormSunrise(ByRef ev As Classes.EventClass) As String
        Dim sb As New StringBuilder
        Dim i As Integer

        On Error Resume Next
        sb.Append("<b>Edit Sunrise Trigger</b>")
        sb.Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

        ' A bare ":" offset is normalized to "0:00" so that DatePart can read an hour and a minute
        ' from it.
        If ev.ev_offset = ":" Then ev.ev_offset = "0:00"

        ' Thirteen hour options fill p(0) to p(12). Each value equals its index, so the hour from
        ' DatePart can serve as the selected index. For example "1:30" selects hour 1.
        Dim p(13) As Global_Enums.pair
        '*************************************************** sunrise offset
        For i = 0 To 12
            p(i).Name = CStr(i)
            p(i).Value = CStr(i)
        Next

        sb.Append(HTML_StartTable(0, 0, 0))
        sb.Append("<tr>")
        sb.Append(FormDropDownEx("Offset Hour(s):", "OffsetHour", p, 13, DatePart(Microsoft.VisualBasic.DateInterval.Hour, ev.ev_offset), True, 1, True, True, 0))

        ' Sixty minute options. With "1:30" the minute part 30 selects index 30.
        ReDim p(60)
        For i = 0 To 59
            p(i).Name = CStr(i)
            p(i).Value = CStr(i)
        Next

        sb.Append(FormDropDownEx("Offset Minute(s):", "OffsetMinute", p, 60, DatePart(Microsoft.VisualBasic.DateInterval.Minute, ev.ev_offset), True, 1, True, True, 0))
        sb.Append("</tr>" & vbCrLf)
        sb.Append("</table>" & vbCrLf)
        sb.Append("<br>" & vbCrLf)
        ' Both radios share the name off_type, so only one is posted. Before is checked when
        ' ev_offset_before is true, otherwise After.
        sb.Append(FormRadio("Before ", "off_type", "before", ev.ev_offset_before, True))
        sb.Append(FormRadio("After ", "off_type", "after", Not ev.ev_offset_before, True))
        sb.Append(vbCrLf & "<br>" & vbCrLf & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the same offset controls and field names as the sunrise form, under a sunset heading.
    ''' </summary>
    Friend Function TriggerFormSunset(ByRef ev As Classes.EventClass) As String
        Dim sb As New StringBuilder
        Dim i As Integer
        Dim offset_negative As Boolean

        On Error Resume Next
        sb.Append("<b>Edit Sunset Trigger</b>")
        sb.Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
        offset_negative = False


        ' A bare ":" offset becomes "0:00" so that DatePart can read the hour and minute below.
        If ev.ev_offset = ":" Then ev.ev_offset = "0:00"

        ' Hour values equal their index, 0 to 12, so DatePart's hour selects the matching entry.
        Dim p(13) As Global_Enums.pair
        '*************************************************** sunset offset
        For i = 0 To 12
            p(i).Name = CStr(i)
            p(i).Value = CStr(i)
        Next

        sb.Append(HTML_StartTable(0, 0, 0))
        sb.Append("<tr>")
        sb.Append(FormDropDownEx("Offset Hour(s):", "OffsetHour", p, 13, DatePart(Microsoft.VisualBasic.DateInterval.Hour, ev.ev_offset), True, 1, True, True, 0))

        ReDim p(60)
        For i = 0 To 59
            p(i).Name = CStr(i)
            p(i).Value = CStr(i)
        Next

        sb.Append(FormDropDownEx("Offset Minute(s):", "OffsetMinute", p, 60, DatePart(Microsoft.VisualBasic.DateInterval.Minute, ev.ev_offset), True, 1, True, True, 0))
        sb.Append("</tr>" & vbCrLf)
        sb.Append("</table>" & vbCrLf)
        sb.Append("<br>" & vbCrLf)
        ' The off_type radios record whether the offset falls before or after sunset.
        sb.Append(FormRadio("Before ", "off_type", "before", ev.ev_offset_before, True))
        sb.Append(FormRadio("After ", "off_type", "after", Not ev.ev_offset_before, True))
        sb.Append(vbCrLf & "<br>" & vbCrLf & vbCrLf)

        Return sb.ToString
    End Function

End Module
