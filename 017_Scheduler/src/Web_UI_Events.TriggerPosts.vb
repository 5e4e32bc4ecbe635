' Applies a posted trigger-editing form to the shared temporary event gTempEV. HandleTriggerPost
' scans the posted name/value pairs in state, resets and sets bits in misc and ev_days, works out
' the trigger type and calls one handler per type. Each handler reads gTempEV again, copies its
' evref into state.EvBookmark, stores its trigger type code in ev_abs_time and copies its own
' fields from the pairs. HandleTriggerPost returns a page code: 0 stays on this page, and 1, 2 or
' 3 come from the update_trigger value. The event is saved only when the post asks to go back to
' events and no handler rejected the input.
Option Strict Off
Option Explicit On

Imports System
Imports Scheduler.Classes

Partial Module Web_UI_Events

    ''' <summary>
    ''' Handles the IR-match trigger: stores the type and takes the match value from the "trigir"
    ''' pair, where Val turns a non-numeric value into 0.
    ''' </summary>
    Public Sub HandleTriggerIRMatch(ByRef state As StateObject)

        Dim EV As EventClass = Nothing
        Dim i As Short

        ' With Resume Next, a failed conversion or property set skips only that statement and the
        ' loop carries on.
        On Error Resume Next

        EV = gTempEV
        If EV Is Nothing Then Exit Sub
        state.EvBookmark = EV.evref
        EV.ev_abs_time = trigger_type_values.TYPE_IRMATCH

        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name
                Case "trigir"
                    EV.irmatch = Val(state.tPair(i).Value)
            End Select
        Next i

    End Sub
    ''' <summary>
    ''' A manual trigger posts no fields of its own. w_Cond only chooses between the plain manual
    ''' type and the manual-with-conditions type.
    ''' </summary>
    Public Sub HandleTriggerManual(ByRef state As StateObject, ByVal w_Cond As Boolean)

        Dim EV As EventClass = Nothing

        On Error Resume Next

        EV = gTempEV
        If EV Is Nothing Then Exit Sub
        state.EvBookmark = EV.evref
        If (w_Cond) Then
            EV.ev_abs_time = trigger_type_values.TYPE_MANUAL_WCOND
        Else
            EV.ev_abs_time = trigger_type_values.TYPE_MANUAL
        End If
        
    End Sub

    ''' <summary>
    ''' Handles the phone trigger: the line number comes from "phoneline" and the phone event from
    ''' "trigphone".
    ''' </summary>
    Public Sub HandleTriggerPhone(ByRef state As StateObject)

        Dim EV As EventClass = Nothing
        Dim i As Short

        On Error Resume Next

        EV = gTempEV
        If EV Is Nothing Then Exit Sub
        state.EvBookmark = EV.evref
        EV.ev_abs_time = trigger_type_values.TYPE_PHONE

        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name
                Case "phoneline"
                    EV.phone_line = Val(state.tPair(i).Value)
                Case "trigphone"
                    ' The posted value is stored one lower, so a posted 1 becomes 0, and an empty
                    ' or non-numeric value becomes -1.
                    EV.phone_event = Val(state.tPair(i).Value) - 1
            End Select
        Next i

    End Sub

    ''' <summary>
    ''' Builds the plug-in trigger string (plug-in name, trigger name, then parameters by index,
    ''' joined with Chr(2)), stores it on the event and asks the plug-in to validate it. Returns
    ''' True when there is no temp event. Returns False when validation returns text or raises an
    ''' error.
    ''' </summary>
    Public Function HandleTriggerPlugin(ByRef state As StateObject) As Boolean

        Dim EV As EventClass = Nothing
        Dim i As Short
        Dim pname As String = ""
        Dim tname As String
        Dim s As String = ""
        Dim tTrig As String = ""
        Dim nPrm As Short
        Dim sPrm As String
        Dim FoundUI As Boolean

        On Error Resume Next

        EV = gTempEV  '  the temp one
        If EV Is Nothing Then
            HandleTriggerPlugin = True
            Exit Function
        End If

        state.EvBookmark = EV.evref
        EV.ev_abs_time = trigger_type_values.TYPE_PLUGIN

        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name
                Case "trig_name"
                    tTrig = state.tPair(i).Value
                Case "plugin_name"
                    pname = state.tPair(i).Value
            End Select
        Next i

        ' The string starts as plug-in name, Chr(2), trigger name. Parameters are appended in the
        ' loop below.
        s = pname & Chr(2) & tTrig   '  Plug-in id NOT trigger id.  That will be checked/assigned in EvaluateEvent

        '   now find all the params.  Get ready for some fancy code
        nPrm = 0
        sPrm = ""
        ' Each pass looks for the pair for index nPrm, first among names containing "param" and
        ' then among names containing "default". The index is read from the seventh or ninth
        ' character on, so "param_0" and "default_1" give 0 and 1. For param_0=A, default_1=B and
        ' param_2=C, the string grows by A, B and C in that order, and nPrm ends at 3.
        Do
            FoundUI = False
            For i = 0 To state.lPairs - 1
                sPrm = state.tPair(i).Name
                If InStr(1, sPrm, "param") <> 0 Then    '  need to separate "param" and "default"
                    If Val(Mid(sPrm, 7)) = nPrm Then
                        s = s & Chr(2) & state.tPair(i).Value
                        FoundUI = True
                        nPrm = nPrm + 1
                        Exit For
                    End If

                End If
            Next i

            ' A "param" pair wins over a "default" pair with the same index, because the default
            ' search is skipped once a param matched.
            If FoundUI Then Continue Do

            For i = 0 To state.lPairs - 1
                sPrm = state.tPair(i).Name
                If InStr(1, sPrm, "default") <> 0 Then    '  need to separate "param" and "default"
                    If Val(Mid(sPrm, 9)) = nPrm Then
                        s = s & Chr(2) & state.tPair(i).Value
                        FoundUI = True
                        nPrm = nPrm + 1
                        ' Continue Do leaves the inner For and starts the search for the next
                        ' index.
                        Continue Do
                    End If
                End If
            Next i
            ' Reached only when no pair exists for nPrm, so a gap ends the list. With param_0 and
            ' param_2, only param_0 is appended.
            Exit Do
        Loop
        '   end of madness

        EV.pi_trig_name = tTrig
        ' The string is stored before validation, so rejected input stays on the temp event and
        ' can be shown again.
        EV.pi_trigger = s

        ' Clearing here makes Err.Number below reflect only the validation call, not earlier
        ' statements skipped by Resume Next.
        Err.Clear()
        ' An empty result from the plug-in means the trigger UI values were accepted.
        tname = gHSPI.ValidateTriggerUI(pname, s)

        If tname <> "" Or Err.Number <> 0 Then
            ' something broke
            HandleTriggerPlugin = False
        Else
            HandleTriggerPlugin = True
        End If

    End Function

    ''' <summary>
    ''' Handles the POP mail trigger: the sender comes from "popadd" and the all-addresses flag
    ''' (misc bit 4) from "alladd".
    ''' </summary>
    Public Sub HandleTriggerPOP(ByRef state As StateObject)

        Dim EV As EventClass = Nothing
        Dim i As Short

        On Error Resume Next

        EV = gTempEV
        If EV Is Nothing Then Exit Sub
        state.EvBookmark = EV.evref
        EV.ev_abs_time = trigger_type_values.TYPE_POP_MAIL
        ' Clears bit 4 first, because an unchecked checkbox sends no pair. The bit ends set only
        ' if "alladd" is posted this time.
        EV.misc = EV.misc And (&HFFFFFFFFFFFFFFFB)

        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name
                Case "popadd"
                    EV.popfrom = state.tPair(i).Value
                Case "alladd"
                    EV.misc = EV.misc Or 4
            End Select
        Next i

    End Sub

    ''' <summary>
    ''' Main entry for a trigger page post. page is passed by reference and may be rewritten by the
    ''' value-change handler.
    ''' </summary>
    Public Function HandleTriggerPost(ByRef state As StateObject, ByRef page As String) As Integer

        Dim reload As Integer = 0
        Dim EV As EventClass = Nothing
        Dim t_type As trigger_type_values
        Dim i As Integer
        Dim isInternalPage As Boolean = False
        Dim isClosingPage As Boolean = False
        Dim isApplying As Boolean = False
        EV = gTempEV
        If (EV Is Nothing) Then Return reload
        state.EvBookmark = EV.evref

        ' A conditions submit is handled alone. It returns 0 at once and applies no other field of
        ' the post.
        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name
                Case "submit_conditions"
                    reload = 0
                    HandleTriggerConditions(state)
                    Return reload
            End Select
        Next i
        ' if a trigger is selected, simply reload to set the tabs
        For i = 0 To state.lPairs - 1
            ' Maps the update button to a page code: events 1, actions 2, properties 3. Applying
            ' conditions keeps the code at 0 but, like the closing buttons, allows the reset
            ' below.
            Select Case state.tPair(i).Name
                Case "update_trigger"
                    If state.tPair(i).Value = "updateGoToEvents" Then
                        isClosingPage = True
                        reload = 1
                    ElseIf state.tPair(i).Value = "updateGoToActions" Then
                        isClosingPage = True
                        reload = 2
                    ElseIf state.tPair(i).Value = "updateGoToProperties" Then
                        isClosingPage = True
                        reload = 3
                    ElseIf state.tPair(i).Value = "apply_conditions_clicked" Then
                        isApplying = True ' we want to stay on this page
                    End If
            End Select
        Next i

        ' The apply-conditions bit is cleared before the scan, so it ends set only when
        ' "apply_cond" is in this post.
        EV.misc = EV.misc And (Not &H80)


        For i = 0 To state.lPairs - 1

            If state.tPair(i).Name = "trigger_type" Then
                If IsNumeric(state.tPair(i).Value) Then
                    t_type = Val(state.tPair(i).Value)
                    ' When the chosen type differs from the stored one, only the new type is
                    ' stored. The method returns the page code found so far, so the page is
                    ' rebuilt for the new type and the other fields of this post are not applied.
                    If t_type <> EV.ev_abs_time Then
                        EV.ev_abs_time = t_type
                        ' we changed the trigger UI, reload the page
                        Return reload
                    End If
                Else
                    '  must be a plugin trigger, which have UI descriptor for IDs
                    Dim plg As String = state.tPair(i).Value

                    ' Plug-in triggers post a non-numeric name instead of a type number. A
                    ' different name, or a switch from another type, is treated like a type change
                    ' above.
                    If (plg <> EV.pi_trig_name) Or (EV.ev_abs_time <> trigger_type_values.TYPE_PLUGIN) Then
                        ' we changed the Plugin trigger UI, reload the page
                        EV.ev_abs_time = trigger_type_values.TYPE_PLUGIN
                        EV.pi_trig_name = plg
                        Return reload
                    End If

                    EV.ev_abs_time = trigger_type_values.TYPE_PLUGIN  'just in case
                    ' t_type is set so the dispatch below runs the plug-in handler.
                    t_type = trigger_type_values.TYPE_PLUGIN

                End If

                ' we have our trigger type, so clear out the sundata

                If t_type <> trigger_type_values.TYPE_MANUAL Then
                    ' When leaving the page or applying, for any type but manual: clears the apply
                    ' bit, clears ev_days except for POP mail, and clears bit &H1000 for
                    ' condition, sunrise, sunset and time. Day and security pairs that come after
                    ' trigger_type in the post then rebuild these values.
                    If (isClosingPage Or isApplying) Then
                        With EV
                            .misc = .misc And Not &H80
                            If t_type <> trigger_type_values.TYPE_POP_MAIL Then .ev_days = 0

                            If ((t_type = trigger_type_values.TYPE_CONDITION) Or (t_type = trigger_type_values.TYPE_SUNRISE) Or (t_type = trigger_type_values.TYPE_SUNSET) Or (t_type = trigger_type_values.TYPE_TIME)) Then
                                .misc = .misc And Not &H1000
                            End If
                        End With
                    End If
                End If

                ' Here ev_abs_time already equals t_type, because a different value returned early
                ' above. The sunrise/sunset handler relies on this, since it does not store a type
                ' itself.
                Select Case t_type

                    Case trigger_type_values.TYPE_TIME
                        ' A rejected time or plug-in input sets reload to 0 and marks the page as
                        ' internal, which also skips the save below.
                        If HandleTriggerTime(state) = False Then
                            isInternalPage = True
                            reload = 0
                        End If

                    Case trigger_type_values.TYPE_CONDITION
                        HandleTriggerConditions(state)

                    Case trigger_type_values.TYPE_IRMATCH
                        HandleTriggerIRMatch(state)

                    Case trigger_type_values.TYPE_MANUAL
                        HandleTriggerManual(state, False)
                        
                    Case trigger_type_values.TYPE_MANUAL_WCOND
                        HandleTriggerManual(state, True)
                        
                    Case trigger_type_values.TYPE_PHONE
                        HandleTriggerPhone(state)

                    Case trigger_type_values.TYPE_PLUGIN
                        If HandleTriggerPlugin(state) = False Then
                            isInternalPage = True
                            reload = 0
                        End If

                    Case trigger_type_values.TYPE_POP_MAIL
                        HandleTriggerPOP(state)

                    Case trigger_type_values.TYPE_RECURRING
                        HandleTriggerRecurring(state)

                    Case trigger_type_values.TYPE_STATUS_CHANGE
                        HandleTriggerStatusChange(state)

                    Case trigger_type_values.TYPE_SUNRISE

                        HandleTriggerSunrisePost(state)

                    Case trigger_type_values.TYPE_SUNSET

                        HandleTriggerSunrisePost(state)

                    Case trigger_type_values.TYPE_VALUE_CHANGE

                        ' May change page when it starts with "t113".
                        HandleTriggerFormValueChange(state, page)

                    Case trigger_type_values.TYPE_X10

                        HandleTriggerX10Post(state)

                End Select
            ElseIf state.tPair(i).Name = "security" Then
                ' The security checkbox sets bit &H1000 and lets SetSecOffset adjust the event.
                EV.misc = EV.misc Or &H1000
                SetSecOffset(EV)
            ElseIf state.tPair(i).Name = "apply_cond" Then
                EV.misc = EV.misc Or &H80
                HandleTriggerConditions(state)
            ElseIf state.tPair(i).Name = "mon" Then
                ' Each checked day adds one bit, from mon=1 to sun=64. Checking mon, wed and fri
                ' adds 1+4+16=21.
                EV.ev_days = EV.ev_days Or 1
            ElseIf state.tPair(i).Name = "tue" Then
                EV.ev_days = EV.ev_days Or 2
            ElseIf state.tPair(i).Name = "wed" Then
                EV.ev_days = EV.ev_days Or 4
            ElseIf state.tPair(i).Name = "thur" Then
                EV.ev_days = EV.ev_days Or 8
            ElseIf state.tPair(i).Name = "fri" Then
                EV.ev_days = EV.ev_days Or 16
            ElseIf state.tPair(i).Name = "sat" Then
                EV.ev_days = EV.ev_days Or 32
            ElseIf state.tPair(i).Name = "sun" Then
                EV.ev_days = EV.ev_days Or 64
            End If
        Next i

        ' Runs only when no handler rejected its input. Cancel returns to events without saving,
        ' and updateGoToEvents saves through SaveEvent before returning 1.
        If isInternalPage = False Then
            For i = 0 To state.lPairs - 1
                If state.tPair(i).Name = "update_trigger" Then
                    If state.tPair(i).Value = "cancelGoToEvents" Then
                        Return 1
                    ElseIf state.tPair(i).Value = "updateGoToEvents" Then
                        SaveEvent(page, False)
                        Return 1
                    End If
                End If
            Next i
        End If

        ' Otherwise the code from the update buttons is returned: 2 or 3 for actions or
        ' properties, or 0 to stay. Neither of these paths calls SaveEvent here.
        Return reload

    End Function

    ''' <summary>
    ''' Handles the recurring trigger: the interval comes from "secs" and "mins", plus two checkbox
    ''' flags.
    ''' </summary>
    Public Sub HandleTriggerRecurring(ByRef state As StateObject)

        Dim EV As EventClass = Nothing

        On Error Resume Next

        EV = gTempEV
        If EV Is Nothing Then Exit Sub
        state.EvBookmark = EV.evref
        EV.ev_abs_time = trigger_type_values.TYPE_RECURRING

        ' Clears misc bit 1024 and misc2 bit &H20 first, because absent checkboxes must read as
        ' unchecked. The cases below set them again when present.
        EV.misc = EV.misc And &HFFFFFFFFFFFFFBFF
        EV.misc2 = EV.misc2 And Not &H20

        Dim i As Short
        Dim tmp As Short
        For i = 0 To state.lPairs - 1

            Select Case state.tPair(i).Name
                Case "ref_hour"     ' it's just a checkbox - present is check, absent is unchecked

                    EV.misc = EV.misc Or 1024

                Case "ref_hour_once"     ' it's just a checkbox - present is check, absent is unchecked

                    EV.misc2 = EV.misc2 Or &H20

                ' Seconds from 0 to 59 are kept and other numbers become 0. A non-numeric value
                ' leaves the previous value in place.
                Case "secs"
                    If IsNumeric(state.tPair(i).Value) Then
                        tmp = Val(state.tPair(i).Value)
                        If (tmp >= 0) And (tmp <= 59) Then
                            EV.rec_secs = tmp
                        Else
                            EV.rec_secs = 0
                        End If
                    End If
                Case "mins"
                    If IsNumeric(state.tPair(i).Value) Then
                        tmp = Val(state.tPair(i).Value)
                        ' Minutes must not be negative. A negative value becomes 0, and a
                        ' non-numeric one is ignored.
                        If (tmp >= 0) And (tmp <= Short.MaxValue) Then
                            EV.rec_mins = tmp
                        Else
                            EV.rec_mins = 0
                        End If
                    End If

            End Select
        Next i

        ' A zero interval is not kept. With secs 0 and mins 0 the trigger runs every minute, while
        ' secs 30 and mins 0 keeps 30 seconds.
        If (EV.rec_mins = 0) And (EV.rec_secs = 0) Then EV.rec_mins = 1  ' default of 1 min

    End Sub

    ''' <summary>
    ''' Handles the status-change trigger: the device ref goes into ev_trig_hc, with an empty ref
    ''' stored as "0", and the status goes into ev_trig_dc.
    ''' </summary>
    Public Sub HandleTriggerStatusChange(ByRef state As StateObject)

        Dim EV As EventClass = Nothing

        On Error Resume Next

        EV = gTempEV
        If EV Is Nothing Then Exit Sub
        state.EvBookmark = EV.evref
        EV.ev_abs_time = trigger_type_values.TYPE_STATUS_CHANGE

        Dim i As Short
        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name
                Case "device_ref"
                    If state.tPair(i).Value = "" Then
                        EV.ev_trig_hc = "0"
                    Else
                        EV.ev_trig_hc = state.tPair(i).Value
                    End If
                Case "status"
                    EV.ev_trig_dc = state.tPair(i).Value
            End Select
        Next i

    End Sub

    ''' <summary>
    ''' Shared by sunrise and sunset. It stores the offset as hour:minute and whether it applies
    ''' before or after the event.
    ''' </summary>
    Public Sub HandleTriggerSunrisePost(ByRef state As StateObject)


        Dim EV As EventClass = Nothing
        Dim i As Short
        Dim ctr As Integer

        On Error Resume Next

        EV = gTempEV
        If EV Is Nothing Then
            Exit Sub
        End If
        state.EvBookmark = EV.evref

        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name
                Case "OffsetHour"
                    ' The offset is written only when an OffsetMinute pair exists. OffsetHour 1
                    ' and OffsetMinute 30 give "1:30".
                    For ctr = 0 To state.lPairs - 1
                        If state.tPair(ctr).Name = "OffsetMinute" Then
                            EV.ev_offset = state.tPair(i).Value & ":" & state.tPair(ctr).Value
                        End If
                    Next
                ' Any value other than "before" or "after" leaves ev_offset_before unchanged.
                Case "off_type"
                    If state.tPair(i).Value = "before" Then
                        EV.ev_offset_before = True
                    ElseIf state.tPair(i).Value = "after" Then
                        EV.ev_offset_before = False
                    End If
            End Select
        Next i

    End Sub

    ''' <summary>
    ''' Handles the time trigger: copies the date and builds the time. Returns False when there is
    ''' no temp event or the date is rejected.
    ''' </summary>
    Public Function HandleTriggerTime(ByRef state As StateObject) As Boolean

        Dim EV As EventClass = Nothing
        Dim i As Short
        Dim ctr As Integer
        Dim r As Boolean = True

        On Error Resume Next

        EV = gTempEV
        If EV Is Nothing Then
            HandleTriggerTime = False
            Exit Function
        End If
        state.EvBookmark = EV.evref
        EV.ev_abs_time = trigger_type_values.TYPE_TIME

        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name
                Case "date"
                    EV.ev_date = state.tPair(i).Value.Trim
                    If EV.ev_date Is Nothing Then EV.ev_date = ""
                    ' A date over 255 characters gets a prefix containing "Shorten", so posting it
                    ' again unchanged still fails the "shorten" check until the user edits it. Any
                    ' date containing "shorten" in any case is rejected.
                    If (EV.ev_date.ToLower.Contains("shorten")) Then
                        r = False
                    ElseIf (Len(EV.ev_date) > 255) Then
                        r = False
                        EV.ev_date = "Shorten to 255 chars or less: " & EV.ev_date
                    End If
                Case "TimeHour"
                    ' Builds hour:minute from TimeHour and TimeMinute, then appends the TimeAMPM
                    ' value after a space. For 7, 05 and PM the result is "7:05 PM".
                    For ctr = 0 To state.lPairs - 1
                        If state.tPair(ctr).Name = "TimeMinute" Then
                            EV.ev_time = state.tPair(i).Value & ":" & state.tPair(ctr).Value
                        End If
                    Next
                    For ctr = 0 To state.lPairs - 1
                        If state.tPair(ctr).Name = "TimeAMPM" Then
                            EV.ev_time = EV.ev_time & " " & state.tPair(ctr).Value
                        End If
                    Next
            End Select
        Next i

        HandleTriggerTime = r

    End Function
    ''' <summary>
    ''' A page name starting with "t113" only stores the device ref and renames the page to "tr13"
    ''' plus the rest, so "t113x" becomes "tr13x". The type is not changed in that case.
    ''' </summary>
    Public Sub HandleTriggerFormValueChange(ByRef state As StateObject, ByRef page As String)

        ' this handles both X10 status changes and device values changes
        Dim EV As EventClass = Nothing
        Dim i As Short
        Dim n As Integer
        Dim bIsAnyValue As Boolean

        On Error Resume Next

        EV = gTempEV
        If EV Is Nothing Then
            Exit Sub
        End If
        state.EvBookmark = EV.evref

        If (Mid(page, 1, 4) = "t113") Then
            For i = 0 To state.lPairs - 1
                Select Case state.tPair(i).Name
                    Case "device_ref"
                        EV.ev_trig_hc = state.tPair(i).Value
                End Select
            Next i
            page = "tr13" & Mid(page, 5)
            Exit Sub
        End If

        EV.ev_abs_time = trigger_type_values.TYPE_VALUE_CHANGE

        ' The comparison code starts at 0 and is then set by the "status", "value_change" and
        ' "value_change_type" pairs in post order.
        EV.ev_trig_dc = 0

        bIsAnyValue = False

        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name
                Case "device_ref"
                    EV.ev_trig_hc = state.tPair(i).Value
                    If EV.ev_trig_hc = "" Then
                        EV.ev_trig_hc = "0"
                    End If
                Case "status"
                    EV.ev_trig_dc = state.tPair(i).Value
                Case "value_change"
                    If state.tPair(i).Value = "Any Value" Then
                        ' "Any Value" sets code 4. The "-999" time marker is written again after
                        ' every later pair, so no later value can replace it.
                        EV.ev_trig_dc = 4
                        bIsAnyValue = True
                    Else
                        EV.ev_time = state.tPair(i).Value
                    End If
                Case "value_change_type"
                    n = Val(state.tPair(i).Value.Trim)
                    ' Only 2 and 5 are kept as comparison codes. Any other number, such as 3,
                    ' becomes 0.
                    Select Case n
                        Case 2  ''  was the old 2 (DimDim) or new 2 (Less) or new 3 (is)
                            EV.ev_trig_dc = 2  ' go to 2 for dimmer, these should be fractions (0-1) now
                        Case 5
                            EV.ev_trig_dc = 5

                        Case Else
                            EV.ev_trig_dc = 0
                    End Select
                Case "value_change_time"  ' this needs to be in seconds
                    ' The posted duration is converted to seconds before it is stored.
                    n = TimeStringToSeconds(state.tPair(i).Value.Trim)
                    EV.dev_value_time = n
            End Select

            If bIsAnyValue Then
                EV.ev_time = "-999"
            End If
        Next i

    End Sub
    ''' <summary>
    ''' Handles the X10 trigger: the house code and unit come in as trimmed text, and the command
    ''' number through Val.
    ''' </summary>
    Public Sub HandleTriggerX10Post(ByRef state As StateObject)

        Dim EV As EventClass = Nothing
        Dim i As Short

        On Error Resume Next

        EV = gTempEV
        If EV Is Nothing Then Exit Sub
        state.EvBookmark = EV.evref

        EV.ev_abs_time = trigger_type_values.TYPE_X10

        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name
                Case "trighouse"
                    EV.ev_trig_hc = Trim(state.tPair(i).Value)
                Case "trigunit"
                    EV.ev_trig_dc = Trim(state.tPair(i).Value)
                Case "trigcommand"
                    EV.ev_trig_func = Val(state.tPair(i).Value)
            End Select
        Next i

    End Sub

End Module
