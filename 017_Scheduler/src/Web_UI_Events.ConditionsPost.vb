' Processes a posted condition form against the event held in gTempEV, then adds one trigger
' condition to it, deletes one, flags one for editing, or has the plugin re-save one.
' HandleTriggerConditions first looks for posts that only redraw the form: a cond_type of -1, a
' CancelAdd button, or a time_cond pair not followed by new_cond or addbutton. For those it
' returns early. Otherwise it picks one action from the first del_, add, edit_ or edit pair, reads
' every form field into locals, and applies that action. Pairs that no Case consumes are collected
' in rpair and handed to gHSPI.ConditionUIHTMLProc, whose result becomes a condition's
' Save_String. The globals gConditionAdd, gConditionAddGroup, gTimeCondSelect and gWebTempCondRef
' carry form state between posts; conditions are addressed by their orindex group and a 1-based
' position within that group.
Imports Scheduler.Classes

Partial Module Web_UI_Events

    ''' <summary>
    ''' Reads the posted pairs from state.tPair(0 to lPairs-1) and writes only state.EvBookmark; all
    ''' other results land in gTempEV's condition list and in the module globals.
    ''' </summary>
    Public Sub HandleTriggerConditions(ByRef state As StateObject)
        Dim dnum As Integer = -1
        Dim cond_type As Short
        Dim group_num As Integer = -1
        Dim action_mode As Short
        Dim subaction As Integer
        Dim t_num As Short
        Dim condition As EventConditionClass
        Dim condition2 As EventConditionClass
        Dim cond As Short
        Dim updt_time As Boolean
        ' Weekday bitmask built from the c_mon to c_sun checkboxes.
        Dim pCondLine As Integer
        ' Holds the posted pairs that the field loop does not consume; it is passed unchanged to
        ' the plugin's ConditionUIHTMLProc.
        Dim rpair() As StateObject.pair
        Dim rpair_index As Integer
        ' Set when dev_cond is literally "any value"; device conditions then get cond_value1 =
        ' "any".
        Dim moveit As Boolean
        ' Device reference for a device condition; it starts from gWebTempCondRef and a posted
        ' dev_list overrides it.
        Dim tempdevref As Integer
        Dim select_type As String = ""
        Dim mo As String = ""
        Dim use_dig As Boolean
        Dim io_cond As String = ""
        Dim value_num As String = ""
        Dim pluginname As String = ""
        Dim pluginselect As String = ""
        Dim pluginaction As String = ""
        Dim pluginevent As String = ""
        Dim pluginactiontext As String = ""
        Dim pluginsubactiontext As String = ""
        Dim time_cond As String = ""
        Dim period_unit As Integer = -1
        Dim compare_option As Integer = -1
        Dim period_option As Integer = -1
        Dim tmpCondition As Integer = -1
        Dim flag_html As Boolean
        Dim timeparms() As String
        Dim c_index As Short
        Dim i As Short
        Dim j As Short
        Dim calc_value As Integer = -1
        Dim cond_date As Short
        Dim dev_cond As Short
        Dim dev_sub_cond As Integer
        Dim tval_Num As Integer
        Dim tval As String = ""
        Dim s As String = ""
        Dim tEvent As EventClass
        Dim tStr() As String

        moveit = False

        ' A failing statement is skipped and the handler continues. For example, a name "del_3"
        ' has no tStr(2), so cond stays -1 and nothing is deleted. The plugin call below detects
        ' its own failure through Err.Number for this reason.
        On Error Resume Next

        tempdevref = 0
        cond = -1

        tEvent = gTempEV

        ' With no event being edited, nothing is changed and the globals keep their values.
        If tEvent Is Nothing Then Exit Sub
        ' Both collections are created up front so the later Add and Count calls always have a
        ' target.
        If tEvent.ev_conditions Is Nothing Then
            tEvent.ev_conditions = New ArrayListSync
        End If
        If tEvent.actions Is Nothing Then
            tEvent.actions = New Collection
        End If
        state.EvBookmark = tEvent.evref
        ' group_num keeps gConditionAdd and dnum keeps gConditionAddGroup. Every early exit below
        ' writes them back in that same pairing so the same add form is shown again.
        group_num = gConditionAdd
        dnum = gConditionAddGroup
        ' From here the globals stay -1 unless a path restores them or new_cond/new_group pairs
        ' are posted.
        gConditionAdd = -1
        gConditionAddGroup = -1
        gTimeCondSelect = -1
        ' A cond_type of -1 only records the device chosen in dev_list and keeps the add form
        ' state; if no dev_list pair is posted, the globals stay -1. A CancelAdd button returns
        ' with them left cleared.
        For i = 0 To state.lPairs - 1
            If state.tPair(i).Name = "cond_type" Then
                If Val(state.tPair(i).Value.Trim) = -1 Then
                    For c_index = 0 To state.lPairs - 1
                        If state.tPair(c_index).Name = "dev_list" Then
                            gWebTempCondRef = Val(state.tPair(c_index).Value)
                            gConditionAdd = group_num
                            gConditionAddGroup = dnum
                            Exit For
                        End If
                    Next c_index
                    Exit Sub
                End If
            ElseIf state.tPair(i).Name.StartsWith("CancelAdd") = True Then
                Exit Sub
            End If
        Next
        updt_time = False
        ' The last of time_cond, new_cond or addbutton in posting order decides. A time_cond alone
        ' stores its value in gTimeCondSelect and returns with the add globals restored, adding
        ' nothing.
        For i = 0 To state.lPairs - 1
            If state.tPair(i).Name = "time_cond" Then
                gTimeCondSelect = Val(state.tPair(i).Value.Trim)
                updt_time = True
            ElseIf state.tPair(i).Name = "new_cond" Then
                updt_time = False
            ElseIf state.tPair(i).Name.StartsWith("addbutton") = True Then
                updt_time = False
            End If
        Next i
        If updt_time Then
            'get Scheduler to refresh the page
            gConditionAdd = group_num
            gConditionAddGroup = dnum
            Exit Sub
        End If
        'first check for a delete request
        action_mode = 0
        ' Only the first matching pair counts. Names carry their targets: del_2_3 gives group
        ' t_num 2 and position cond 3, and edit_2_3 gives t_num 2 and subaction 3.
        For j = 0 To state.lPairs - 1
            If state.tPair(j).Name.ToLower.StartsWith("del_") Then
                action_mode = 2
                tStr = Split(state.tPair(j).Name, "_")
                t_num = CType(Val(tStr(1).Trim), Short)
                cond = CType(Val(tStr(2).Trim), Short)
                Exit For
            ElseIf state.tPair(j).Name = "add" Then
                ' Adding a condition also clears bit &H1000 of tEvent.misc.
                tEvent.misc = tEvent.misc And (Not &H1000)
                If Not action_mode = 4 Then
                    action_mode = 1
                End If
                Exit For
            ElseIf state.tPair(j).Name.ToLower.StartsWith("edit_") Then
                action_mode = 4
                tStr = Split(state.tPair(j).Name, "_")
                t_num = CType(Val(tStr(1).Trim), Short)
                subaction = CType(Val(tStr(2).Trim), Short)
                Exit For
            ElseIf state.tPair(j).Name.ToLower = "edit" And state.tPair(j).Value.ToLower = "edit" Then
                action_mode = 5
                Exit For
            End If
        Next

        'rebuild conditions
        'use tempdevref as condition list keeper
        pCondLine = 0

        ' The device picked in an earlier post (stored in gWebTempCondRef) is the default when
        ' this post has no dev_list.
        tempdevref = gWebTempCondRef
        ' rpair is sized for every pair and trimmed after the loop to rpair_index entries; with
        ' none kept, ReDim Preserve to -1 leaves an empty array.
        ReDim rpair(state.lPairs - 1)
        rpair_index = 0
        flag_html = False
        ' This loop runs after the action pass, and later pairs overwrite earlier ones. An orindex
        ' pair therefore replaces the t_num taken from a del_ or edit_ name, and curr plus one
        ' replaces cond.
        For j = 0 To state.lPairs - 1
            Select Case state.tPair(j).Name
                Case "c_mon"
                    ' Bits run Monday 1 through Sunday 64; for example, c_mon and c_fri give 1 Or
                    ' 16 = 17.
                    pCondLine = pCondLine Or 1
                Case "c_tue"
                    pCondLine = pCondLine Or 2
                Case "c_wed"
                    pCondLine = pCondLine Or 4
                Case "c_thur"
                    pCondLine = pCondLine Or 8
                Case "c_fri"
                    pCondLine = pCondLine Or 16
                Case "c_sat"
                    pCondLine = pCondLine Or 32
                Case "c_sun"
                    pCondLine = pCondLine Or 64
                Case "cond_type"
                    cond_type = Val(state.tPair(j).Value)
                Case "pi_name"
                    If state.tPair(j).Value <> "" Then
                        pluginname = state.tPair(j).Value
                    End If
                Case "pi_cond_name"
                    If state.tPair(j).Value <> "" Then
                        pluginselect = state.tPair(j).Value
                    End If
                Case "pi_condition"
                    If state.tPair(j).Value <> "" Then
                        pluginaction = state.tPair(j).Value
                    End If
                Case "pi_condition2"
                    If state.tPair(j).Value <> "" Then
                        pluginsubactiontext = state.tPair(j).Value
                    End If
                ' A non-numeric orindex makes CType raise, and the error is skipped, so t_num
                ' keeps its earlier value.
                Case "orindex"
                    t_num = CType(state.tPair(j).Value, Short)
                Case "io_cond"
                    io_cond = state.tPair(j).Value
                Case "unit_num"
                    select_type = state.tPair(j).Value
                Case "point_num"
                    value_num = state.tPair(j).Value
                Case "value_num"
                    pluginactiontext = state.tPair(j).Value
                Case "io_dig"
                    use_dig = True
                Case "io_analog"
                    use_dig = False
                Case "date_cond"
                    ' The value is normalized through Val, so "03" is stored as "3" and
                    ' non-numeric text as "0".
                    mo = CStr(Val(state.tPair(j).Value))
                ' Both "date" and "time" write time_cond, so whichever is posted later wins.
                Case "date"
                    time_cond = state.tPair(j).Value
                ' Here time_cond feeds cond_date, which becomes condition.condition of a time
                ' condition, unlike the gTimeCondSelect use above.
                Case "time_cond"
                    cond_date = CType(Val(state.tPair(j).Value), Short)
                ' Val("any value") is 0, so dev_cond becomes 0 and moveit records the any case.
                ' The raw text is also kept in pluginevent for the "..." range check.
                Case "dev_cond"
                    dev_cond = CType(Val(state.tPair(j).Value), Short)
                    If state.tPair(j).Value.Trim.ToLower = "any value" Then
                        moveit = True
                    End If
                    pluginevent = state.tPair(j).Value
                Case "dev_sub_cond"
                    dev_sub_cond = Val(state.tPair(j).Value)
                Case "dev_list"
                    tempdevref = Val(state.tPair(j).Value)
                Case "time"
                    time_cond = state.tPair(j).Value
                    ' The marker "bad format" has no colon and is not numeric, so the time parsers
                    ' below store nothing from it. For time subtypes 4 to 7 it contains M, so that
                    ' add is refused.
                    If time_cond.ToUpper.Contains("FROM") Then
                        time_cond = "bad format"
                    End If
                Case "curr"
                    cond = CType(Val(state.tPair(j).Value) + 1, Short)
                Case "d_w_left_value"
                    ' The value goes through Val and is kept to its last four digits: 123456 gives
                    ' "3456", and an empty value gives "0".
                    tval_Num = CType(Val(state.tPair(j).Value.Trim), Integer)
                    tval = tval_Num.ToString
                    If Len(tval) > 4 Then
                        tval = Microsoft.VisualBasic.Right(tval, 4)
                    End If
                Case "w_between_dateA"
                    tval = state.tPair(j).Value.Trim
                Case "w_between_dateB"
                    s = state.tPair(j).Value.Trim
                ' These form variants share period_unit, compare_option and period_option; only
                ' the selected cond_type reads them.
                Case "d_w_left_cond", "w_day_is_compare", "w_between_cond", "d_even_odd_cond", "moon_cond"
                    period_unit = CType(Val(state.tPair(j).Value.Trim), Integer)
                Case "d_w_left_compare", "w_between_compare", "w_day_is_dow"
                    compare_option = CType(Val(state.tPair(j).Value.Trim), Integer)
                Case "w_between_value", "w_day_is_month"
                    period_option = CType(Val(state.tPair(j).Value.Trim), Integer)
                ' Posting new_cond or new_group sets the globals directly, so the add form state
                ' survives even a successful save.
                Case "new_cond"
                    gConditionAdd = CType(Val(state.tPair(j).Value.Trim), Integer)
                Case "new_group"
                    gConditionAddGroup = CType(Val(state.tPair(j).Value.Trim), Integer)
                Case "condition_html"
                    flag_html = True
                Case "condition_edit"
                    calc_value = CType(Val(state.tPair(j).Value.Trim), Integer)
                ' These known control names are dropped rather than passed to the plugin.
                Case "ref_page" 'get rid of these
                Case "submit_conditions"
                Case "add"
                Case "edit"
                Case "editbutton"
                Case "hseventnumber"
                Case "hsdevicenumber"
                ' Names starting edit_ or editbutton. are also dropped; every other unknown pair
                ' goes to rpair.
                Case Else
                    If state.tPair(j).Name.ToLower.StartsWith("edit_") Then
                    ElseIf state.tPair(j).Name.ToLower.StartsWith("editbutton.") Then
                    Else
                        rpair(rpair_index) = state.tPair(j)
                        rpair_index += 1
                    End If
            End Select
        Next
        ReDim Preserve rpair(rpair_index - 1)
        'finally add selected condtition or action
        'add condition
        If tEvent.ev_conditions Is Nothing Then
            tEvent.ev_conditions = New ArrayListSync
        End If
        ' Builds one new condition in group t_num according to cond_type and appends it to
        ' ev_conditions.
        If action_mode = 1 Then
            condition = New EventConditionClass
            condition.orindex = t_num
            Select Case cond_type
                ' Weekday condition: the mask goes in cond_parm1, and ev_days is set to 127, every
                ' bit from 1 to 64.
                Case 9
                    condition.cond_type = 9
                    condition.cond_parm1 = pCondLine
                    tEvent.ev_days = 127
                    tEvent.ev_conditions.Add(condition)
                ' A non-empty values string for the device keyed "K" & ref selects the value-list
                ' branch.
                Case 1
                    condition.cond_value1 = ""
                    condition.cond_type = 1
                    If Lists.DeviceListSL("K" & tempdevref.ToString).values <> "" Then
                        ' Posted device text containing "..." becomes condition 13, with that text
                        ' stored as time.
                        If InStr(pluginevent, "...") > 0 Then
                            condition.condition = 13
                            condition.time = pluginevent
                        Else
                            ' Sub-conditions 14 and 15 keep the compare value in cond_parm1 and
                            ' parse a time below. Any other sub-condition becomes 11 with the
                            ' value text in time, and GoTo pend skips the time parsing.
                            If dev_sub_cond = 14 Or dev_sub_cond = 15 Then
                                condition.condition = dev_sub_cond
                            Else
                                condition.condition = 11
                                condition.time = dev_cond.ToString
                                If moveit Then
                                    condition.cond_value1 = "any"
                                End If
                                GoTo pend
                            End If
                            condition.cond_parm1 = dev_cond
                            If moveit Then
                                condition.cond_value1 = "any"
                            End If
                            ' An empty or "0" hour is normalized: ":30" and "0:30" both give
                            ' "00:30", and other colon text is kept as posted. The same rule is
                            ' repeated for the other condition types below.
                            If InStr(time_cond, ":") Then
                                timeparms = Split(time_cond, ":")
                                If timeparms(0) = "" Or timeparms(0) = "0" Then
                                    condition.time = "00:" & timeparms(1)
                                Else
                                    condition.time = time_cond
                                End If
                            Else
                                ' A plain number is taken as minutes: "90" gives "1:30", and "5"
                                ' gives "0:5" with no padding.
                                If IsNumeric(time_cond) Then
                                    condition.time = CStr((Int((Val(time_cond) / 60)))) & ":" & (Val(time_cond) Mod 60)
                                End If
                            End If
pend:
                        End If
                    Else
                        ' Without a value list, the posted dev_cond is itself the condition code.
                        condition.condition = dev_cond
                        Select Case condition.condition
                            Case 2, 3, 8, 9
                                If InStr(time_cond, ":") Then
                                    timeparms = Split(time_cond, ":")
                                    If timeparms(0) = "" Or timeparms(0) = "0" Then
                                        condition.time = "00:" & timeparms(1)
                                    Else
                                        condition.time = time_cond
                                    End If
                                Else
                                    If IsNumeric(time_cond) Then
                                        condition.time = CStr((Int((Val(time_cond) / 60)))) & ":" & (Val(time_cond) Mod 60)
                                    End If
                                End If
                            Case Else
                                ' For code 13, "10:20" is stored as "10...20", matching the range
                                ' separator used in the value-list branch.
                                If dev_cond = 13 Then
                                    If InStr(time_cond, ":") > 0 Then
                                        time_cond = Replace(time_cond, ":", "...")
                                    End If
                                End If
                                condition.time = time_cond
                        End Select
                    End If
                    ' Every device condition gets dev_ref, whichever branch built it.
                    condition.dev_ref = tempdevref
                    tEvent.ev_conditions.Add(condition)
                Case 2 'plugin event
                    condition.cond_type = 2
                    ' With a plugin HTML UI, the plugin field holds only the name and selection
                    ' joined by Chr(2), and the details come back as Save_String.
                    If flag_html Then
                        condition.plugin = pluginname & Chr(2) & pluginselect
                        ' Err is cleared first so Err.Number reflects only the plugin call. On
                        ' failure nothing is added and the add form state is restored.
                        Err.Clear()
                        condition.Save_String = gHSPI.ConditionUIHTMLProc(pluginname, rpair)
                        If Err.Number <> 0 Then
                            gConditionAdd = group_num
                            gConditionAddGroup = dnum
                            Exit Sub
                        End If
                    Else
                        ' Without HTML, all four plugin fields are joined with Chr(2) separators.
                        condition.plugin = pluginname & Chr(2) & pluginselect & Chr(2) & pluginaction & Chr(2) & pluginsubactiontext
                    End If
                    tEvent.ev_conditions.Add(condition)
                Case 3 'date
                    ' Date condition: mo goes in condition and the posted date text in time, and
                    ' ev_days is set to 127 as for weekdays.
                    condition.cond_type = 3
                    condition.condition = mo
                    condition.time = time_cond
                    tEvent.ev_days = 127
                    tEvent.ev_conditions.Add(condition)
                Case 4 'date compare
                    ' tval here comes from d_w_left_value, at most four digits.
                    condition.cond_type = 4
                    condition.cond_parm1 = period_unit
                    condition.cond_parm2 = compare_option
                    condition.cond_value1 = tval
                    tEvent.ev_conditions.Add(condition)
                Case 5 'date in range
                    ' tval normally comes from w_between_dateA; if d_w_left_value is also posted,
                    ' the later of the two supplies it.
                    condition.cond_type = 5
                    condition.cond_parm1 = period_unit
                    condition.cond_parm2 = compare_option
                    condition.cond_parm3 = period_option
                    condition.cond_value1 = tval
                    condition.cond_value2 = s
                    tEvent.ev_conditions.Add(condition)
                Case 6  ' even/odd day
                    condition.cond_type = 6
                    condition.cond_parm1 = period_unit
                    condition.cond_parm2 = compare_option
                    condition.cond_parm3 = period_option
                    tEvent.ev_conditions.Add(condition)
                Case 7  'moon phase
                    condition.cond_type = 7
                    condition.cond_parm1 = period_unit
                    tEvent.ev_conditions.Add(condition)
                Case 8  'day is
                    condition.cond_type = 8
                    condition.cond_parm1 = period_unit
                    tEvent.ev_conditions.Add(condition)
                Case 0  ' time
                    ' The time subtype from cond_date decides which time text is required.
                    condition.cond_type = 0
                    condition.condition = (cond_date)
                    ' For subtypes 4 to 7, any M after uppercasing (AM, PM, or the "bad format"
                    ' marker) returns without adding and keeps the add form state.
                    If cond_date >= 4 And cond_date <= 7 Then
                        If time_cond.ToUpper.Contains("M") Then
                            gConditionAdd = group_num
                            gConditionAddGroup = dnum
                            Exit Sub
                        End If
                        time_cond = Replace(UCase(time_cond), "PM", "")
                        time_cond = Replace(UCase(time_cond), "AM", "")
                        If InStr(time_cond, ":") Then
                            timeparms = Split(time_cond, ":")
                            If timeparms(0) = "" Or timeparms(0) = "0" Then
                                condition.time = "00:" & timeparms(1)
                            Else
                                condition.time = time_cond
                            End If
                        Else
                            If IsNumeric(time_cond) Then
                                condition.time = CStr((Int((Val(time_cond) / 60)))) & ":" & (Val(time_cond) Mod 60)
                            End If
                        End If
                    ElseIf cond_date >= 8 And cond_date <= 10 Then
                        If IsDate(time_cond) Then
                            condition.time = time_cond
                        Else
                            gConditionAdd = group_num
                            gConditionAddGroup = dnum
                            Exit Sub
                        End If
                    End If
                    tEvent.ev_conditions.Add(condition)
            End Select
        ElseIf action_mode = 2 Then
            'delete condition
            If cond > 0 Then
                ' Deletion walks the conditions in list order, counting only those whose orindex
                ' equals t_num. For example, t_num 2 and cond 3 removes the third condition of
                ' group 2.
                c_index = 1
                i = 1
                If tEvent.ev_conditions Is Nothing Then
                    tEvent.ev_conditions = New ArrayListSync
                End If
                If tEvent.ev_conditions.Count > 0 Then
                    Dim syncconditions As ArrayList
                    ' The loop reads the Synchronized view but removes from ev_conditions itself,
                    ' and it stops right after the one removal.
                    syncconditions = tEvent.ev_conditions.Synchronized
                    For Each condition2 In syncconditions
                        If Not condition2 Is Nothing Then
                            If condition2.orindex = t_num Then
                                'this is the condition we want to work with
                                If c_index = cond Then
                                    tEvent.ev_conditions.Remove(condition2)
                                    Exit For
                                Else
                                    c_index += 1
                                End If
                            End If
                        End If
                        i += 1
                    Next
                End If
            End If
        ElseIf action_mode = 3 Then
        ElseIf action_mode = 4 Then
            'set flag for editing later
            If subaction > 0 Then
                ' The same group-relative count is used, but the match only gets Temp_Flag set and
                ' nothing is removed.
                c_index = 1
                i = 1
                If tEvent.ev_conditions Is Nothing Then
                    tEvent.ev_conditions = New ArrayListSync
                End If
                If tEvent.ev_conditions.Count > 0 Then
                    Dim syncconditions As ArrayList
                    syncconditions = tEvent.ev_conditions.Synchronized
                    For Each condition2 In syncconditions
                        If Not condition2 Is Nothing Then
                            If condition2.orindex = t_num Then
                                'this is the condition we want to work with
                                If c_index = subaction Then
                                    'found the one to edit
                                    condition2.Temp_Flag = True
                                    Exit For
                                Else
                                    c_index += 1
                                End If
                            End If
                        End If
                        i += 1
                    Next
                End If
            End If
        ElseIf action_mode = 5 Then
            'save edit - conditiontext value starts at 0, edit box value starts at 1
            If calc_value <> -1 Then
                ' The calc_value-th condition of group t_num gets a fresh Save_String, built by
                ' the plugin named in pi_name from this post's rpair.
                c_index = 1
                i = 1
                If tEvent.ev_conditions Is Nothing Then
                    tEvent.ev_conditions = New ArrayListSync
                End If
                If tEvent.ev_conditions.Count > 0 Then
                    Dim syncconditions As ArrayList
                    syncconditions = tEvent.ev_conditions.Synchronized
                    For Each condition2 In syncconditions
                        If Not condition2 Is Nothing Then
                            If condition2.orindex = t_num Then
                                'this is the condition we want to work with
                                If c_index = calc_value Then
                                    'found the one to edit
                                    condition2.Save_String = gHSPI.ConditionUIHTMLProc(pluginname, rpair)
                                    Exit For
                                Else
                                    c_index += 1
                                End If
                            End If
                        End If
                        i += 1
                    Next
                End If
            End If
        End If

        ' CleanConditions runs on every path that reaches the end, including posts that matched no
        ' action; the early Exit Sub paths skip it.
        CleanConditions(tEvent)
    End Sub
End Module
