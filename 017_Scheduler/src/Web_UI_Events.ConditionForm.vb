' Builds the HTML for an event's trigger pages as strings: the condition editor, the infrared
' match picker and the phone trigger picker. TriggerFormCondition lists the event's conditions by
' OR group and offers an "add condition" form. When a condition is being added or edited, it also
' appends that condition's editor, framed by TriggerFormCondition_CondHeader and closed by
' TriggerFormCondition_EndButtons. The module-level gConditionAdd and gConditionAddGroup choose
' which editor appears. Each function collects its output in a StringBuilder and returns it,
' leaving submission handling to the caller.
Imports System.Web
Imports System

Imports System.Text
Imports Scheduler.Web_UI
Partial Module Web_UI_Events

#Region "UI Form Functions"

#Region "Event Trigger"

    '================================================================
    ' Purpose: Form the HTML for the conditions of an event.
    '================================================================
    Friend Function TriggerFormCondition(ByVal ev As Scheduler.Classes.EventClass, ByVal lnk As String, ByRef state As StateObject) As String
        Dim sbHTML As New System.Text.StringBuilder
        Dim evstring As String = ""
        Dim evc As Scheduler.Classes.EventConditionClass = Nothing
        Dim GrpCount As Integer = 0
        Dim AddGroupNext As Boolean = False
        Dim EV_Edit_Current As Scheduler.Classes.EventConditionClass = Nothing
        ' With On Error Resume Next, any runtime error, such as a helper throwing on bad data,
        ' skips to the next statement, so the page still renders with whatever HTML was produced.
        On Error Resume Next
        ' The event reference is the number starting at the fifth character of lnk; for "abcd12"
        ' Mid gives "12" and eref is 12, while a non-numeric tail gives 0.
        Dim eref As Integer = CInt(Val(Mid(lnk, 5)))
        Dim sAllConditions() As String
        Dim i, i2 As Integer
        Dim grad As Integer, g As Integer
        Dim ok As Boolean
        Dim [ctype] As CONDITION_TYPE
        Dim cp As Integer
        Dim parts(), parts2() As String
        Dim DispCondition As clsConditionWork
        Dim ConditionWork As ArrayList
        Dim CurrentCondition As String
        Dim Condition_Loop() As pair
        Dim AllConditions() As pair
        Dim ctot As Integer
        Dim ref_index_edit As Integer

        sbHTML.Append("<b><i>Currently set conditions:</i></b><br>")

        ' Giving a missing list an empty ArrayListSync lets the Count test and later loops run
        ' without a null check.
        If ev.ev_conditions Is Nothing Then ev.ev_conditions = New ArrayListSync

        If ev.ev_conditions.Count > 0 Then
            sbHTML.Append(HTML_StartForm(""))
            sbHTML.Append(HTML_StartTable(0, 0, 0))

            grad = 0
            g = 1
            ok = False
            ' Each pass through this loop renders one OR group: grad is the orindex being drawn
            ' and g is the 1-based position within that group. The loop ends after a pass that saw
            ' no higher orindex.
            Do While True

                If ev.ev_conditions Is Nothing Then
                    Exit Do
                End If
                If ev.ev_conditions.Count = 0 Then
                    Exit Do
                End If

                ' Every pass walks the whole list and keeps only conditions whose orindex equals
                ' grad, so conditions need not be stored sorted by group.
                For Each evc In ev.ev_conditions.Synchronized
                    If Not evc Is Nothing Then
                        ' A condition flagged with Temp_Flag is picked out as the one to edit. Its
                        ' flag is cleared so it is taken once, and its cond_order records its
                        ' position in the group. AddGroupNext later swaps the add form for this
                        ' condition's editor.
                        If evc.Temp_Flag And evc.orindex = grad Then
                            evc.Temp_Flag = False
                            AddGroupNext = True
                            EV_Edit_Current = evc
                            EV_Edit_Current.cond_order = g
                        End If
                        ' Seeing any condition in a later group means another pass is needed.
                        If evc.orindex > grad Then
                            ok = True
                        End If
                        If evc.orindex = grad Then
                            ' Only the very first row gets the plain "Group 1" heading; later
                            ' groups get their "OR Group n" heading after their pass ends.
                            If grad = 0 And g = 1 Then
                                sbHTML.Append("<tr>" & HTML_StartCell("", 1, 2, True, 0))
                                sbHTML.Append("&nbsp;")
                                sbHTML.Append("</td>")
                                sbHTML.Append(HTML_StartCell("", 2, 2, True, 0))
                                sbHTML.Append("<b>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Group " & (grad + 1).ToString & "</b>")
                                sbHTML.Append("</td></tr>" & vbCrLf & vbCrLf)
                            End If
                            ' The second and later conditions of a group first close the previous
                            ' row, ending it with " AND", so the connector appears after the
                            ' condition it follows.
                            If g > 1 Then
                                sbHTML.Append(" <b>AND</b>")
                                sbHTML.Append("</td></tr>" & vbCrLf & vbCrLf)
                            End If
                            evstring = FormatCondition(evc)
                            sbHTML.Append("<tr>" & HTML_StartCell("", 2, 2, True, 0))
                            ' The button names encode group and position, for example "del_1_2"
                            ' for the second condition of orindex 1, letting the submit handler
                            ' tell which condition was clicked.
                            sbHTML.Append(FormGraphicInputButton("del_" & evc.orindex.ToString & "_" & g.ToString, "/images/BravoBex/remove.gif", "Delete Selection", "Delete Condition " & evstring, ""))
                            ' A missing Save_String is normalised to empty, and the edit button
                            ' appears only when it holds text, so conditions without saved
                            ' settings can only be deleted.
                            If evc.Save_String Is Nothing Then evc.Save_String = ""
                            If evc.Save_String.Trim <> "" Then
                                sbHTML.Append(FormGraphicInputButton("edit_" & evc.orindex.ToString & "_" & g.ToString, "/images/BravoBex/Edit.gif", "Edit Selection", "Edit Condition " & evstring, ""))
                            End If

                            sbHTML.Append("</td>")
                            sbHTML.Append(HTML_StartCell("", 1, 2, True, 0))
                            sbHTML.Append("&nbsp;" & "<font color=""#0000FF"">" & evstring & "</font>")

                            g += 1
                        End If
                    End If
                Next

                ' After a pass, g resets for the next group. When a later group exists, an "OR
                ' Group n" heading row is emitted, numbered grad + 1 after the increment.
                g = 1
                grad = grad + 1
                If grad > 0 And ok Then
                    sbHTML.Append("</td></tr>" & vbCrLf & vbCrLf)
                    sbHTML.Append("<tr>" & HTML_StartCell("", 1, 2, True, 0))
                    sbHTML.Append("&nbsp;")
                    sbHTML.Append("</td>" & vbCrLf)
                    sbHTML.Append(HTML_StartCell("", 2, 2, True, 0))
                    sbHTML.Append("<b>OR&nbsp;&nbsp;&nbsp;&nbsp;Group " & (grad + 1).ToString & "</b>")
                    sbHTML.Append("</td></tr>" & vbCrLf & vbCrLf)
                End If

                ' When the loop exits, GrpCount equals the last grad drawn. For orindex values 0,
                ' 0 and 1, passes run for grad 0 and 1, and GrpCount ends as 1.
                GrpCount = grad - 1
                If ok = False Then Exit Do
                ok = False
            Loop

            ' Closes the row left open by the last condition, plus the table, then adds the hidden
            ' fields the condition buttons submit with.
            sbHTML.Append(vbCrLf & "</td></tr>" & vbCrLf & "</table>" & vbCrLf & vbCrLf)
            sbHTML.Append(AddHidden("eventreference", eref.ToString))
            sbHTML.Append(AddHidden("ref_page", lnk))
            sbHTML.Append(AddHidden("submit_conditions", "submit_conditions"))
            sbHTML.Append("</form>" & vbCrLf)
        Else
            sbHTML.Append("<br>" & vbCrLf & "&nbsp;&nbsp;&nbsp;&nbsp;There are no conditions set for this event.")
        End If

        sbHTML.Append("<br>" & vbCrLf & vbCrLf)

        sAllConditions = Nothing

        ' Each plugin condition record is separated by Chr(1). Its first vbCr-separated line holds
        ' plugin name and condition name split by a tab, and entries lacking a condition name are
        ' skipped.
        ConditionWork = New ArrayList
        CurrentCondition = gHSPI.GetAllConditions
        If CurrentCondition <> "" Then
            sAllConditions = Split(CurrentCondition, Chr(1))
            For g = 0 To UBound(sAllConditions)
                parts = Split(sAllConditions(g), vbCr)
                parts2 = Split(parts(0), vbTab)
                If UBound(parts2) >= 1 AndAlso parts2(1) <> "" Then
                    DispCondition = New clsConditionWork
                    DispCondition.PlugName = parts2(0)
                    DispCondition.CondName = parts2(1)
                    DispCondition.item_row = sAllConditions(g)
                    DispCondition.HTML = False
                    DispCondition.Index = g
                    ConditionWork.Add(DispCondition)
                End If
            Next
        End If
        ' HTML-style plugin conditions need at least three tab fields with non-empty plugin and
        ' condition names.
        CurrentCondition = gHSPI.GetAllHTMLConditions
        If CurrentCondition <> "" Then
            sAllConditions = Split(CurrentCondition, Chr(1))
            For i2 = 0 To UBound(sAllConditions)
                parts2 = Split(sAllConditions(i2), vbTab, 3)
                cp = UBound(parts2)
                If cp >= 2 And parts2(0).Trim <> "" And parts2(1).Trim <> "" Then
                    DispCondition = New clsConditionWork
                    DispCondition.PlugName = parts2(0)
                    DispCondition.CondName = parts2(1)
                    DispCondition.item_row = sAllConditions(i2)
                    DispCondition.HTML = True
                    ' After the first For loop, g is one past the last plain index. With three
                    ' plain records (indexes 0 to 2) g is 3, so the first HTML record gets index
                    ' 4, which keeps both kinds apart.
                    DispCondition.Index = i2 + g + 1
                    ConditionWork.Add(DispCondition)
                End If
            Next
        End If

        ctot = 0
        ' Groups 1 through GrpCount + 2 are offered, one more than exist, so a condition can start
        ' a new OR group; with GrpCount 1 the list is Group 1, 2 and 3.
        ReDim Condition_Loop((GrpCount + 1))
        ReDim AllConditions(8 + ConditionWork.Count)
        For i = 0 To UBound(Condition_Loop)
            Condition_Loop(i).Name = "Group " & (i + 1).ToString
            Condition_Loop(i).Value = i.ToString
            ' The group dropdown preselects gConditionAddGroup when it names an offered group;
            ' otherwise ctot stays 0.
            If (gConditionAddGroup = i) Then
                ctot = i
            End If
        Next

        ' Slots 0 to 8 hold the built-in condition types, valued by their CONDITION_TYPE numbers;
        ' plugin entries follow from slot 9.
        AllConditions(0).Name = "Time of Day or Sunrise/Sunset"
        AllConditions(0).Value = CType(CONDITION_TYPE.TYPE_TIME, Integer).ToString
        AllConditions(1).Name = "Date"
        AllConditions(1).Value = CType(CONDITION_TYPE.TYPE_DATE, Integer).ToString
        AllConditions(2).Name = "Day of the Week"
        AllConditions(2).Value = CType(CONDITION_TYPE.TYPE_DAY_OF_WEEK, Integer).ToString
        AllConditions(3).Name = "Device"
        AllConditions(3).Value = CType(CONDITION_TYPE.TYPE_DEVICE, Integer).ToString
        AllConditions(4).Name = "Days/Weeks Left"
        AllConditions(4).Value = CType(CONDITION_TYPE.TYPE_DAYS_LEFT, Integer).ToString
        AllConditions(5).Name = "Weekdays/Weekend Days Between"
        AllConditions(5).Value = CType(CONDITION_TYPE.TYPE_WEEKDAYS_BETWEEN, Integer).ToString
        AllConditions(6).Name = "Special Day"
        AllConditions(6).Value = CType(CONDITION_TYPE.TYPE_SPECIALDAY, Integer).ToString
        AllConditions(7).Name = "Even/Odd Day of the Month/Year"
        AllConditions(7).Value = CType(CONDITION_TYPE.TYPE_EVEN_ODD, Integer).ToString
        AllConditions(8).Name = "Moon Phase"
        AllConditions(8).Value = CType(CONDITION_TYPE.TYPE_MOONPHASE, Integer).ToString

        ' Plugin entries are valued 50 plus their Index, so a submitted value above 49 marks a
        ' plugin condition; Index 4 becomes "54".
        For ck As Integer = 0 To ConditionWork.Count - 1
            If (ck + 9) > UBound(AllConditions) Then
                ReDim Preserve AllConditions(ck + 9)
            End If
            DispCondition = ConditionWork(ck)
            AllConditions(ck + 9).Name = DispCondition.PlugName & " " & DispCondition.CondName
            AllConditions(ck + 9).Value = (50 + DispCondition.Index).ToString
        Next

        sbHTML.Append(vbCrLf)

        ' While a flagged condition is being edited, the add form is replaced by a rule.
        If AddGroupNext = True Then
            sbHTML.Append("<br><hr><br>")
        Else

            sbHTML.Append(HTML_StartForm("") & vbCrLf)
            ' FormDropDown is given the entry count, which is UBound + 1 for these zero-based
            ' arrays.
            sbHTML.Append("Add a " & FormDropDown("", "new_cond", AllConditions, CInt(UBound(AllConditions)) + 1, 0, False, False) & vbCrLf)
            sbHTML.Append(" condition to " & FormDropDown("", "new_group", Condition_Loop, CInt(UBound(Condition_Loop)) + 1, ctot, False, False) & vbCrLf)
            sbHTML.Append("&nbsp;&nbsp;&nbsp;&nbsp;")
            sbHTML.Append(FormButton("Nothing Special", "Submit", "Add the condition selected", "Submit();", "formbutton", True, -1) & vbCrLf)
            sbHTML.Append(AddHidden("submit_conditions", "submit_conditions") & vbCrLf)
            sbHTML.Append(AddHidden("ref_page", lnk) & vbCrLf)
            sbHTML.Append("</form>" & vbCrLf & vbCrLf)
        End If

        i2 = -1

        ' ref_index_edit starts at 0, so this makes it 1 for the editors below.
        ref_index_edit = ref_index_edit Xor 1
        ' The edit branch always frames the flagged condition as a plugin condition, using its own
        ' orindex as the group.
        If AddGroupNext Then
            If Not EV_Edit_Current Is Nothing Then
                [ctype] = CType(CONDITION_TYPE.TYPE_PLUGIN, CONDITION_TYPE)
                sbHTML.Append(HTML_StartTable(1, 0, 100))
                sbHTML.Append(TriggerFormCondition_CondHeader(lnk, CInt(EV_Edit_Current.orindex), [ctype]))
                sbHTML.Append(EditCondition_PlugHTML(ref_index_edit, EV_Edit_Current) & vbCrLf)
                sbHTML.Append(vbCrLf & "</table>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
            End If
        Else
            ' Adding needs both a chosen type and a chosen group; a -1 in either shows no editor.
            If gConditionAdd > -1 And gConditionAddGroup > -1 Then
                [ctype] = CType(gConditionAdd, CONDITION_TYPE)
                i2 = -1
                ' Values from 50 upward are undone here: 54 gives i2 = 4, which is matched against
                ' DispCondition.Index below.
                If CInt([ctype]) > 49 Then
                    i2 = CInt([ctype]) - 50
                    [ctype] = CType(CONDITION_TYPE.TYPE_PLUGIN, CONDITION_TYPE)
                End If

                sbHTML.Append(HTML_StartTable(1, 0, 100))

                Select Case [ctype]
                    Case CONDITION_TYPE.TYPE_DAY_OF_WEEK
                        sbHTML.Append(TriggerFormCondition_CondHeader(lnk, gConditionAddGroup, [ctype]))
                        sbHTML.Append(DisplayCondition_DayOfWeek(ref_index_edit) & vbCrLf)
                        ' Starting a day-of-week condition sets ev_days to 127, all seven low bits
                        ' set.
                        ev.ev_days = 127
                    Case CONDITION_TYPE.TYPE_TIME
                        sbHTML.Append(TriggerFormCondition_CondHeader(lnk, gConditionAddGroup, [ctype]))
                        sbHTML.Append(DisplayCondition_Time(ref_index_edit) & vbCrLf)
                    Case CONDITION_TYPE.TYPE_DEVICE
                        ' The device editor gets lnk and the group and emits its own header,
                        ' unlike the other cases.
                        sbHTML.Append(DisplayCondition_Device(ref_index_edit, lnk, gConditionAddGroup, evc) & vbCrLf)
                    Case CONDITION_TYPE.TYPE_PLUGIN
                        ' The editor chosen depends on whether the matching entry came from the
                        ' plain list, whose row is re-split on vbCr, or the HTML list. When no
                        ' Index matches, only the table frame is emitted.
                        If ConditionWork.Count > 0 Then
                            For ck0 As Integer = 0 To ConditionWork.Count - 1
                                DispCondition = ConditionWork(ck0)
                                If DispCondition.Index = i2 Then
                                    If DispCondition.HTML = False Then
                                        sbHTML.Append(TriggerFormCondition_CondHeader(lnk, gConditionAddGroup, [ctype]))
                                        parts = Split(DispCondition.item_row, vbCr)
                                        sbHTML.Append(DisplayCondition_Plugins(ref_index_edit, evc, parts) & vbCrLf)
                                    Else
                                        sbHTML.Append(TriggerFormCondition_CondHeader(lnk, gConditionAddGroup, [ctype]))
                                        sbHTML.Append(DisplayCondition_PlugHTML(ref_index_edit, evc, DispCondition) & vbCrLf)
                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                    Case CONDITION_TYPE.TYPE_DATE
                        sbHTML.Append(TriggerFormCondition_CondHeader(lnk, gConditionAddGroup, [ctype]))
                        sbHTML.Append(DisplayCondition_Date(ref_index_edit) & vbCrLf)
                    Case CONDITION_TYPE.TYPE_DAYS_LEFT
                        sbHTML.Append(TriggerFormCondition_CondHeader(lnk, gConditionAddGroup, [ctype]))
                        sbHTML.Append(DisplayCondition_DaysOfYear(ref_index_edit) & vbCrLf)
                    Case CONDITION_TYPE.TYPE_WEEKDAYS_BETWEEN
                        sbHTML.Append(TriggerFormCondition_CondHeader(lnk, gConditionAddGroup, [ctype]))
                        sbHTML.Append(DisplayCondition_WBetween(ref_index_edit, evc) & vbCrLf)
                    Case CONDITION_TYPE.TYPE_SPECIALDAY
                        sbHTML.Append(TriggerFormCondition_CondHeader(lnk, gConditionAddGroup, [ctype]))
                        sbHTML.Append(DisplayCondition_SpecialDay(ref_index_edit, evc) & vbCrLf)
                    Case CONDITION_TYPE.TYPE_EVEN_ODD
                        sbHTML.Append(TriggerFormCondition_CondHeader(lnk, gConditionAddGroup, [ctype]))
                        sbHTML.Append(DisplayCondition_EvenOdd(ref_index_edit, evc) & vbCrLf)
                    Case CONDITION_TYPE.TYPE_MOONPHASE
                        sbHTML.Append(TriggerFormCondition_CondHeader(lnk, gConditionAddGroup, [ctype]))
                        sbHTML.Append(DisplayCondition_MoonPhase(ref_index_edit, evc) & vbCrLf)
                End Select
                sbHTML.Append(vbCrLf & "</table>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
            End If
        End If

        ' The named anchor marks the end of the condition section as a link target.
        sbHTML.Append("<a name=""cdend""></a>")
        sbHTML.Append("<hr noshade>")

        ' A last form carries the event reference and page so the section can be resubmitted even
        ' when no conditions exist.
        sbHTML.Append(HTML_StartForm(""))
        sbHTML.Append(AddHidden("eventreference", eref.ToString))
        sbHTML.Append(AddHidden("ref_page", lnk))
        sbHTML.Append(AddHidden("submit_conditions", "submit_conditions"))
        sbHTML.Append("</form>" & vbCrLf)

        TriggerFormCondition = sbHTML.ToString()
    End Function

    ''' <summary>
    ''' Opens a form and a table row and adds the hidden page, condition type and group fields. The
    ''' form and row stay open; TriggerFormCondition_EndButtons emits the matching closing cell, row
    ''' and form tags.
    ''' </summary>
    Friend Function TriggerFormCondition_CondHeader(ByRef lnk As String, ByRef grp As Integer, ByVal CDType As CONDITION_TYPE) As String
        Dim sbHTML As New System.Text.StringBuilder

        sbHTML.Append(HTML_StartForm(""))
        sbHTML.Append("<tr>")
        sbHTML.Append(AddHidden("ref_page", lnk))
        sbHTML.Append(AddHidden("submit_conditions", "submit_conditions"))
        sbHTML.Append(AddHidden("cond_type", CInt(CDType).ToString))
        sbHTML.Append(AddHidden("orindex", grp.ToString))
        TriggerFormCondition_CondHeader = sbHTML.ToString
    End Function

    ''' <summary>
    ''' Emits the closing cell with either Update or Add plus Cancel, then closes the row and the
    ''' form opened by TriggerFormCondition_CondHeader. The hidden "edit" or "add" field tells the
    ''' handler which action applies.
    ''' </summary>
    Friend Function TriggerFormCondition_EndButtons(ByRef row As Integer, Optional ByVal Edit As Boolean = False) As String

        Dim sbHTML As New System.Text.StringBuilder
        sbHTML.Append(HTML_StartCell(trclass(row), 1, 0, False, 0))
        If Edit = True Then
            sbHTML.Append(AddHidden("edit", "Edit"))
            sbHTML.Append(FormGraphicInputButton("editbutton", "/images/BravoBex/Button_Update_small.gif", "editbutton", "Edit this Condition", ""))
        Else
            sbHTML.Append(AddHidden("add", "Add"))
            sbHTML.Append(FormGraphicInputButton("addbutton", "/images/BravoBex/Button_Add_small.gif", "addbutton", "Add this Condition", ""))
        End If
        sbHTML.Append("&nbsp;")
        sbHTML.Append(FormGraphicInputButton("CancelAdd", "/images/BravoBex/Button_Cancel_sq.gif", "CancelAdd", "Cancel adding this Condition", ""))
        sbHTML.Append("</td>")
        sbHTML.Append("</tr>" & vbCrLf)
        sbHTML.Append("</form>" & vbCrLf)

        TriggerFormCondition_EndButtons = sbHTML.ToString
    End Function

    '================================================================
    ' Purpose: Form IR Match trigger
    '================================================================
    Friend Function TriggerFormIRMatch(ByVal ev As Scheduler.Classes.EventClass) As String
        ' Builds a dropdown of the infrared commands usable for matching and preselects the
        ' event's current one by position.
        Dim sbHTML As New System.Text.StringBuilder
        Dim ircomp As String = ""
        Dim entries As Integer
        Dim lookfor As Boolean
        Dim v As Integer
        lookfor = False
        On Error Resume Next

        sbHTML.Append("<b>Edit Infrared Match Trigger</b>")
        sbHTML.Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

        ' The array is sized for every key, but only the first entries slots are filled and passed
        ' to the dropdown.
        Dim pair_array(gMaxKeys) As pair
        entries = 0
        For v = 0 To (gMaxKeys - 1)
            ircomp = ir.GetCommandName(v)
            If ircomp <> "" Then
                If ir.IsMatchable(v) Then

                    pair_array(entries).Name = ircomp
                    pair_array(entries).Value = v.ToString
                    entries = entries + 1
                End If
            End If
        Next
        ' The current command is found by name, and v is left as its position in the filtered
        ' list. With matchable commands at keys 2 and 5 and irmatch 5, v ends as 1.
        ircomp = ir.GetCommandName(ev.irmatch)
        For v = 0 To (entries - 1)
            If pair_array(v).Name = ircomp Then
                lookfor = True

                Exit For
            End If
        Next

        ' When no name matched, the loop leaves v at entries, so it is reset to select the first
        ' item.
        If lookfor = False Then
            v = 0
        End If

        sbHTML.Append(FormDropDown("Match the Following Command: ", "trigir", pair_array, entries, v, True, False))

        TriggerFormIRMatch = sbHTML.ToString
    End Function

    '================================================================
    ' Purpose: Form the HTML for PHONE Triggers.
    '================================================================
    Friend Function TriggerFormPhone(ByVal ev As Scheduler.Classes.EventClass) As String
        ' Builds the phone trigger form: one dropdown of phone event names and one of lines,
        ' preselected from the event.
        Dim sbHTML As New System.Text.StringBuilder
        Dim i As Integer
        Dim names As Collection
        Dim lmax As Integer

        On Error Resume Next

        sbHTML.Append("<b>Edit Phone Trigger</b>")
        sbHTML.Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

        ' Without a phone interface, only a notice is returned, since names and lines come from
        ' gPhoneApp.
        If gPhoneApp Is Nothing Then
            sbHTML.Append("The Phone Interface is currently Disabled.")
            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
            TriggerFormPhone = sbHTML.ToString
            Exit Function
        End If

        names = gPhoneApp.gEventNames
        lmax = gPhoneApp.NumLines

        ' The Collection is 1-based, so item i + 1 fills slot i and its value is the 1-based
        ' number. Str puts a leading space before positive numbers.
        Dim pair_array(names.Count) As pair
        For i = 0 To (names.Count - 1)
            pair_array(i).Name = names.Item(i + 1)
            pair_array(i).Value = Str(i + 1)
        Next

        'Create the Event Combobox
        sbHTML.Append(HTML_StartTable(0, 0, 0) & vbCrLf)
        sbHTML.Append("<tr>" & vbCrLf)
        sbHTML.Append(HTML_StartCell("", 1, 0, False, 0))
        ' ev.phone_event is passed directly as the selected index.
        sbHTML.Append(FormDropDown("Event: ", "trigphone", pair_array, names.Count, ev.phone_event, True, False))
        sbHTML.Append("</td>" & vbCrLf)
        sbHTML.Append(HTML_StartCell("", 1, 0, False, 0))
        sbHTML.Append("&nbsp;&nbsp;for&nbsp;&nbsp;")

        'Create the Line Combobox
        sbHTML.Append("</td>" & vbCrLf)
        ' The array is reused for the lines; ReDim without Preserve discards the event entries.
        ReDim pair_array(lmax)
        For i = 0 To (lmax - 1)
            pair_array(i).Name = "Line " & gPhoneApp.LineNumber(i) & " (" & gPhoneApp.LineName(i) & ")"
            pair_array(i).Value = gPhoneApp.LineNumber(i)
        Next
        sbHTML.Append(HTML_StartCell("", 1, 0, False, 0))
        sbHTML.Append(FormDropDown("Line: ", "phoneline", pair_array, lmax, ev.phone_line - 1, True, False))
        sbHTML.Append("</td>" & vbCrLf)

        sbHTML.Append("</tr>" & vbCrLf)
        sbHTML.Append(vbCrLf)
        sbHTML.Append("</table>" & vbCrLf)
        sbHTML.Append(vbCrLf)

        TriggerFormPhone = sbHTML.ToString
    End Function

#End Region  'End Triggers

#End Region  'End UI Form

End Module
