' Builds HTML fragments for the web events editor: table rows that pair a label cell with an input
' control, and condition-editing rows for date, day/week and device conditions. Each builder
' appends to a StringBuilder and returns the string, using the shared helpers HTML_StartCell,
' FormDropDown, FormTextBox and TriggerFormCondition_EndButtons for the markup.
' DetermineModEventGoto reads the posted name/value pairs held in a StateObject to pick a target
' page letter and event reference. DeviceEventReferenceSelected checks whether an event refers to
' a given device through its conditions, its actions or its trigger fields. The condition builders
' log any exception with WriteMon and return whatever markup was built before the failure.
Imports System.Text
Imports Scheduler.Global_Utils

Partial Module Web_UI_Events

    ' Functions that deal with user interface input/output from the web 'events' GUI.

    Friend colMD As New SortedList

    ''' <summary>
    ''' Returns one table row with the label in a "tablecellactiontext" cell and the checkbox in a
    ''' second cell, so callers can stack several of these rows inside their own table. The label is
    ''' appended as given, not encoded, so it may carry markup.
    ''' </summary>
    Friend Function ActionAddCheckbox(ByVal a_label As String, ByVal a_name As String, ByVal a_checked As Boolean) As String
        Dim sb As New StringBuilder
        sb.Append("<tr>")
        '-- Cell 1: Label
        sb.Append(HTML_StartCell("tablecellactiontext", 1, 1))
        sb.Append(a_label)
        sb.Append("</td>")
        '-- Cell 2: Input
        sb.Append(HTML_StartCell("", 1, 0))
        sb.Append(FormCheckBox("", a_name, "selected", a_checked))
        sb.Append("</td>")
        '-- End row
        sb.Append("</tr>" & vbNewLine)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Same two-cell row layout as ActionAddCheckbox. The pair array, count, selected index and
    ''' submit flag are passed straight through to FormDropDown, so a_count decides how many entries
    ''' of a_pair are used.
    ''' </summary>
    Friend Function ActionAddDropList(ByVal a_label As String, ByVal a_name As String, ByVal a_pair() As pair, ByVal a_count As Integer, ByVal a_selected As Integer, ByVal a_submit As Boolean) As String
        Dim sb As New StringBuilder
        sb.Append("<tr>")
        '-- Cell 1: Label
        sb.Append(HTML_StartCell("tablecellactiontext", 1, 1))
        sb.Append(a_label)
        sb.Append("</td>")
        '-- Cell 2: Input
        sb.Append(HTML_StartCell("", 1, 0))
        sb.Append(FormDropDown("", a_name, a_pair, a_count, a_selected, a_submit))
        sb.Append("</td>")
        '-- End row
        sb.Append("</tr>" & vbNewLine)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Same two-cell row layout, with a_len passed to FormTextBox as the size of the box.
    ''' </summary>
    Friend Function ActionAddTextBox(ByVal a_label As String, ByVal a_name As String, ByVal a_value As String, ByVal a_len As Integer) As String
        Dim sb As New StringBuilder
        sb.Append("<tr>")
        '-- Cell 1: Label
        sb.Append(HTML_StartCell("tablecellactiontext", 1, 1))
        sb.Append(a_label)
        sb.Append("</td>")
        '-- Cell 2: Input
        sb.Append(HTML_StartCell("", 1, 0))
        sb.Append(FormTextBox("", a_name, a_value, a_len))
        sb.Append("</td>")
        '-- End row
        sb.Append("</tr>" & vbNewLine)
        Return sb.ToString
    End Function

    Friend Function ActionAddTextArea(ByVal a_label As String, ByVal a_name As String, ByVal a_value As String, ByVal a_rows As Integer) As String
        Dim sb As New StringBuilder
        ' A zero row count becomes 1 so the textarea always gets a visible row. Negative values
        ' are not changed.
        If a_rows = 0 Then a_rows = 1
        sb.Append("<tr>")
        '-- Cell 1: Label
        sb.Append(HTML_StartCell("tablecellactiontext", 1, 1))
        sb.Append(a_label)
        sb.Append("</td>")
        '-- Cell 2: Input
        sb.Append(HTML_StartCell("", 1, 0))
        ' The value is HTML-encoded, so text such as "a < b & c" shows literally inside the
        ' textarea. The name is inserted as given.
        sb.Append("<textarea class=""tablecellactiontext"" name=""" & a_name & """ rows=""" & a_rows.ToString & """ style=""width: 100%;"">" & System.Net.WebUtility.HtmlEncode(a_value) & "</textarea>")
        sb.Append("</td>")
        '-- End row
        sb.Append("</tr>" & vbNewLine)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Scans every posted pair. A name starting with one of the go2_ prefixes sets the page letter,
    ''' and a later match overwrites an earlier one. The pair named eventreference supplies the
    ''' reference. For example, a posted "go2_trigger..." button with eventreference "42" gives
    ''' "T42". Matching on a prefix with Left lets the button names carry extra characters after the
    ''' prefix.
    ''' </summary>
    Friend Function DetermineModEventGoto(ByRef state As StateObject) As String

        Dim i As Short
        Dim goto_ref As String = ""
        Dim goto_page As String = ""
        If state.lPairs > 0 Then
            For i = 0 To state.lPairs - 1
                If Left(state.tPair(i).Name, 14) = "go2_properties" Then
                    goto_page = "P"
                ElseIf Left(state.tPair(i).Name, 11) = "go2_trigger" Then
                    goto_page = "T"
                ElseIf Left(state.tPair(i).Name, 11) = "go2_actions" Then
                    goto_page = "A"
                ElseIf Left(state.tPair(i).Name, 13) = "go2_eventlist" Then
                    goto_page = "E"
                ElseIf state.tPair(i).Name = "eventreference" Then
                    goto_ref = state.tPair(i).Value
                End If
            Next i
        End If

        ' If either the page letter or the reference is missing, an empty string is returned, so
        ' callers can treat "" as no navigation requested.
        If goto_page = "" Or goto_ref = "" Then Return ""
        goto_page &= goto_ref
        Return goto_page

    End Function

    Friend Function DeviceEventReferenceSelected(ByRef ev As Scheduler.Classes.EventClass, ByRef dvRef As Scheduler.Classes.DeviceClass) As Boolean
        '
        ' This function determines if a specific event is associated/related to a specific DV or not.
        '
        ' This is nec. for the "LastChange" magic _DV object. ie: We don't want a change 
        ' for DV "A" to possibly trigger events for DV "B" or vice-versa.
        ' So we need to determine if Event XXX has DV "A" assigned to it.
        ' Used when parsing the LastChange object.
        '
        ' Goes through the conditions and actions lists
        ' and see if there are any devices assigned that match dvRef. NOTE: This does
        ' NOT look at a time condition & device state IF... keep that in mind if you
        ' want to expand this functionality.
        If (ev Is Nothing) Then Return False
        If (dvRef Is Nothing) Then Return False

        ' go through conditions and look for a match of 'nDevRef'
        '
        ' then go through actions and look for a match of 'nDevRef'
        '

        Try
            ' Null lists are replaced with empty ones on the event itself, so this check changes
            ' ev as well as reading it.
            If ev.ev_conditions Is Nothing Then ev.ev_conditions = New ArrayListSync
            If ev.ev_conditions.Count > 0 Then

                ' We now have to lock the conditions list...
                ' might be multiple threads trying to change this list at
                ' the same time... deadlock.
                Dim cds As ArrayList
                ' The loop runs over the Synchronized view of the conditions list rather than over
                ' the list directly.
                cds = ev.ev_conditions.Synchronized

                Dim cd As Scheduler.Classes.EventConditionClass
                For Each cd In cds
                    If Not (cd Is Nothing) Then
                        ' The first condition whose dev_ref equals the device ref ends the search
                        ' with True. Actions and trigger fields are only checked if no condition
                        ' matches.
                        If cd.dev_ref = dvRef.ref Then Return True
                    End If
                Next
            End If

            If (ev.actions Is Nothing) Then ev.actions = New Collection

            If ev.actions.Count > 0 Then

                Dim ea As Scheduler.Classes.EventActionClass
                For Each ea In ev.actions
                    ' device_refs is a comma-separated list of device refs held as text. Each
                    ' entry is trimmed and compared with the ref as a string, so "12, 34" matches
                    ' a device whose ref is 34.
                    If Len(ea.device_refs) > 0 Then
                        Dim Multis() As String
                        Dim ms As Short
                        Multis = Split(ea.device_refs, ",")

                        ' UBound is 0 when there is no comma, and in that case the whole field is
                        ' trimmed and compared instead.
                        If UBound(Multis) > 0 Then
                            For ms = 0 To UBound(Multis)
                                If Multis(ms).Trim = dvRef.ref.ToString Then Return True
                            Next
                        Else
                            If ea.device_refs.Trim = dvRef.ref.ToString Then Return True
                        End If

                    End If
                Next

            End If

            ' For an X10 trigger, the event matches when both its house code and its device code
            ' equal the device's codes, ignoring case.
            If ev.ev_abs_time = Scheduler.Classes.trigger_type_values.TYPE_X10 Then
                If ev.ev_trig_hc.ToUpper = dvRef.hc.ToUpper And ev.ev_trig_dc.ToUpper = dvRef.dc.ToUpper Then Return True
            End If

            ' For status-change and value-change triggers, ev_trig_hc holds the device ref as
            ' text, so it is compared with ref.ToString.
            If ev.ev_abs_time = Scheduler.Classes.trigger_type_values.TYPE_STATUS_CHANGE Or ev.ev_abs_time = Scheduler.Classes.trigger_type_values.TYPE_VALUE_CHANGE Then
                If ev.ev_trig_hc = dvRef.ref.ToString Then Return True
            End If

        Catch ex As Exception
            ' Any exception is logged, and execution then falls through to return False, so an
            ' error counts as "not related".
            WriteMon("Error", "DeviceEventReferenceSelected error (" & Erl() & ") " & ex.Message)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Builds the cells for a date condition: a comparison drop-down and a date text box, followed
    ''' by the shared end buttons.
    ''' </summary>
    Friend Function DisplayCondition_Date(ByRef row As Integer) As String
        Dim sb As New StringBuilder

        Try
            ' The option values are None=99, At=0, After=1 and Before=2. These codes are what gets
            ' posted, not the positions in the list.
            Dim datePairs(4) As pair
            datePairs(0).Name = "None"
            datePairs(0).Value = "99"
            datePairs(1).Name = "At"
            datePairs(1).Value = "0"
            datePairs(2).Name = "After"
            datePairs(2).Value = "1"
            datePairs(3).Name = "Before"
            datePairs(3).Value = "2"

            ' dates
            sb.Append(HTML_StartCell(trclass(row), 2, 0))
            ' A count of 4 limits the drop-down to the four filled entries.
            sb.Append(FormDropDown("Date Condition:", "date_cond", datePairs, 4))
            sb.Append("</td>")
            sb.Append(HTML_StartCell(trclass(row), 3, 0))
            ' The short date pattern comes from the current culture, so the format hint in the
            ' label matches the culture the server runs under.
            Dim sDF As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern

            ' Today is converted to text implicitly, using the current culture, to prefill the
            ' box.
            sb.Append(FormTextBox("Date (" & sDF & ") Use M, D, or Y to wildcard the month, day, or year respectively. ie: 12/25/Y for every December 25th.:", "date", Today, 10))
            sb.Append("</td>")

            sb.Append(TriggerFormCondition_EndButtons(row))

        Catch ex As Exception
            WriteMon("Error", "Exception building DATE condition(" & Erl() & "): " & ex.Message)
        End Try
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds a day/week-of-month/year condition row: which quantity to test, a comparison, and a
    ''' numeric value box.
    ''' </summary>
    Friend Function DisplayCondition_DaysOfYear(ByRef row As Integer) As String
        Dim sb As New StringBuilder

        Try
            Dim dateOfYear(5) As pair
            dateOfYear(0).Name = "Days left in the year are"
            dateOfYear(0).Value = "1"
            dateOfYear(1).Name = "Days left in the month are"
            dateOfYear(1).Value = "2"
            dateOfYear(2).Name = "Weeks left in the year are"
            dateOfYear(2).Value = "3"
            dateOfYear(3).Name = "Day of the year is"
            dateOfYear(3).Value = "4"
            dateOfYear(4).Name = "Day of the month is"
            dateOfYear(4).Value = "5"
            dateOfYear(5).Name = "Week of the year is"
            dateOfYear(5).Value = "6"
            Dim mybased(2) As pair
            mybased(0).Name = "Equal To"
            mybased(0).Value = "0"
            mybased(1).Name = "Greater Than"
            mybased(1).Value = "1"
            mybased(2).Name = "Less Than"
            mybased(2).Value = "2"

            ' d/w left...
            Dim time_cond As Global_Enums.CD_D_W_LEFT = Global_Enums.CD_D_W_LEFT.DAYS_LEFT_YEAR
            Dim time_based As Global_Enums.COND_DATE = Global_Enums.COND_DATE.AT
            Dim time_value As Integer = 0

            sb.Append(HTML_StartCell(trclass(row), 2, 0))
            sb.Append("Day/Week of the Month or Year conditions:" & vbNewLine)
            sb.Append("</td>")
            sb.Append(HTML_StartCell(trclass(row), 3, 0))
            ' The enum value is reduced by 1 to index dateOfYear, whose first entry carries the
            ' value 1.
            sb.Append(FormDropDown("", "d_w_left_cond", dateOfYear, 6, time_cond - 1))
            ' time_based is used directly as the index into mybased, whose entries carry values 0
            ' to 2.
            sb.Append(FormDropDown("", "d_w_left_compare", mybased, 3, time_based))
            sb.Append(FormTextBox("", "d_w_left_value", time_value.ToString, 3))
            sb.Append("</td>")

            sb.Append(TriggerFormCondition_EndButtons(row))

        Catch ex As Exception
            WriteMon("Error", "Exception building Days/Weeks of Month/Year condition(" & Erl() & "): " & ex.Message)
        End Try
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds the device-condition editor. It has a device picker in its own form, then condition
    ''' choices that depend on whether the device selected in gWebTempCondRef has a value list, then
    ''' an offset/value box.
    ''' </summary>
    Friend Function DisplayCondition_Device(ByRef row As Integer, ByRef lnk As String, ByRef grp As Integer, ByRef cd As Scheduler.Classes.EventConditionClass) As String
        Dim sb As New StringBuilder
        ' display device select drop down
        Dim myRedPair() As pair
        Dim i As Integer
        Dim j As Integer
        Try
            Dim dv As clsDeviceEnumeration
            Dim CurrentDevice As Scheduler.Classes.DeviceClass
            Dim k As Integer
            Dim devPairs As New SortedList
            CurrentDevice = Nothing
            Dim tname As String = ""
            ' toggle row color
            row = row Xor 1
            ' need to build list of devices to display in drop down
            ReDim myRedPair(0)
            devPairs.Clear()
            If Lists.DeviceListSL.Count = 0 Then
                ' nothing to do...
            Else
                dv = DV_Request(DeviceList_Request.Get_Enumerator)
                While Not dv.Finished
                    CurrentDevice = dv.GetNext
                    If Not (CurrentDevice Is Nothing) Then
                        tname = ""
                        tname = DeviceName(CurrentDevice)
                        ' Device must not be HIDDEN to be selected in a condition
                        If (CurrentDevice.misc And 131072) Then
                            k = 2
                        Else
                            myRedPair(0).Name = DeviceName(CurrentDevice)
                            myRedPair(0).Value = CurrentDevice.ref.ToString

                            ' build keys for sorted list based on name + object ref #. To ensure unique keys can be inserted
                            devPairs.Add(myRedPair(0).Name & " " & CurrentDevice.ref.ToString, myRedPair(0))
                        End If
                    End If
                End While
                ' ReDim to Count gives Count+1 slots. Slot 0 is kept for "None", and the sorted
                ' devices fill slots 1 to Count.
                ReDim myRedPair(devPairs.Count)

                ' copy sorted list to name/value pairs
                For k = 0 To devPairs.Count - 1
                    myRedPair(k + 1) = devPairs.GetByIndex(k)
                    ' j records where the device in gWebTempCondRef landed, so the drop-down
                    ' preselects it. If there is no match, j stays 0, which selects "None".
                    If CInt(myRedPair(k + 1).Value) = gWebTempCondRef Then j = k + 1
                Next
            End If
            myRedPair(0).Name = "None"
            myRedPair(0).Value = "0"
            ' The picker sits in its own form with hidden ref_page, submit_conditions and
            ' cond_type=-1 fields, and the drop-down is given the submit flag True.
            sb.Append(HTML_StartForm())
            sb.Append(AddHidden("ref_page", lnk))
            sb.Append(AddHidden("submit_conditions", "submit_conditions"))
            sb.Append(AddHidden("cond_type", "-1"))
            sb.Append("<tr>")
            sb.Append(HTML_StartCell(trclass(row), 2, 0))
            sb.Append(FormDropDown("Device Condition:", "dev_list", myRedPair, UBound(myRedPair) + 1, j, True, False))
            sb.Append("</td>")
            sb.Append("</form>" & vbNewLine)
            sb.Append(TriggerFormCondition_CondHeader(lnk, grp, Global_Enums.CONDITION_TYPE.TYPE_DEVICE))

            '
            Dim isMulti As Boolean = False
            If gWebTempCondRef <> 0 Then
                ' Devices are looked up by the key "K" plus the ref.
                CurrentDevice = Lists.DeviceListSL("K" & gWebTempCondRef.ToString)
                If CurrentDevice Is Nothing Then
                    ' nothing to do... ??
                Else
                    If (CurrentDevice.values Is Nothing) Then CurrentDevice.values = ""
                    ' A values string containing ChrW(1) is treated as a list of selectable
                    ' values, and that switches the condition choices below.
                    If (CurrentDevice.values <> "") And CurrentDevice.values.Contains(ChrW(1)) Then isMulti = True

                End If
            End If

            If isMulti Then
                ' Each entry split on ChrW(1) supplies its label and its value through MidString
                ' pieces 1 and 2. The label has HTML stripped before it is shown.
                Dim tobj() As String = Split(CurrentDevice.values, ChrW(1))
                Dim pos As Integer = -1
                ReDim myRedPair(UBound(tobj))

                For i = 0 To UBound(tobj)
                    tname = MidString(tobj(i), 1)
                    pos += 1
                    myRedPair(pos).Name = StripHTML(tname, False)
                    myRedPair(pos).Value = MidString(tobj(i), 2)
                    ' An entry labelled "any value", in any case or spacing, gets the literal
                    ' value "any value" instead of its own value.
                    If myRedPair(pos).Name.Trim.ToLower = "any value" Then
                        myRedPair(pos).Value = "any value"
                    End If
                Next

                If pos <> UBound(tobj) Then ReDim Preserve myRedPair(pos)

                sb.Append(HTML_StartCell(trclass(row), 1, 0))
                ' Sub-condition codes: Currently=11, For At Least=14, For Exactly=15.
                Dim mybased(2) As pair
                mybased(0).Name = "Currently"
                mybased(0).Value = "11"
                mybased(1).Name = "For At Least"
                mybased(1).Value = "14"
                mybased(2).Name = "For Exactly"
                mybased(2).Value = "15"
                sb.Append(FormDropDown("Is or Has Been Status:", "dev_cond", myRedPair, UBound(myRedPair) + 1, CInt(0)))
                sb.Append("</td>")

                sb.Append(HTML_StartCell(trclass(row), 1, 0))
                sb.Append(FormDropDown("Condition:", "dev_sub_cond", mybased, 3, 0))

            Else

                ' Fixed choices for devices without a value list. The posted codes do not follow
                ' display order: "Changed to ANY status" is 10 at position 8, and the "at least"
                ' options carry 8 and 9.
                ReDim myRedPair(13)
                myRedPair(0).Name = "Is ON"
                myRedPair(0).Value = "0"
                myRedPair(1).Name = "Is OFF"
                myRedPair(1).Value = "1"
                myRedPair(2).Name = "Has been ON for exactly"
                myRedPair(2).Value = "2"
                myRedPair(3).Name = "Has been OFF for exactly"
                myRedPair(3).Value = "3"
                myRedPair(4).Name = "Changed to ON"
                myRedPair(4).Value = "4"
                myRedPair(5).Name = "Changed to OFF"
                myRedPair(5).Value = "5"
                myRedPair(6).Name = "Changed to DIM"
                myRedPair(6).Value = "6"
                myRedPair(7).Name = "Changed to BRIGHT"
                myRedPair(7).Value = "7"
                myRedPair(8).Name = "Changed to ANY status"
                myRedPair(8).Value = "10"
                myRedPair(9).Name = "Has been ON for at least"
                myRedPair(9).Value = "8"
                myRedPair(10).Name = "Has been OFF for at least"
                myRedPair(10).Value = "9"
                myRedPair(11).Name = "Value equals"
                myRedPair(11).Value = "11"
                myRedPair(12).Name = "Value does not equal"
                myRedPair(12).Value = "12"
                myRedPair(13).Name = "Value is within the range"
                myRedPair(13).Value = "13"
                sb.Append(HTML_StartCell(trclass(row), 3, 0))
                sb.Append(FormDropDown("Condition:", "dev_cond", myRedPair, 14, 0))
            End If

            sb.Append("</td>")

            sb.Append(HTML_StartCell(trclass(row), 2, 0))
            sb.Append("Offset (hrs/mins) (Has Been only)")

            Dim curvla As String = ""
            Try
                ' If the device lookup or value read fails, the error is ignored and curvla stays
                ' empty, so the hint shows a blank current value.
                Dim XX As Scheduler.Classes.DeviceClass = Lists.DeviceListSL.Item("K" & gWebTempCondRef.ToString)
                curvla = CStr(GetDeviceValue(XX.hc, XX.dc))
            Catch : End Try
            sb.Append("<BR>(Value <i>[Use <b><font color=""#0000FF"">FROM...TO</b></font> for a Range (ie:0...30)] [Current value is " & curvla.ToString & "])</i>&nbsp;")
            ' The offset box is prefilled with "1:00". The same box is used for a value or a
            ' FROM...TO range, as the hint text explains.
            Dim tempString As String = "1:00"
            sb.Append(FormTextBox("", "time", tempString, 10))
            sb.Append("</td>")
            ' False is passed to the end-button builder, unlike the date and day/week builders,
            ' which pass only row.
            sb.Append(TriggerFormCondition_EndButtons(row, False))

        Catch ex As Exception
            WriteMon("Error", "Exception building Device condition(" & Erl() & "): " & ex.Message)
        End Try
        Return sb.ToString

    End Function


End Module
