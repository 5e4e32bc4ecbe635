' Builds HTML form fragments for editing three kinds of event trigger: a time-of-day trigger with
' an optional date list, a device value-change trigger, and an X10 received-command trigger. Each
' function appends markup to a StringBuilder through the shared helpers (HTML_StartTable,
' HTML_StartCell, FormDropDown, FormDropDownEx, FormTextBox) and returns the finished string.
' Preselected options come from fields of the passed EventClass, and some fields (ev_time,
' ev_trig_dc, ev_trig_hc) are normalized before rendering when they are invalid. All three
' functions use On Error Resume Next, so a failing step is skipped and the rest of the markup is
' still produced.
#Region "Imports"
Option Strict Off
Option Explicit On

Imports System.Text
Imports Scheduler.Classes

#End Region

Partial Module Web_UI_Events

    ''' <summary>
    ''' Renders hour, minute and, in 12-hour mode, AM/PM drop-downs preselected from ev.ev_time,
    ''' then a calendar popup link and a text box holding ev.ev_date.
    ''' </summary>
    Friend Function TriggerFormTime(ByVal ev As EventClass) As String
        Dim sOut As New System.Text.StringBuilder
        Dim l As Integer
        Dim ampm As Integer
        Dim hour As Integer

        ' Any failing statement, such as a CDate on unparseable input, is skipped and output
        ' continues, so the returned HTML can be partial.
        On Error Resume Next

        sOut.Append("<b>Edit Time Trigger</b>")
        sOut.Append(vbCrLf)
        sOut.Append("<br>")
        sOut.Append(vbCrLf)
        sOut.Append("<br>")
        sOut.Append(vbCrLf)
        sOut.Append(vbCrLf)

        Dim drop_values() As pair


        ' Replacing an unparseable ev_time with the current time lets the CDate calls below
        ' succeed.
        If Not IsDate(ev.ev_time) Then ev.ev_time = TimeOfDay.ToLongTimeString


        ' ReDim(24) gives 25 slots, but only 24 (24-hour) or 12 (12-hour) are filled, and the
        ' count passed to FormDropDownEx matches the filled entries.
        ReDim drop_values(24)
        If Use24HourClock() Then
            For l = 0 To 23
                drop_values(l).Name = CStr(l)
                drop_values(l).Value = CStr(l)
            Next
        Else
            ' In 12-hour mode, hour l is stored at index l-1, so index 0 is "1" and index 11 is
            ' "12".
            For l = 1 To 12
                drop_values(l - 1).Name = CStr(l)
                drop_values(l - 1).Value = CStr(l)
            Next
        End If

        sOut.Append(HTML_StartTable(0, 0, 0) & vbCrLf)

        sOut.Append("<tr>" & vbCrLf)


        hour = DatePart(DateInterval.Hour, CDate(ev.ev_time))

        If Use24HourClock() Then
            sOut.Append(FormDropDownEx("Hour:", "TimeHour", drop_values, 24, hour, False, 1, True, True, 0) & vbCrLf)
        Else
            ' Converts a 0-23 hour to the 12-hour list index. For example, 13 becomes 1, which is
            ' index 0. Midnight (0) and noon (12) both become 12, which is index 11. In 24-hour
            ' mode the hour is the index directly.
            If hour > 12 Then
                hour = hour - 12
            End If
            If hour = 0 Then
                hour = 12
            End If
            sOut.Append(FormDropDownEx("Hour:", "TimeHour", drop_values, 12, (hour - 1), False, 1, True, True, 0) & vbCrLf)
        End If


        ' 61 slots with 60 filled, so the index equals the minute. Minutes below 10 are
        ' zero-padded, so 5 shows as "05".
        ReDim drop_values(60)
        For l = 0 To 59
            If l < 10 Then
                drop_values(l).Name = "0" & CStr(l)
                drop_values(l).Value = "0" & CStr(l)
            Else
                drop_values(l).Name = CStr(l)
                drop_values(l).Value = CStr(l)
            End If
        Next

        sOut.Append(FormDropDownEx("Minute:", "TimeMinute", drop_values, 60, DatePart(DateInterval.Minute, CDate(ev.ev_time)), False, 1, True, True, 0) & vbCrLf)


        If Not Use24HourClock() Then

            ReDim drop_values(2)
            drop_values(0).Name = "AM"
            drop_values(0).Value = "AM"
            drop_values(1).Name = "PM"
            drop_values(1).Value = "PM"

            ' Hour 12 counts as PM (index 1), so 12:30 pairs hour 12 with PM.
            If DatePart(DateInterval.Hour, CDate(ev.ev_time)) < 12 Then
                ampm = 0
            Else
                ampm = 1
            End If

            sOut.Append(FormDropDownEx("AM/PM:", "TimeAMPM", drop_values, 2, ampm, False, 1, True, True, 0) & vbCrLf)

        End If

        sOut.Append("</tr>" & vbCrLf)
        sOut.Append("</table>" & vbCrLf & vbCrLf)
        sOut.Append("<br>" & vbCrLf & vbCrLf)

        ' now we list valid event dates
        sOut.Append("Enter a date, or multiple dates separated by a comma. ie: " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
        sOut.Append("<i> (Leave blank for any date)</i>" & vbCrLf)
        sOut.Append("<br>" & vbCrLf & vbCrLf)

        ' javascript to popup calendar
        sOut.Append("Click the calendar icon to select multiple dates using a calendar.  " _
        & "Use M, D, or Y to wildcard the month, day, or year respectively. ie: 12/25/Y for every December 25th." & vbCrLf)
        sOut.Append("<br>" & vbCrLf & vbCrLf)

        ' The popup passes the event's evref to the calendar page. The event name is HTML-encoded
        ' because it is placed inside the alt attribute.
        sOut.Append("<a onClick=""window.open('/HS_Calendar.aspx?EvRef=" & ev.evref.ToString & "','_blank','width=300,height=300,location=no,menubar=no,resizable=yes,scrollbars=no,status=no,titlebar=yes,toolbar=no');"" href=""javascript://""><img src=""/images/BravoBex/calendar.gif"" alt=""Edit calendar dates for event " & System.Web.HttpUtility.HtmlEncode(ev.Name) & """ border=""0""></a> (WARNING: Using the calendar replaces dates already in the date list box below.)")

        sOut.Append("<br>" & vbCrLf)


        ' The date list is shown exactly as stored in ev_date, as a comma-separated list of dates
        ' or wildcard patterns.
        sOut.Append(FormTextBox("", "date", ev.ev_date, 80))

        Return sOut.ToString

    End Function



    ''' <summary>
    ''' Builds the HTML used to display drop down sets of devices that
    ''' can be used to trigger an event.
    ''' </summary>
    Friend Function TriggerFormValueChange(ByRef ev As EventClass, ByVal lnk As String) As String
        ' Renders a device drop-down and then either the device's own named values or a generic
        ' comparison operator with a free-text value. Fields of ev may be rewritten, and because
        ' ev is ByRef the caller sees those changes.
        Dim sOut As New StringBuilder
        Dim dv() As String
        Dim sTemp As String, sValue As String
        Dim dropvalues() As pair
        Dim dct As clsDeviceEnumeration
        Dim d_id As String = ""
        Dim device As DeviceClass = Nothing
        Dim counter, selected_value, l As Integer


        On Error Resume Next

#Region " Construct the form to edit a device trigger "
        sOut.Append("<b>Edit Device Value Change Trigger</b>")
        sOut.Append(vbCrLf)
        sOut.Append("<br>")
        sOut.Append(vbCrLf)
        sOut.Append("<br>")
        sOut.Append(vbCrLf)
        sOut.Append(vbCrLf)

        sOut.Append("<p>")


        ' Entry 0 is "Any", with no Value assigned. Each device found is appended at index count,
        ' growing the array one slot at a time.
        Dim drop_values(0) As pair
        Dim count As Integer = 1

        'every device in a drop down
        drop_values(0).Name = "Any"
        'build drop values array
        If DeviceListSL.Count = 0 Then
            'do nothing
        Else
            ' Walks every device through the enumerator and skips Nothing entries. Each device
            ' adds its display name as the label and its ref as the value.
            dct = DV_Request(DeviceList_Request.Get_Enumerator, 0)
            Do While Not dct.Finished
                device = dct.GetNext
                If device Is Nothing Then Continue Do
                ReDim Preserve drop_values(count)

                drop_values(count).Name = DeviceName(device)
                drop_values(count).Value = device.ref.ToString
                count += 1
            Loop
        End If
        ' After sorting, entry positions can change, so the selection loops below find entries by
        ' Name or Value rather than by a fixed index.
        SortAscending(drop_values)

#Region "Selecting the device"
        'check to see if we already have a device set
        If ev.ev_trig_hc = "0" Then
            For counter = 1 To UBound(drop_values)
                If drop_values(counter).Name = "Any" Then
                    selected_value = counter
                    d_id = ev.ev_trig_hc
                    Exit For
                End If
            Next
        Else
            For counter = 0 To UBound(drop_values)
                If ev.ev_trig_hc = drop_values(counter).Value Then
                    selected_value = counter
                    d_id = ev.ev_trig_hc
                    Exit For
                End If
            Next
        End If
#End Region

#Region "Setup the device"
        ' Devices are keyed as "K" plus the ref. When the lookup finds nothing, a new DeviceClass
        ' stands in so the member access below does not hit Nothing.
        device = DeviceListSL.Item("K" & Trim(d_id))
        If device Is Nothing Then
            device = New DeviceClass(Nothing)
        End If
#End Region

        sOut.Append(FormDropDown("Device: ", "device_ref", drop_values, UBound(drop_values) + 1, selected_value, True, False))
        sOut.Append(vbCrLf)
        sOut.Append("<br>")
        sOut.Append(vbCrLf)
        sOut.Append(vbCrLf)

        'next, build a list of values to guarantee we have values
        sTemp = ""
        sValue = ""   'has to set up here as well anyway
        ' A device with a values list gets a drop-down of those values. Otherwise the Else branch
        ' offers comparison operators with a typed value.
        If device.values <> "" Then
            ' Entries are separated by Chr(1) and fields within an entry by Chr(2). MidString with
            ' positions 1 and 2 supplies the label and the value. A label of "any value" in any
            ' case forces the value to "Any Value".
            dv = Split(device.values, Chr(1))

            ReDim dropvalues(UBound(dv))
            For l = 0 To UBound(dv)
                'these are set the old fashioned way now
                sTemp = MidString(dv(l), 1, Chr(2))
                If LCase(sTemp) = "any value" Then
                    sValue = "Any Value"
                Else
                    sValue = MidString(dv(l), 2, Chr(2))
                End If
                'handles a version prior to 1.20's error.  This fixes it.
                If Mid(sTemp, 1, 1) = "~" Then
                    sTemp = Mid(sTemp, 2)
                End If

                'build drop values, but can we know the default value?
                dropvalues(l).Name = sTemp
                dropvalues(l).Value = sValue

                'for determining the current value
                If sValue = "Any Value" And CInt(ev.ev_trig_dc) = 4 Then selected_value = CInt(l)
                If sValue = ev.ev_time And CInt(ev.ev_trig_dc) <> 4 Then selected_value = CInt(l)
                If sValue = "Any Value" And ev.ev_time = "-999" Then selected_value = CInt(l)

            Next
            ' The change-type values 0, 2 and 5 line up with the ev_trig_dc cases below. Type 2
            ' preselects index 1 ("for at Least"), type 5 preselects index 2 ("for exactly"), and
            ' every other type preselects index 0 ("Becomes ").
            Dim drop_changes(2) As pair
            drop_changes(0).Name = "Becomes "
            drop_changes(0).Value = "0"
            drop_changes(1).Name = "for at Least"
            drop_changes(1).Value = "2"
            drop_changes(2).Name = " for exactly "
            drop_changes(2).Value = "5"

            sOut.Append("<br>")
            sOut.Append(vbCrLf)
            sOut.Append(vbCrLf)

            sOut.Append(HTML_StartTableAlign(0, 0, 50, 2) & vbCrLf)

            sOut.Append("<tr>" & vbCrLf)
            ' Types 2 and 5 put the value first, then the change type, then a duration box. The
            ' default layout puts the change type first, shows no duration box, and resets
            ' ev_trig_dc to "0".
            Select Case CInt(ev.ev_trig_dc)
                Case 2
                    sOut.Append(HTML_StartCell("", 1, 0, True, 0) & "Has been ")
                    sOut.Append(FormDropDown("&nbsp;", "value_change", dropvalues, UBound(dv) + 1, selected_value, True, False))
                    sOut.Append("</td>" & vbCrLf)
                    sOut.Append(HTML_StartCell("", 1, 0, True, 0) & "&nbsp;")
                    sOut.Append(FormDropDown("&nbsp;", "value_change_type", drop_changes, 3, 1, True, False))
                    sOut.Append("</td>" & vbCrLf)
                    sOut.Append(HTML_StartCell("", 1, 0, True, 0) & "&nbsp;")
                    ' The stored duration in seconds is shown through SecondsToTimeString. The
                    ' label accepts either total seconds or h:mm:ss.
                    sOut.Append(FormTextBox("Time (total seconds or h:mm:ss)", "value_change_time", SecondsToTimeString(ev.dev_value_time), 7))
                    sOut.Append("</td>" & vbCrLf)

                Case 5
                    'build the form; first select for changes to what...
                    sOut.Append(HTML_StartCell("", 1, 0, True, 0) & "Has been ")
                    sOut.Append(FormDropDown("&nbsp;", "value_change", dropvalues, UBound(dv) + 1, selected_value, True, False))
                    sOut.Append("</td>" & vbCrLf)
                    sOut.Append(HTML_StartCell("", 1, 0, True, 0) & "&nbsp;")
                    sOut.Append(FormDropDown("&nbsp;", "value_change_type", drop_changes, 3, 2, True, False))
                    sOut.Append("</td>" & vbCrLf)
                    sOut.Append(HTML_StartCell("", 1, 0, True, 0) & "&nbsp;")
                    sOut.Append(FormTextBox("Time (total seconds or h:mm:ss)", "value_change_time", SecondsToTimeString(ev.dev_value_time), 7))
                    sOut.Append("</td>" & vbCrLf)

                Case Else

                    'build the form; first select for changes to what...
                    ev.ev_trig_dc = "0"
                    sOut.Append(HTML_StartCell("", 1, 0, True, 0))
                    sOut.Append(FormDropDown("&nbsp;", "value_change_type", drop_changes, 3, 0, True, False))
                    sOut.Append("</td>" & vbCrLf)
                    sOut.Append(HTML_StartCell("", 1, 0, True, 0) & "&nbsp;")
                    'then got with the drop values from above
                    sOut.Append(FormDropDown("&nbsp;", "value_change", dropvalues, UBound(dv) + 1, selected_value, True, False))
                    sOut.Append("</td>" & vbCrLf)
                    sOut.Append(HTML_StartCell("", 1, 0, True, 0) & "&nbsp;")


                    sOut.Append("&nbsp;")


                    sOut.Append("</td>" & vbCrLf)
            End Select


            sOut.Append("</tr>" & vbCrLf & vbCrLf)
            sOut.Append("</table></div>" & vbCrLf & vbCrLf)

        Else
            ' Nine slots with eight filled, and each Value string equals its index, so ev_trig_dc
            ' can be used directly as the selected index.
            ReDim dropvalues(8)
            dropvalues(0).Name = "Equal To"
            dropvalues(0).Value = "0"
            dropvalues(1).Name = "Not Equal To"
            dropvalues(1).Value = "1"
            dropvalues(2).Name = "Greater Than"
            dropvalues(2).Value = "2"
            dropvalues(3).Name = "Less Than"
            dropvalues(3).Value = "3"
            dropvalues(4).Name = "Any Value"
            dropvalues(4).Value = "4"
            dropvalues(5).Name = "Set To"
            dropvalues(5).Value = "5"
            dropvalues(6).Name = "Set To Any"
            dropvalues(6).Value = "6"
            dropvalues(7).Name = "In The Range"
            dropvalues(7).Value = "7"

            ' Type 18 maps to index 5 ("Set To").
            If CInt(ev.ev_trig_dc) = 18 Then
                selected_value = 5 ' "Set To" is backward compatible with "Look up text value"
            Else
                selected_value = CShort(ev.ev_trig_dc)
            End If

#Region " New ranges prompt "
Dim sCommonPrompt As String = "Value: <i>(Use <b><font color=""#0000FF"">FROM...TO (ie:0...30)</b></font> for a Range)</i>"


            sOut.Append(FormDropDown("Value is: ", "status", dropvalues, 8, selected_value, True, False) & vbCrLf)
            sOut.Append(vbCrLf & "<br>" & vbCrLf & vbCrLf)

            ' A numeric value is shown as a rounded integer; for example, "12.6" displays as "13".
            ' Trim$ removes the leading space that Str adds. A non-numeric value without "..." is
            ' reset to "0" in ev. A range such as "0...30" is kept as typed.
            If IsNumeric(ev.ev_time) Then
                sOut.Append(FormTextBox(sCommonPrompt, "value_change", Trim$(Str(CInt(ev.ev_time))), 8))
            Else
                If InStr(ev.ev_time, "...") = 0 Then
                    ev.ev_time = CStr(0)
                    sOut.Append(FormTextBox(sCommonPrompt, "value_change", ev.ev_time, 8))
                Else
                    sOut.Append(FormTextBox(sCommonPrompt, "value_change", ev.ev_time, 8))
                End If
            End If
#End Region

        End If

#End Region
        Return sOut.ToString
    End Function

    ''' <summary>
    ''' Builds the HTML used to let the user choose which X10 Housecode/unit is the trigger.
    ''' Also lets the user define what the trigger command will be.
    ''' </summary>
    Friend Function TriggerFormX10(ByRef ev As EventClass) As String
        ' One 20-slot array is reused three times: for house codes A-P, for unit codes 1-16 plus
        ' "Any", and for commands 0-18. Each pass passes a count that covers only its own entries.
        Dim sOut As New StringBuilder
        Dim sDropValues() As pair
        Dim i, j As Integer


        On Error Resume Next

#Region " Construct the form to edit a device trigger "
        sOut.Append("<b>Edit X10 Received Trigger</b>")
        sOut.Append(vbCrLf)
        sOut.Append("<br>")
        sOut.Append(vbCrLf)
        sOut.Append("<br>")
        sOut.Append(vbCrLf)
        sOut.Append(vbCrLf)

        ReDim sDropValues(19)

        'first, we'll set up a drop list of all X10 state classifiers.  In HSPC these are houses A-P
        i = Asc("A")
        For j = 1 To 16
            sDropValues(j - 1).Name = Chr(i)
            sDropValues(j - 1).Value = Chr(i)
            i = i + 1
        Next

        ' An invalid house code defaults to "A" and an invalid unit code defaults to "1", so the
        ' index arithmetic below works on valid input.
        If Not CheckValidHC(ev.ev_trig_hc) Then ev.ev_trig_hc = "A"
        If Not CheckValidDC(ev.ev_trig_dc) Then ev.ev_trig_dc = "1"

        ' Subtracting 65 (the code of "A") maps the house letter to its list index, so A is 0 and
        ' P is 15.
        i = Asc(ev.ev_trig_hc) - 65
        sOut.Append(HTML_StartTable(0, 0, 0))

        sOut.Append("<tr>")

        sOut.Append(HTML_StartCell("", 1, 0, False, 0))

        sOut.Append(FormDropDown("House Code: ", "trighouse", sDropValues, 16, i, True, False) & "</td>")


        sOut.Append(HTML_StartCell("", 1, 0, False, 0))


        sOut.Append(vbCrLf & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & vbCrLf)

        sOut.Append("</td>")

        For j = 1 To 16
            ' Str gives positive numbers a leading space, so both the labels and the values here
            ' look like " 5".
            sDropValues(j - 1).Name = Str(j)
            sDropValues(j - 1).Value = Str(j)
        Next
        sDropValues(16).Name = "Any"
        sDropValues(16).Value = "17"

        ' The unit index is the unit code minus one. Code "17" ("Any") therefore selects index 16.
        i = CInt(Val(ev.ev_trig_dc) - 1)

        sOut.Append(HTML_StartCell("", 1, 0, False, 0) & FormDropDown("Unit Code: ", "trigunit", sDropValues, 17, i, True, False) & "</td>")


        sOut.Append("</tr>" & vbCrLf)

        sOut.Append("</table>" & vbCrLf)

        sOut.Append("<br>" & vbCrLf)

        ' These assignments overwrite the unit entries. Each command Value equals its index,
        ' except entry 18, whose value comes from DEVICE_COMMAND.Any_Cmd.
        sDropValues(0).Name = "All Units Off"
        sDropValues(0).Value = "0"
        sDropValues(1).Name = "All Lights On"
        sDropValues(1).Value = "1"
        sDropValues(2).Name = "On"
        sDropValues(2).Value = "2"
        sDropValues(3).Name = "Off"
        sDropValues(3).Value = "3"
        sDropValues(4).Name = "Dim"
        sDropValues(4).Value = "4"
        sDropValues(5).Name = "Bright"
        sDropValues(5).Value = "5"
        sDropValues(6).Name = "All Lights Off"
        sDropValues(6).Value = "6"
        sDropValues(7).Name = "Extended Code"
        sDropValues(7).Value = "7"
        sDropValues(8).Name = "Hail Request"
        sDropValues(8).Value = "8"
        sDropValues(9).Name = "Hail Acknowledge"
        sDropValues(9).Value = "9"
        sDropValues(10).Name = "Preset Dim 1"
        sDropValues(10).Value = "10"
        sDropValues(11).Name = "Preset Dim 2"
        sDropValues(11).Value = "11"
        sDropValues(12).Name = "Extended Data Transfer"
        sDropValues(12).Value = "12"
        sDropValues(13).Name = "Status On"
        sDropValues(13).Value = "13"
        sDropValues(14).Name = "Status Off"
        sDropValues(14).Value = "14"
        sDropValues(15).Name = "Status Request"
        sDropValues(15).Value = "15"
        sDropValues(16).Name = "Dim to Off"
        sDropValues(16).Value = "16"
        sDropValues(17).Name = "No Command"
        sDropValues(17).Value = "17"
        sDropValues(18).Name = "Any X10"
        sDropValues(18).Value = Trim$(Str(DEVICE_COMMAND.Any_Cmd))

        ' The stored command number is used directly as the list index. Values above 18 fall back
        ' to index 2 ("On").
        i = ev.ev_trig_func 'in this case, the device commands match the enumeration number of the HCs

        If i > 18 Then i = 2 ' when an error, default to show "On"

        sOut.Append(FormDropDown("Command: ", "trigcommand", sDropValues, 19, i, True, False))

        sOut.Append(vbCrLf & "<br>" & vbCrLf & vbCrLf)

#End Region
        Return sOut.ToString

    End Function

End Module
