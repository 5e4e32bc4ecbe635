Imports Scheduler.Classes
Imports HomeSeerAPI
Partial Public Class hspLine


#Region "IF Statement Support"
    ''' <summary>
    ''' xLine chooses which ";"-separated part of sLine to run: 0 is the action itself, 1 the true
    ''' branch and 2 the false branch when this method calls itself for a condition.
    ''' </summary>
    Private Sub ExecuteCommand(ByVal sLine As String, ByVal xLine As Integer)

        ' pieces holds the ";" parts of the line and is reused by LOADVR to hold a comma-separated
        ' word list, after which the original parts are no longer available in this call.
        Dim pieces() As String
        Dim action As String = ""
        Dim parms As String = ""
        Dim result As Integer
        Dim i As Integer
        Dim WavFile As String = ""
        Dim evt As EventClass = Nothing
        Dim d As DeviceClass = Nothing

        ' With this in force every failing statement is simply skipped, so a missing branch, a bad
        ' index or a failed lookup does not stop the script; the code depends on testing
        ' Err.Number right after the statements whose failure changes the outcome.
        On Error Resume Next

        ' Only a value of exactly 1 turns on per-line tracing; CurrLine is logged as it stands,
        ' while the parse error message below adds 1 to it.
        If gIVRDebug = 1 Then 'do some logging
            WriteMon("Phone Line " & gLineNumber.ToString, "Processing line: " & CurrLine.ToString & "->" & sLine)
        End If

        pieces = Split(sLine, ";")
        ' Cleared here so that the test after the next Split reflects only a failure to reach
        ' pieces(xLine), for example a condition line with no false branch when xLine is 2.
        Err.Clear()

        ' stuff(0) becomes the keyword and stuff(1) the parameters; anything after a second ":" is
        ' dropped, which is why SPEAK, RECORD and VBSCRIPT re-read their text from sLine itself.
        Dim stuff() As String = Split(pieces(xLine), ":")
        If Err.Number <> 0 Then
            Err.Clear()

            ' LogScriptError indexes pieces(xLine) again, so when that part does not exist this
            ' call fails too and the second Err test ends the whole script instead of just
            ' logging.
            LogScriptError("Missing "":"" ->" & pieces(xLine))
            If Err.Number <> 0 Then
                WriteMon("Error", "Parse error on line " & (CurrLine + 1).ToString & " Possible missing action")
                EndScript = True
            End If
            Exit Sub

        End If

        action = stuff(0)
        ' A part with no ":" yields a one-element array, so this assignment fails, is skipped by
        ' On Error Resume Next, and parms keeps its initial empty value.
        parms = stuff(1)
        parms = parms.Trim
        action = action.Trim

        ' Only the first character is tested, so "#" and anything starting with it, such as
        ' "#NOTE", is skipped as a comment.
        If Mid(action, 1, 1) = "#" Then
            'this line is a comment, exit
            PointerPastRecord()
            Exit Sub

        End If

        If action Is Nothing Then action = ""
        If parms Is Nothing Then parms = ""

        ' Keywords are matched exactly and case-sensitively after trimming; an unmatched keyword
        ' reaches the final Case Else, which logs it and returns without calling
        ' PointerPastRecord.
        Select Case action
            Case "DTMF"
                ' The parameter text goes to the driver unchanged, with no ReplaceStrings
                ' substitution.
                gdriver.SendTone(parms)
                PointerPastRecord()

            ' LOADVR chooses the recognition vocabulary: the internal or external library, a
            ' yes/no confirmation set, or an explicit comma-separated list of words taken from the
            ' script.
            Case "LOADVR"
                ' Both library branches put recognition back into command mode with rule 99999,
                ' the same rule WAITVR restores when it finishes; the start/stop pair runs only
                ' while bIgnoreOpen is still set from a GOTO.
                If parms = "#VR_EXTERNAL" Then
                    UnloadVRLib()

                    VRMode = VR_Mode_for_Dequeue.Command
                    gdriver.EnableRecognitionRule(99999)

                    If bIgnoreOpen Then
                        StartListening(True)
                        StopListening()
                    End If
                    PointerPastRecord()
                    Exit Sub
                ElseIf parms = "#VR_INTERNAL" Then
                    LoadVRLib()


                    VRMode = VR_Mode_for_Dequeue.Command
                    gdriver.EnableRecognitionRule(99999)
                    If bIgnoreOpen Then
                        StartListening(True)
                        StopListening()
                    End If
                    PointerPastRecord()
                    Exit Sub
                ElseIf parms = "#VR_YESNO" Then
                    ' Listening is stopped before switching to Confirm mode so the new rule starts
                    ' from VC_YES rather than any earlier command rule.
                    StopListening()
                    VRMode = VR_Mode_for_Dequeue.Confirm

                    gdriver.EnableRecognitionRule(VC_YES)
                    PointerPastRecord()
                    Exit Sub

                ElseIf parms = "" Then
                    ' The message shows an empty parameter here because this branch runs only when
                    ' parms is empty.
                    LogScriptError("Unknown action for LOADVR: " & parms)

                Else

                    ' Each comma-separated word becomes its own command, so "LOADVR:yes,no,repeat"
                    ' adds three commands tagged VC_FROM_SCRIPT; words are not trimmed, so "yes,
                    ' no" adds " no" with its leading space.
                    pieces = Split(parms, ",")
                    For i = 0 To UBound(pieces)
                        AddCommand(pieces(i), VC_FROM_SCRIPT)
                    Next

                    gdriver.EnableRecognitionRule(99999)
                    VRMode = VR_Mode_for_Dequeue.Command
                    ' After the script words are loaded, recognition is switched off and the flags
                    ' mark the external vocabulary as the active one rather than the internal
                    ' library.
                    EnableRecognition(False)
                    gInternalVRLoaded = False
                    gExternalVRLoaded = True

                    PointerPastRecord()
                End If


            ' WAITVR stays on the same line until a voice command or a new DTMF key arrives; the
            ' first pass after a GOTO clears the previous result so an old lCommandID cannot
            ' satisfy the wait.
            Case "WAITVR"
                If bIgnoreOpen Then
                    lCommandID = -1
                    gVRPhrase = ""
                    ' When keys are already buffered recognition is left running, so pending DTMF
                    ' input is not interrupted.
                    If DTMFCount > 0 Then
                    Else
                        EnableRecognition(False) 'only disable if we are not pending on DTMF input
                    End If
                    bIgnoreOpen = False
                End If

                ' nDTMFCount is the key count seen when the wait last finished, so any key pressed
                ' since then ends the wait; the explicit VC_YES, VC_NO, VC_EXIT and VC_ATTENTION
                ' tests only add anything when those IDs are not positive, because a positive ID
                ' already passes the first test. Example: DTMFCount 2 and nDTMFCount 1 means one
                ' new key, so the wait ends.
                If lCommandID > 0 Or DTMFCount <> nDTMFCount Or lCommandID = VC_YES Or lCommandID = VC_NO Or lCommandID = VC_EXIT Or lCommandID = VC_ATTENTION Then
                    PauseCommands = False

                    ' Taking the new snapshot here means the next WAITVR needs a further key
                    ' before it counts DTMF input as new.
                    nDTMFCount = DTMFCount
                    VRMode = VR_Mode_for_Dequeue.Command
                    gdriver.EnableRecognitionRule(99999)
                    PointerPastRecord()
                Else
                    ' A true result from DequeueVRCommand means a held duplicate command was
                    ' released, so this pass returns at once without re-arming the timer.
                    If DequeueVRCommand() Then
                        If gDetailedLogging Then
                            WriteMon("Line " & gLineNumber.ToString, "Released a held duplicate VR command.")

                        End If
                        Exit Sub
                    Else
                        ' The wait is polled every 100 ms; recognition is switched on here only
                        ' while gWdOff is set and uzWD is not.
                        CommandTimer.Interval = 100

                        CommandTimeout(100)

                        If gWdOff And Not uzWD Then EnableRecognition(True)

                    End If
                End If
            ' CHECKVR sorts the recognised command into a category by ID range and runs the true
            ' branch only on a match; there is no false branch, and PointerPastRecord is called
            ' after the inner Select whether or not anything matched.
            Case "CHECKVR"

                ' The recognised ID and phrases are copied into the gLast and gClean fields before
                ' any branch runs, so later lines such as $EVENT_VC_CONFIRM and the DOVR actions
                ' work from this snapshot even if new recognition arrives.
                DisableListen()

                gLastVR_ID = lCommandID
                gLastPhrase = gVRPhrase
                gCleanPhrase = gCleanVRPhrase


                Select Case parms
                    Case "#VRCMD_HELP"
                        If lCommandID = VC_HELP Then
                            'true
                            ExecuteCommand(sLine, 1)
                        End If

                    Case "#VRCMD_MESSAGES"

                        If lCommandID = VC_MESSAGES Then
                            'true
                            ExecuteCommand(sLine, 1)
                        End If


                    Case "#VRCMD_EXIT"

                        If lCommandID = VC_EXIT Then
                            'true
                            ExecuteCommand(sLine, 1)
                        End If


                    Case "#VRCMD_LEAVE_MESSAGE"

                        ' Both bounds are exclusive, so the mailbox number computed below is at
                        ' least 1; for example an ID of VC_LEAVE_MESSAGE_START + 3 selects mailbox
                        ' number 3.
                        If lCommandID > VC_LEAVE_MESSAGE_START And lCommandID < VC_LEAVE_MESSAGE_END Then
                            gLastVR_ID = lCommandID
                            gLastPhrase = gVRPhrase
                            gCleanPhrase = gCleanVRPhrase

                            ' mbx is cleared first so that, when no mailbox has the computed
                            ' number, it stays Nothing instead of pointing at a mailbox from
                            ' earlier in the call.
                            mbx = Nothing


                            ' The first mailbox with a matching Number wins, so duplicate numbers
                            ' resolve to whichever comes first in the collection.
                            For Each l_MB As clsMailBox In PhoneApp.MailBoxes
                                If l_MB.Number = (lCommandID - VC_LEAVE_MESSAGE_START) Then
                                    mbx = l_MB
                                    Exit For
                                End If
                            Next


                            'true
                            ExecuteCommand(sLine, 1)
                        End If

                    Case "#VRCMD_DIAL"

                        ' The lower bound is inclusive and the upper bound exclusive, unlike the
                        ' leave-message range above.
                        If lCommandID >= VC_DIAL_START And lCommandID < VC_DIAL_END Then
                            gLastVR_ID = lCommandID
                            gLastPhrase = gVRPhrase
                            gCleanPhrase = gCleanVRPhrase
                            'true
                            ExecuteCommand(sLine, 1)
                        End If


                    Case "#VRCMD_DEVICE"

                        ' Device commands are the IDs from DV_VC_BASE up to but not including
                        ' DV_VC_ALL_21B, plus VC_CANCEL_DV_1, which removes delayed device
                        ' actions.
                        If (lCommandID >= DV_VC_BASE And lCommandID < DV_VC_ALL_21B) Or lCommandID = VC_CANCEL_DV_1 Then
                            gLastVR_ID = lCommandID
                            gLastPhrase = gVRPhrase
                            gCleanPhrase = gCleanVRPhrase
                            ' gvrDevId is read after CheckDateTimeCommands has run and only values
                            ' above zero lead to the device-specific text below.
                            CheckDateTimeCommands()

                            If (lCommandID >= DV_VC_IN_1 And lCommandID <= DV_VC_IN_2) Then
                                ' The confirmation prompt is a template with "{phrase}" replaced
                                ' by the cleaned phrase and "?" appended; for example a phrase
                                ' "turn on lamp" in a template "Did you say {phrase}" becomes "Did
                                ' you say turn on lamp?".
                                gStringVR = Replace(gDeviceVRInConfirm, "{phrase}", gCleanVRPhrase) & "?"
                            ElseIf lCommandID = VC_CANCEL_DV_1 Then
                                'remove delay from device event
                                gStringVR = Replace(gRemoveDelayDeviceConfirm, "{phrase}", gCleanVRPhrase) & "?"
                            Else
                                gStringVR = Replace(gDeviceVRConfirm, "{phrase}", gCleanVRPhrase) & "?"
                            End If
                            If gvrDevId > 0 Then

                                Err.Clear()
                                If lCommandID = VC_CANCEL_DV_1 Then 'remove delay

                                    ' Devices are keyed in colDevices by "K" followed by the
                                    ' reference number, for example "K42"; a missing key raises an
                                    ' error that On Error Resume Next skips, so both Err.Number
                                    ' and Nothing are tested before the device name is used.
                                    d = CType(colDevices("K" & gvrDevId.ToString), DeviceClass)
                                    If Err.Number <> 0 Or d Is Nothing Then
                                        ' Without a device to name, a fixed message is used
                                        ' instead of the gRemoveDelayDeviceEx template.
                                        gStringEx = "OK, removing delayed device action events for that device."
                                    Else
                                        gStringEx = Replace(gRemoveDelayDeviceEx, "{device}", DeviceName(d))
                                    End If
                                    ' d is cleared straight away so that later code in this call
                                    ' cannot use a stale device.
                                    d = Nothing

                                Else
                                    If (lCommandID >= DV_VC_IN_1 And lCommandID <= DV_VC_IN_2) Then

                                        gStringEx = Replace(gDeviceVRInEx, "{phrase}", gCleanPhrase)
                                    Else

                                        gStringEx = Replace(gDeviceVREx, "{phrase}", gCleanPhrase)
                                    End If

                                End If

                            End If

                            ExecuteCommand(sLine, 1)

                        End If



                    Case "#VRCMD_DEVSTAT"

                        ' DV_VC_STAT_3 itself is excluded here although $DEVICE_VC_CONFIRM treats
                        ' it as part of the status range.
                        If lCommandID >= DV_VC_STAT_1 And lCommandID < DV_VC_STAT_3 Then
                            gLastVR_ID = lCommandID
                            gLastPhrase = gVRPhrase
                            gCleanPhrase = gCleanVRPhrase
                            CheckDateTimeCommands()

                            ' gStringEx is set to a single space rather than an empty string for
                            ' status requests.
                            gStringEx = " "

                            'true
                            ExecuteCommand(sLine, 1)
                        End If

                    Case "#VRCMD_HOMESEER", "#VRCMD_EVENT"

                        ' Accepts plain event IDs above zero and below DV_VC_BASE, the named-event
                        ' IDs VC_EVENT_1 to VC_EVENT_5 and the remove-delay IDs VC_CANCEL_EV_1 to
                        ' VC_CANCEL_EV_2.
                        If (lCommandID > 0 And lCommandID < DV_VC_BASE) Or (lCommandID >= VC_EVENT_1 And lCommandID <= VC_EVENT_5) Or (lCommandID >= VC_CANCEL_EV_1 And lCommandID <= VC_CANCEL_EV_2) Then
                            gLastVR_ID = lCommandID
                            gLastPhrase = gVRPhrase
                            gCleanPhrase = gCleanVRPhrase

                            ' The prompt template depends on the command kind, and for the
                            ' group-and-name and plain forms also on whether the spoken phrase
                            ' contains "run event", compared in lower case.
                            If lCommandID >= VC_CANCEL_EV_1 And lCommandID <= VC_CANCEL_EV_2 Then
                                ' Remove delay from event
                                gStringVR = Replace(gRemoveDelayEventConfirm, "{phrase}", gCleanVRPhrase) & "?"
                            ElseIf lCommandID = VC_EVENT_5 Then
                                ' given event name

                                gStringVR = Replace(gEventNameConfirm, "{phrase}", gCleanVRPhrase) & "?"
                            ElseIf lCommandID >= VC_EVENT_1 And lCommandID <= VC_EVENT_2 Then
                                'given event group and name
                                If gLastPhrase.ToLower.Contains("run event") Then
                                    gStringVR = Replace(gEventInNameConfirm, "{phrase}", gCleanVRPhrase) & "?"
                                Else

                                    gStringVR = Replace(gEventInVRConfirm, "{phrase}", gCleanVRPhrase) & "?"

                                End If
                            Else
                                If gLastPhrase.ToLower.Contains("run event") Then
                                    gStringVR = Replace(gEventNameConfirm, "{phrase}", gCleanVRPhrase) & "?"
                                Else

                                    gStringVR = Replace(gEventVRConfirm, "{phrase}", gCleanVRPhrase) & "?"
                                End If

                            End If

                            Err.Clear()

                            ' IDs below DV_VC_BASE identify the event directly; larger IDs are
                            ' resolved from the spoken phrase, so the phrase snapshot above must
                            ' be taken before this lookup.
                            If gLastVR_ID < DV_VC_BASE Then
                                evt = EventManager.GetEvent(gLastVR_ID)
                            Else
                                evt = GetEventByGroupNameSub(gLastPhrase, gLastVR_ID, gCleanPhrase)
                            End If
                            ' When the event cannot be found a generic message is used and the
                            ' true branch still runs.
                            If Err.Number <> 0 Or evt Is Nothing Then

                                gStringEx = "OK, Executing."
                            Else

                                ' The execution message is chosen by command kind; IDs that fall
                                ' outside every named range, such as VC_EVENT_5 or a plain event
                                ' ID, get the "OK, running the event" text.
                                If lCommandID >= VC_CANCEL_EV_1 And lCommandID <= VC_CANCEL_EV_2 Then
                                    ' Remove delay from event
                                    gStringEx = Replace(gRemoveDelayEventEx, "{event}", evt.Name)
                                ElseIf lCommandID >= VC_EVENT_1 And lCommandID <= VC_EVENT_2 Then
                                    'given event group and name
                                    If gLastPhrase.ToLower.Contains("run event") Then
                                        gStringEx = Replace(gEventInNameEx, "{event}", evt.Name)
                                    Else

                                        gStringEx = Replace(gEventInVREx, "{event}", evt.Name)

                                    End If
                                ElseIf lCommandID >= VC_EVENT_3 And lCommandID <= VC_EVENT_4 Then
                                    If gLastPhrase.ToLower.Contains("run event") Then
                                        gStringEx = Replace(gEventNameEx, "{event}", evt.Name)
                                    Else

                                        gStringEx = Replace(gEventVREx, "{event}", evt.Name)

                                    End If
                                Else
                                    gStringEx = "OK, running the event " & evt.Name
                                End If
                            End If

                            'true
                            ExecuteCommand(sLine, 1)
                        End If

                    Case "#VRCMD_REMINDER"
                        Dim sReminderResult As String
                        ' Reminder IDs VC_REMINDER_1 to VC_REMINDER_2 use the "in" confirmation
                        ' template and VC_REMINDER_3 to VC_REMINDER_4 the plain one.
                        If lCommandID >= VC_REMINDER_1 And lCommandID <= VC_REMINDER_4 Then
                            gLastVR_ID = lCommandID
                            gLastPhrase = gVRPhrase
                            gCleanPhrase = gCleanVRPhrase
                            CheckDateTimeCommands()

                            If lCommandID >= VC_REMINDER_1 And lCommandID <= VC_REMINDER_2 Then
                                gStringVR = Replace(gRemindInVRConfirm, "{phrase}", gCleanVRPhrase) & "?"
                            Else
                                gStringVR = Replace(gRemindVRConfirm, "{phrase}", gCleanVRPhrase) & "?"
                            End If
                            ' ScheduleReminder runs here, before the true branch; a Nothing or
                            ' blank result gives the generic message, otherwise the returned text
                            ' is appended to gRemindEx after a space.
                            sReminderResult = ScheduleReminder(gLastPhrase, gLastVR_ID, gCleanPhrase)
                            If sReminderResult Is Nothing Then sReminderResult = ""
                            If sReminderResult.Trim = "" Then
                                gStringEx = "OK, scheduling the reminder."
                            Else
                                gStringEx = gRemindEx & " " & sReminderResult
                            End If
                            ExecuteCommand(sLine, 1)
                        End If

                    Case Else
                        ' An unrecognised category is logged but PointerPastRecord below still
                        ' runs, so the script carries on with the next line.
                        LogScriptError("Unknown action for CHECKVR: " & parms)

                End Select

                PointerPastRecord()


            ' Both are markers with nothing to do; LABEL lines exist only as GOTO targets.
            Case "NEXT", "#"
                PointerPastRecord()
            Case "LABEL"
                PointerPastRecord()

            ' MODVAR adds to or subtracts from a numbered script variable; the first "+" is
            ' preferred and "-" is searched only when there is no "+".
            Case "MODVAR"

                'to add to a variable
                ' MODVAR:$VAR1+3  'add
                ' MODVAR:$VAR1-3  'subtract

                result = InStr(1, parms, "+")
                ' result is the 1-based position of the operator and 0 when neither is present, in
                ' which case the If below is false and only the error is logged.
                If result = 0 Then
                    result = InStr(1, parms, "-")

                    If result = 0 Then
                        LogScriptError("Unknown action on variable, only + or - supported: " & parms)

                    End If
                End If
                If result Then

                    'adding/subtracting from a variable
                    Dim sVariable, vTemp, vValue As String

                    ' The text before the operator is the variable name, and the first four
                    ' characters, "$VAR", are dropped so the number becomes the key into
                    ' gScriptVariables.
                    sVariable = Mid(parms, 1, result - 1)


                    vTemp = Mid(sVariable, 5)

                    ' Example: "MODVAR:$VAR3+5" gives sVariable "$VAR3", key "3" and vValue "5",
                    ' so gScriptVariables("3") is increased by 5.
                    If Not IsNumeric(vTemp) Then
                        LogScriptError("Unknown variable: " & parms)

                    Else
                        vValue = Mid(parms, result + 1)

                        Select Case Mid(parms, result, 1)
                            Case "+"
                                ' CLng fails on a non-numeric amount, and On Error Resume Next
                                ' then skips the update, leaving the variable unchanged.
                                gScriptVariables(vTemp) += CLng(vValue)
                            Case "-"
                                gScriptVariables(vTemp) -= CLng(vValue)

                            Case Else
                                LogScriptError("Unknown variable operation: " & parms)

                        End Select
                    End If

                End If

                PointerPastRecord()

            ' SET stores a value in a numbered script variable; numbers are stored as written and
            ' anything else is first passed through ReplaceStrings.
            Case "SET"
                Dim var, value, result2 As String
                result2 = ""
                ' Only the first "=" splits name from value, so a value may itself contain "=".
                result = InStr(1, parms, "=")

                If result Then


                    value = Mid(parms, result + 1)


                    If IsNumeric(value) Then
                        'is a number, just append it
                    Else
                        'is a string
                        result2 = value
                        ' result2 is passed to ReplaceStrings and then copied back into value, so
                        ' the stored text is whatever ReplaceStrings leaves in result2.
                        Call ReplaceStrings(result2)
                        value = result2
                    End If

                    ' An empty value, whether written empty or emptied by substitution, is
                    ' rejected and the variable keeps its old contents.
                    If Len(value) = 0 Then
                        LogScriptError("Missing value: " & parms)

                    Else
                        ' Example: "SET:$VAR2=hello" splits at position 6, giving name "$VAR2",
                        ' key "2" and value "hello".
                        var = Mid(parms, 1, result - 1)
                        'strip $VARxx from name
                        var = Mid(var, 5)
                        If Len(var) = 0 Then

                            LogScriptError("Unkown variable (must be $VAR1->$VAR32): " & parms)

                        Else

                            gScriptVariables(var) = value

                        End If
                    End If
                Else
                    LogScriptError("Bad SET: format, use SET:$VAR1=value: " & parms)

                End If

                PointerPastRecord()

            ' IF splits parms into a subject, an operator and a target, then jumps on the subject
            ' name; every test runs part 1 when true and part 2 when false.
            Case "IF"
                Dim comparator As String = ""
                Dim comparand As Object = ""
                Dim tempCompare1 As String = ""
                Dim value As Object = ""

                ' "<>" is searched first because a ">" or "<" search would otherwise stop inside
                ' it; after that the order is ">", "<", "=". With no operator, as in
                ' "IF:$ECHO_VR;...", the subject is the whole of parms and comparator stays empty.
                result = InStr(1, parms, "<>")
                If result = 0 Then
                    result = InStr(1, parms, ">")
                    If result = 0 Then
                        result = InStr(1, parms, "<")
                        If result = 0 Then
                            result = InStr(1, parms, "=")
                        End If
                    End If
                End If

                If result Then
                    If InStr(1, parms, "<>") > 0 Then

                        ' InStr has already confirmed "<>" is present and result points at it, so
                        ' two characters are taken.
                        comparator = Mid(parms, result, 2)
                    Else
                        comparator = Mid(parms, result, 1)
                    End If
                    ' comparand and tempCompare1 both come from the same text after the operator
                    ' through EvaluateIFTarget; comparand is kept as Object for CompareNumbers and
                    ' tempCompare1 as a string for text tests.
                    comparand = Mid(parms, result + Len(comparator))

                    'is this also a variable?
                    comparand = EvaluateIFTarget(CStr(comparand))

                    tempCompare1 = Mid(parms, result + Len(comparator))
                    tempCompare1 = EvaluateIFTarget(tempCompare1)

                    ' Example: "IF:$DTMF=1234" leaves parms "$DTMF", comparator "=" and target
                    ' "1234".
                    parms = Mid(parms, 1, result - 1)
                End If

                Select Case parms
                    Case "$CID_NAME"
                        ' Caller ID name and number are compared exactly and case-sensitively, and
                        ' whatever operator was written is ignored.
                        If gCIDInfo.Name = tempCompare1 Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$CID_NUMBER"
                        If gCIDInfo.Number = tempCompare1 Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ECHO_VR"
                        If gEchoVRCommands = 1 Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If
                    Case "$TIMEOUT"

                        ' A timeout of zero or less makes $TIMEOUT always false; otherwise it is
                        ' true once the seconds since dStartTime reach the limit, for example 12
                        ' seconds elapsed against a 10 second timeout.
                        If giNoResponseTimeOut > 0 Then
                            If DateDiff("s", dStartTime, Now) >= giNoResponseTimeOut Then
                                ExecuteCommand(sLine, 1)
                            Else
                                ExecuteCommand(sLine, 2)
                            End If
                        Else
                            ExecuteCommand(sLine, 2)

                        End If
                    Case "$ADDRBOOK_ANNOUNCE_TEXT"
                        ' Compared case-insensitively through UCase on both sides.
                        If UCase(curr_cid_address_data.announce_local_wav) = UCase(tempCompare1) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)

                        End If
                    Case "$ADDRBOOK_ANNOUNCE"

                        ' Each flag test checks one bit of the contact's flags: 2 in cidflags
                        ' here, 2 in flags for $ADDRBOOK_ANN_HANGUP, and 8, 1, 32 and 64 in
                        ' cidflags for the cases below; any other bits are ignored.
                        If (curr_cid_address_data.cidflags And 2) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If
                    Case "$ADDRBOOK_ANN_HANGUP"
                        If (curr_cid_address_data.flags And 2) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_SPEC_ANN"

                        If (curr_cid_address_data.cidflags And 8) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_BLOCK"

                        If (curr_cid_address_data.cidflags And 1) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If


                    Case "$ADDRBOOK_CUSTOM1"
                        If UCase(curr_cid_address_data.custom1) = UCase(tempCompare1) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)

                        End If

                    Case "$ADDRBOOK_CUSTOM2"
                        If UCase(curr_cid_address_data.custom2) = UCase(tempCompare1) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_CID_GROUP"
                        ' The group text is trimmed and lower-cased on both sides before
                        ' comparing.
                        If tempCompare1.Trim.ToLower = curr_cid_address_data.cid_group_category.Trim.ToLower Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_CID_GROUP_NUM"
                        Dim stuff2 As String

                        stuff2 = curr_cid_address_data.cid_group_category
                        ' A group that is zero or not numeric, or a target that evaluates to zero,
                        ' always gives false before any comparison.
                        If Val(stuff2) = 0 Or (Val(tempCompare1) + Val(CStr(comparand))) = 0 Then
                            ExecuteCommand(sLine, 2)
                            Exit Sub

                        End If
                        Dim x As Integer = Val(stuff2)
                        Dim y As Integer = Val(tempCompare1)
                        If y = 0 Then y = Val(CStr(comparand))
                        ' Example: group "3" with "IF:$ADDRBOOK_CID_GROUP_NUM>2" gives x 3 and y
                        ' 2, so ">" is true; only the four operators listed here can give true.
                        If (comparator = "=" And x = y) Or (comparator = "<>" And x <> y) Or (comparator = "<" And x < y) Or (comparator = ">" And x > y) Then
                            'true
                            ExecuteCommand(sLine, 1)
                        Else
                            'false
                            ExecuteCommand(sLine, 2)
                        End If
                    Case "$ADDRBOOK_CELL"
                        ' The phone tests hand the target and the stored number to
                        ' ComparePhoneNumber, so matching rules are whatever that helper applies.
                        If ComparePhoneNumber(tempCompare1, curr_cid_address_data.cell_phone) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_CELL2"

                        If ComparePhoneNumber(tempCompare1, curr_cid_address_data.cell_phone_2) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_BUSINESS"

                        If ComparePhoneNumber(tempCompare1, curr_cid_address_data.business_phone) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_BUSINESS2"

                        If ComparePhoneNumber(tempCompare1, curr_cid_address_data.business_phone_2) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_PHONE"

                        ' $ADDRBOOK_PHONE and $ADDRBOOK_HOME both test home_phone, so they give
                        ' the same result.
                        If ComparePhoneNumber(tempCompare1, curr_cid_address_data.home_phone) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_HOME"
                        If ComparePhoneNumber(tempCompare1, curr_cid_address_data.home_phone) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If


                    Case "$ADDRBOOK_HOME2"
                        If ComparePhoneNumber(tempCompare1, curr_cid_address_data.home_phone_2) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_HOMEFAX"

                        If ComparePhoneNumber(tempCompare1, curr_cid_address_data.fax_home) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_WORKFAX"

                        If ComparePhoneNumber(tempCompare1, curr_cid_address_data.fax_work) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_LAST"

                        ' These tests first check that a contact is selected and give false when
                        ' none is.
                        If curr_cid_address_data Is Nothing Then
                            ExecuteCommand(sLine, 2)
                            Exit Sub
                        End If

                        If UCase(curr_cid_address_data.Last) = UCase(tempCompare1) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If
                    Case "$ADDRBOOK_FIRST"

                        If curr_cid_address_data Is Nothing Then
                            ExecuteCommand(sLine, 2)
                            Exit Sub
                        End If

                        If UCase(curr_cid_address_data.First) = UCase(tempCompare1) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_COMPANY"

                        If curr_cid_address_data Is Nothing Then
                            ExecuteCommand(sLine, 2)
                            Exit Sub
                        End If

                        If UCase(curr_cid_address_data.company_name) = UCase(tempCompare1) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_PRIVATE"

                        If curr_cid_address_data Is Nothing Then
                            ExecuteCommand(sLine, 2)
                            Exit Sub
                        End If

                        If (curr_cid_address_data.cidflags And 32) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$ADDRBOOK_OUT_OF_AREA"

                        If curr_cid_address_data Is Nothing Then
                            ExecuteCommand(sLine, 2)
                            Exit Sub
                        End If

                        If (curr_cid_address_data.cidflags And 64) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$CID_MATCH_ADDRBOOK"
                        ' True exactly when a contact is selected, as set by ADDRESS_MATCH,
                        ' FIRST_ADDRESS or NEXT_ADDRESS.
                        If curr_cid_address_data Is Nothing Then
                            ExecuteCommand(sLine, 2)
                            Exit Sub
                        Else
                            ExecuteCommand(sLine, 1)

                        End If

                    Case "$MAILBOX_DEFAULT"
                        ' The mailbox tests read mbx, the mailbox selected earlier by CHECKVR,
                        ' DEFAULT_MAILBOX, FIRST_MAILBOX or NEXT_MAILBOX.
                        If (mbx.attributes And 8) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If


                    Case "$MAILBOX_CLOSED"
                        ' The branches are swapped here: with attribute bit 2 set the part at
                        ' index 2 runs, and with it clear the part at index 1 runs.
                        If (mbx.attributes And 2) Then
                            ExecuteCommand(sLine, 2)
                        Else
                            ExecuteCommand(sLine, 1)
                        End If

                    Case "$MAILBOX_PASSCODE"

                        ' A mailbox with an empty passcode never matches, so the part at index 2
                        ' runs whatever was entered.
                        If mbx.passcode <> "" Then
                            If tempCompare1 = mbx.passcode Then
                                ExecuteCommand(sLine, 1)
                            Else
                                ExecuteCommand(sLine, 2)
                            End If
                        Else
                            ExecuteCommand(sLine, 2)

                        End If
                    Case "$MAILBOX_NAME"
                        If UCase(mbx.username) = UCase(tempCompare1) Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$MESSAGES_TOTAL"
                        ' The message counts are compared with CompareNumbers using the operator
                        ' and target parsed above.
                        If CompareNumbers(mbx.total_messages, comparator, comparand) Then
                            ExecuteCommand(sLine, 1)

                        Else

                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$MESSAGES_UNREAD"

                        If CompareNumbers(mbx.unread_messages, comparator, comparand) Then
                            ExecuteCommand(sLine, 1)

                        Else

                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$MESSAGES_READ"

                        ' The read count is total minus unread, converted with CShort.
                        If CompareNumbers(CShort(mbx.total_messages - mbx.unread_messages), comparator, comparand) Then
                            ExecuteCommand(sLine, 1)

                        Else

                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$MAILBOX_NUMBER"

                        If CompareNumbers(mbx.Number, comparator, comparand) Then
                            ExecuteCommand(sLine, 1)

                        Else

                            ExecuteCommand(sLine, 2)
                        End If

                    Case "$DTMF_KEY"
                        ' DTMFCount is used as a 1-based position, so with buffer "12#" and count
                        ' 3 the key tested is "#".
                        If Mid(DTMFBuffer, DTMFCount, 1) = tempCompare1 Then
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)

                        End If


                    Case "$DTMF"

                        'True action=1, False=2
                        Select Case comparator
                            ' "<" and ">" compare the whole buffer numerically through Val; the
                            ' other operators fall through to an exact string match of the whole
                            ' buffer, so "1234" matches only "1234".
                            Case "<"
                                If Val(DTMFBuffer) < Val(tempCompare1) Then
                                    ExecuteCommand(sLine, 1)
                                Else
                                    ExecuteCommand(sLine, 2)
                                End If
                            Case ">"
                                If Val(DTMFBuffer) > Val(tempCompare1) Then
                                    ExecuteCommand(sLine, 1)
                                Else
                                    ExecuteCommand(sLine, 2)
                                End If
                            Case Else
                                If DTMFBuffer = tempCompare1 Then
                                    ExecuteCommand(sLine, 1)
                                Else
                                    ExecuteCommand(sLine, 2)
                                End If

                        End Select

                        Exit Select


                    Case "$DTMF_COUNT"
                        'True =1, False=2
                        If CompareNumbers(DTMFCount, comparator, comparand) Then
                            ExecuteCommand(sLine, 1)
                        Else

                            ExecuteCommand(sLine, 2)
                        End If


                    ' Rebuilds the confirmation prompt exactly as CHECKVR does, then decides from
                    ' the snapshot in gLastVR_ID whether the spoken command needs confirming.
                    Case "$EVENT_VC_CONFIRM"
                        'turn on recognition for confirmation

                        If lCommandID >= VC_CANCEL_EV_1 And lCommandID <= VC_CANCEL_EV_2 Then
                            ' Remove delay from event
                            gStringVR = Replace(gRemoveDelayEventConfirm, "{phrase}", gCleanVRPhrase) & "?"
                        ElseIf lCommandID = VC_EVENT_5 Then
                            ' given event name

                            gStringVR = Replace(gEventNameConfirm, "{phrase}", gCleanVRPhrase) & "?"
                        ElseIf lCommandID >= VC_EVENT_1 And lCommandID <= VC_EVENT_2 Then
                            'given event group and name
                            If gLastPhrase.ToLower.Contains("run event") Then
                                gStringVR = Replace(gEventInNameConfirm, "{phrase}", gCleanVRPhrase) & "?"
                            Else

                                gStringVR = Replace(gEventInVRConfirm, "{phrase}", gCleanVRPhrase) & "?"

                            End If
                        Else
                            If gLastPhrase.ToLower.Contains("run event") Then
                                gStringVR = Replace(gEventNameConfirm, "{phrase}", gCleanVRPhrase) & "?"
                            Else

                                gStringVR = Replace(gEventVRConfirm, "{phrase}", gCleanVRPhrase) & "?"
                            End If

                        End If

                        ' With date and time verification on, named-event commands go straight to
                        ' the true branch without looking up the event.
                        If gLastVR_ID >= VC_EVENT_1 And gLastVR_ID <= VC_EVENT_4 And gVerifyDateTimeCommands Then
                            ExecuteCommand(sLine, 1)
                            Exit Sub

                        End If

                        If gLastVR_ID >= VC_CANCEL_EV_1 And gLastVR_ID <= VC_CANCEL_EV_2 Then

                            'Don't check for Remove delay from event, it doesn't matter if it exists or not
                            ExecuteCommand(sLine, 1)
                            Exit Sub

                        End If

                        Err.Clear()
                        evt = Nothing

                        ' IDs below 90000 are passed to hs.GetEventByRef. IDs of 90000
                        ' or more are resolved from the spoken phrase.
                        If gLastVR_ID < DV_VC_BASE Then
                            evt = EventManager.GetEvent(gLastVR_ID)
                        Else

                            evt = GetEventByGroupNameSub(gLastPhrase, gLastVR_ID, gCleanPhrase)
                        End If
                        ' When the event cannot be found neither branch runs.
                        If Err.Number <> 0 Or evt Is Nothing Then

                            'don't process confirmation when the command is a time and the event is not found
                            'do nothing
                        Else
                            ' The event's own VoiceRecConfirm setting decides between the parts at
                            ' index 1 and 2.
                            If evt.VoiceRecConfirm() Then
                                'its a phone line event

                                ExecuteCommand(sLine, 1)
                            Else

                                ExecuteCommand(sLine, 2)

                            End If

                        End If
                        evt = Nothing
                    Case "$DEVICE_VC_CONFIRM"
                        If lCommandID >= DV_VC_IN_1 And lCommandID <= DV_VC_IN_2 Then
                            gStringVR = Replace(gDeviceVRInConfirm, "{phrase}", gCleanVRPhrase) & "?"
                        ElseIf lCommandID = VC_CANCEL_DV_1 Then
                            gStringVR = Replace(gRemoveDelayDeviceConfirm, "{phrase}", gCleanVRPhrase) & "?"
                        Else
                            gStringVR = Replace(gDeviceVRConfirm, "{phrase}", gCleanVRPhrase) & "?"
                        End If
                        ' gvrDevId is read after CheckDateTimeCommands; -1 means no device, which
                        ' is announced to the caller before the false branch runs.
                        CheckDateTimeCommands()
                        If gvrDevId <> -1 Then
                            ' bAllow starts true, so a device missing from colDevices still counts
                            ' as allowed unless a range rule below changes it.
                            Dim bAllow As Boolean = True


                            d = Nothing
                            Err.Clear()
                            d = CType(colDevices("K" & gvrDevId.ToString), DeviceClass)
                            If (Err.Number <> 0 Or d Is Nothing) Then
                                Err.Clear()

                            Else
                                ' Bit &H400 of the device's Misc value decides the default; for
                                ' example Misc &H410 has it set and Misc &H010 does not.
                                If (d.Misc And &H400) = &H400 Then
                                    bAllow = True
                                Else
                                    bAllow = False


                                End If
                            End If


                            d = Nothing


                            ' The range tests run in order and the first match wins: status
                            ' commands are never confirmed, a disallowed command in DV_VC_IN_1 to
                            ' DV_VC_CAL_3 is confirmed only with date and time verification on,
                            ' DV_VC_ALL_1 to DV_VC_ALL_21B follow gVerifyAllCommands, and
                            ' remove-delay is always confirmed.
                            If gLastVR_ID >= DV_VC_STAT_1 And gLastVR_ID <= DV_VC_STAT_3 Then
                                bAllow = False 'do not send status devices to VR if even verification in enabled
                            ElseIf gLastVR_ID >= DV_VC_IN_1 And gLastVR_ID <= DV_VC_CAL_3 Then
                                If bAllow = False Then
                                    'only allow if dev verification is active
                                    If gVerifyDateTimeCommands Then
                                        bAllow = True
                                    End If
                                End If
                            ElseIf gLastVR_ID >= DV_VC_ALL_1 And gLastVR_ID <= DV_VC_ALL_21B Then
                                bAllow = gVerifyAllCommands
                            ElseIf gLastVR_ID = VC_CANCEL_DV_1 Then
                                ' Remove delay from device event, do always
                                bAllow = True
                            End If


                            If bAllow Then

                                'true
                                ExecuteCommand(sLine, 1)

                            Else
                                'false
                                ExecuteCommand(sLine, 2)

                            End If
                        Else
                            Speak("The requested device could not be found.")
                            ExecuteCommand(sLine, 2)

                        End If

                    Case "$VR_PHRASE"
                        ' The raw recognised phrase is compared case-insensitively with the
                        ' target.
                        If UCase(gVRPhrase) = UCase(tempCompare1) Then
                            'true
                            ExecuteCommand(sLine, 1)
                        Else
                            'false
                            ExecuteCommand(sLine, 2)
                        End If
                    Case "$MESSAGE_LENGTH"
                        If CompareNumbers(MessageLength, comparator, comparand) Then
                            'true
                            ExecuteCommand(sLine, 1)
                        Else
                            'false
                            ExecuteCommand(sLine, 2)

                        End If
                    Case "$INTERNAL_CALL"
                        If gInternalCall Then
                            'return true
                            ExecuteCommand(sLine, 1)
                        Else
                            ExecuteCommand(sLine, 2)

                        End If


                    ' Any other subject is accepted only if it starts with "$VAR"; the text after
                    ' those four characters is the key into gScriptVariables.
                    Case Else
                        'unknown if condition, maybe its a script variable

                        If Mid(parms, 1, 4) = "$VAR" Then
                            'is a gScriptVariable
                            value = Mid(parms, 5)

                            ' A non-numeric key is logged but the lookup still goes ahead with it.
                            If Not IsNumeric(value) Then
                                LogScriptError("Unknown variable: " & parms)

                            End If

                            value = gScriptVariables(value)

                            ' A numeric value goes through CompareNumbers with the parsed
                            ' operator, so "$VAR1>3" works when $VAR1 holds 5; a text value is
                            ' tested only for exact, case-sensitive equality with the target.
                            If IsNumeric(value) Then

                                If CompareNumbers(value, comparator, comparand) Then
                                    ExecuteCommand(sLine, 1)
                                Else
                                    ExecuteCommand(sLine, 2)
                                End If


                            Else

                                If value = tempCompare1 Then
                                    'returns a string that matches
                                    ExecuteCommand(sLine, 1)

                                Else
                                    ExecuteCommand(sLine, 2)

                                End If
                            End If
                        Else
                            ' An unknown subject is logged and neither branch runs.
                            LogScriptError("Unknown variable: " & parms)
                            Exit Sub
                        End If
                End Select

            ' The three PLAY forms differ only in the flags set before PlayWav: foreground has
            ' both flags False, background sets IVRPlayBackGround, and background loop also sets
            ' bDoNotWait. All three skip playback while DTMF keys are buffered, so a caller who
            ' keys ahead skips the prompt.
            Case "PLAY"
                'action, file to play
                '1st:2nd

                If DTMFCount > 0 Then
                Else
                    ' The two-argument ReplaceStrings returns the substituted file name and is
                    ' also given the whole line.
                    WavFile = ReplaceStrings(parms, sLine)

                    IVRPlayBackGround = False
                    bDoNotWait = False
                    PlayWav(WavFile)
                End If
                PointerPastRecord()

            Case "PLAY_BACKGROUND"
                If DTMFCount > 0 Then
                Else
                    WavFile = ReplaceStrings(parms, sLine)
                    'save the path\file.wav
                    IVRPlayBackGround = True
                    bDoNotWait = False
                    PlayWav(WavFile)
                End If
                PointerPastRecord()

            Case "PLAY_BACKGROUND_LOOP"
                If DTMFCount > 0 Then
                Else
                    WavFile = ReplaceStrings(parms, sLine)
                    'save the path\file.wav
                    IVRPlayBackGround = True
                    bDoNotWait = True
                    PlayWav(WavFile)
                End If
                PointerPastRecord()


            ' Spoken text may contain a path with ":\", which the earlier ":" split would cut
            ' short, so when that marker is found the text is taken from sLine starting one
            ' character before it, the drive letter.
            Case "SPEAK_BACKGROUND"
                Dim result2 As Integer
                result2 = InStr(sLine, ":\")
                If result2 > 0 Then
                    parms = Mid(sLine, result2 - 1)
                End If
                ' Unlike PLAY, speech is not skipped while DTMF keys are buffered.
                ReplaceStrings(parms)

                IVRPlayBackGround = True
                bDoNotWait = False
                Speak(parms)
                PointerPastRecord()

            Case "SPEAK"
                Dim result4 As Integer
                result4 = InStr(sLine, ":\")
                If result4 > 0 Then
                    parms = Mid(sLine, result4 - 1)
                End If
                ReplaceStrings(parms)

                IVRPlayBackGround = False
                bDoNotWait = False
                Speak(parms)
                PointerPastRecord()

            ' Ends the script without calling PointerPastRecord.
            Case "HANGUP"
                WriteMon("Phone Line " & gLineNumber.ToString, "Disconnecting from IVR script")
                EndScript = True

            ' GOTO searches every script line from the top for "LABEL:" plus the exact,
            ' case-sensitive name in parms, so the first matching label wins; empty lines and
            ' lines starting with "#" are skipped.
            Case "GOTO"

                'action, line
                '1st:2nd
                'parms is where to goto
                Dim bFound As Boolean = False
                'search for the label
                For i = 0 To UBound(Lines)

                    stuff = Split(Lines(i), ";")
                    If Lines(i) <> "" And Mid(Lines(i), 1, 1) <> "#" Then 'jump over commented lines
                        If Mid(stuff(0), 1, 5) = "LABEL" Then
                            ' Position 7 is the first character after "LABEL:", so "LABEL:MENU"
                            ' yields "MENU"; because parms was trimmed, a label written "LABEL:
                            ' MENU" never matches.
                            If Mid(stuff(0), 7) = parms Then
                                'found it
                                bIgnoreOpen = True
                                CurrLine = i
                                bFound = True
                                Exit For
                            End If
                        End If
                    End If
                Next

                ' When no label is found CurrLine stays where it was, and the 20 ms timer below is
                ' still armed.
                If bFound = False Then

                    LogScriptError("GOTO label not found: " & parms)

                End If
                CommandTimer.Interval = 20
                CommandTimeout(20)
                Exit Sub
            Case "RECORD"
                WriteMon("Phone Line " & gLineNumber.ToString, "IVR RECORD: " & sLine)
                Select Case parms
                    Case "$DEFAULT_MAILBOX"
                        Dim l_MB As clsMailbox = Nothing

                        l_MB = DefaultMailBox()


                        ' Without a default mailbox there is nowhere to store the recording, so
                        ' the script is ended.
                        If l_MB Is Nothing Then
                            'no default mailbox configured, exit
                            WriteMon("Warning", "No default mailbox is configured, cannot record message")
                            EndScript = True


                        Else
                            RecordMessage(l_MB)

                        End If
                    Case "$MAILBOX"

                        ' With no selected mailbox the RECORD line does nothing but is still
                        ' passed by PointerPastRecord.
                        If mbx Is Nothing Then
                            'just ignore the record
                        Else

                            RecordMessage(mbx)
                        End If


                    Case Else
                        'must be a file
                        Dim result2 As String
                        ' The file name is taken from sLine after its first ":" so that a full
                        ' path keeps its drive colon.
                        result = InStr(1, sLine, ":")

                        result2 = Mid(sLine, result + 1)
                        ReplaceStrings(result2)

                        ' A name without ":\" is treated as relative and placed in gTempPath, so
                        ' "RECORD:msg.wav" records to gTempPath followed by "\msg.wav".
                        If InStr(1, result2, ":\") = 0 Then
                            'only path setup is relative path
                            'preface path
                            result2 = gTempPath & "\" & result2

                        End If

                        ' bDoNotReset is set before the raw recording starts.
                        bDoNotReset = True

                        StartRecordingRaw(result2)
                End Select
                PointerPastRecord()

            Case "END_RECORD"
                ' Only this exact parameter passes True as EndRecord's second argument.
                If parms = "IGNORE_LENGTH_CHECK" Then
                    EndRecord(False, True)

                Else
                    EndRecord(False, False)

                End If
                PointerPastRecord()

            ' Resetting nDTMFCount together with the buffer keeps WAITVR's new-key test working
            ' from a clean start.
            Case "CLEAR_KEY"
                DTMFCount = 0
                DTMFBuffer = ""

                nDTMFCount = 0
                PointerPastRecord()

            Case "CHECK_KEY"
                Dim result3 As Boolean
                If DTMFCount > 0 Then
                    'DTMF handling

                    result3 = False
                    ' True if any character of parms appears anywhere in the buffer; for example
                    ' parms "12" and buffer "3#1" match on "1". The match returns at once, so the
                    ' false branch runs only when nothing matched.
                    For i = 1 To Len(parms)
                        For j As Integer = 1 To Len(DTMFBuffer)
                            If Mid(parms, i, 1) = Mid(DTMFBuffer, j, 1) Then
                                'we found a match, jump to true with current line
                                ExecuteCommand(sLine, 1)
                                Exit Sub
                            End If
                        Next


                    Next
                End If

                'matching value not found
                If result3 = False Then
                    ExecuteCommand(sLine, 2)

                End If

            Case "WAIT_KEY"

                ' The first pass after a GOTO starts the no-response clock used by the timeout
                ' test below and by IF:$TIMEOUT.
                If bIgnoreOpen Then
                    dStartTime = Now
                    bIgnoreOpen = False


                End If

                If DTMFCount > 0 Then
                    'DTMF handling

                    For i = 1 To Len(parms)
                        ' Any character of parms found anywhere in the buffer ends the wait.
                        For j As Integer = 1 To Len(DTMFBuffer)
                            If Mid(parms, i, 1) = Mid(DTMFBuffer, j, 1) Then
                                'we found a match, jump past record

                                If DTMFCount > 1 Then
                                    'truncate the last entry
                                    If Mid(parms, i, 1) = "#" Then
                                        ' When the matching key is "#" and more than one key is
                                        ' buffered, the last character is removed, so "123#" with
                                        ' count 4 becomes "123" with count 3.
                                        DTMFCount -= 1
                                        DTMFBuffer = Mid(DTMFBuffer, 1, DTMFCount)
                                    End If
                                End If

                                PointerPastRecord()
                                Exit Sub
                            End If
                        Next

                    Next

                End If

                'still here so the key has not matched, reset DTMF and keep waiting
                CommandTimer.Interval = 100

                ' No match yet: the line is polled again after 100 ms.
                CommandTimeout(100)

                ' A nonzero timeout ends the wait once the elapsed seconds reach it; zero waits
                ' until a key matches.
                If giNoResponseTimeOut <> 0 Then
                    If DateDiff("s", dStartTime, Now) >= giNoResponseTimeOut Then
                        PointerPastRecord()

                    End If
                End If

            Case "WAIT_TIMEOUT"

                If parms <> "" Then

                    ' A non-numeric value goes through ReplaceStrings first; if it still is not a
                    ' number, Val gives 0, which turns the timeout off.
                    If IsNumeric(parms) Then
                        'in seconds
                        giNoResponseTimeOut = CInt(Val(parms))
                    Else
                        Call ReplaceStrings(parms)
                        giNoResponseTimeOut = CInt(Val(parms))

                    End If
                    ' The clock restarts whenever a new timeout is set, but an empty parameter
                    ' leaves both the timeout and the clock unchanged.
                    dStartTime = Now
                End If


                PointerPastRecord()

            Case "WAIT_SCRIPT"
                'wait for script in row[1]
                'row[2] is parameter
                gWaitScript = parms
                PointerPastRecord()
            Case "LOG"
                Call ReplaceStrings(parms)
                WriteMon("Phone Line " & gLineNumber.ToString, parms)
                PointerPastRecord()

            Case "DOVOICEDIAL"
                DoVoiceDial()
                PointerPastRecord()

            Case "END"
                ' END never calls PointerPastRecord, so the script stays on this line and is
                ' polled every 100 ms.
                CommandTimer.Interval = 100
                CommandTimeout(100)

            Case "ENDLOCAL"
                ' Disables the current script without calling PointerPastRecord.
                curr_scr.Enabled = False

            Case "DOVRDEVICE"
                DoVRDevice()
                PointerPastRecord()
            Case "DOVREVENT"
                DoVREvent()
                PointerPastRecord()

            Case "DOREMINDER"
                DoVRReminder()
                PointerPastRecord()

            Case "DODTMFEVENT"
                'execute the trigger DTMF event

                Dim sDigits As String = ""
                sDigits = DTMFBuffer

                ' A trailing "#" is removed, so "1234#" triggers "1234"; a "#" anywhere else is
                ' kept.
                If Right(sDigits, 1) = "#" Then
                    sDigits = Left(sDigits, Len(sDigits) - 1)
                End If
                TriggerDTMF(sDigits)
                PointerPastRecord()

            Case "FIRST_ADDRESS"
                ' The address book is 1-based; FIRST_ADDRESS and NEXT_ADDRESS share
                ' cid_address_num as the position.
                curr_cid_address_data = PhoneApp.AddressBook.Item(1)
                cid_address_num = 1
                PointerPastRecord()
            Case "NEXT_ADDRESS"
                ' Steps forward while positions remain; with 3 contacts and position 3 the false
                ' branch runs and the current contact is left unchanged.
                If cid_address_num < PhoneApp.AddressBook.Count Then
                    cid_address_num += 1
                    curr_cid_address_data = DirectCast(PhoneApp.AddressBook(cid_address_num), clsContact)
                    ExecuteCommand(sLine, 1)
                    Exit Sub
                End If

                'failed
                ExecuteCommand(sLine, 2)

            Case "ADDRESS_MATCH"

                Dim bAllSet As Boolean = False
                Dim current As clsContact = Nothing

                Dim s As String = ""

                bAllSet = False

                'just trick the parms application with the address book
                s = parms
                ' parms goes through ReplaceStrings so a value such as the caller ID number can be
                ' inserted before matching.
                ReplaceStrings(s)

                ' Pass 1 checks contacts without wildcards and pass 2 only those with wildcards,
                ' so an exact entry is preferred to a wildcard entry.
                For iPriority As Integer = 1 To 2
                    Dim itr As Integer = 0
                    For Each current In PhoneApp.AddressBook
                        ' itr counts every contact, including skipped ones, so it stays equal to
                        ' the 1-based position used to fetch the match below.
                        itr += 1

                        If iPriority = 1 Then
                            If HasWildCard(current) Then Continue For
                        ElseIf iPriority = 2 Then
                            If Not HasWildCard(current) Then Continue For
                        End If

                        ' Eight stored numbers are tested and the first contact matching any of
                        ' them is selected.
                        If ComparePhoneNumber(current.home_phone, s) Or _
                                ComparePhoneNumber(current.business_phone, s) Or _
                                ComparePhoneNumber(current.home_phone_2, s) Or _
                                ComparePhoneNumber(current.business_phone_2, s) Or _
                                ComparePhoneNumber(current.cell_phone_2, s) Or _
                                ComparePhoneNumber(current.fax_home, s) Or _
                                ComparePhoneNumber(current.fax_work, s) Or _
                                ComparePhoneNumber(current.cell_phone, s) Then
                            bAllSet = True
                            curr_cid_address_data = DirectCast(PhoneApp.AddressBook(itr), clsContact)
                            Exit For
                        End If

                    Next
                    ' A miss in pass 1 falls through to pass 2; a miss in pass 2 or any hit ends
                    ' the search.
                    If Not bAllSet Then
                        If iPriority = 1 Then
                            'try matching with wildcards
                        Else
                            Exit For
                        End If
                    Else
                        Exit For
                    End If
                Next

                If bAllSet Then
                    ExecuteCommand(sLine, 1)
                Else
                    ExecuteCommand(sLine, 2)

                End If

            Case "DEFAULT_MAILBOX"
                mbx = DefaultMailBox()


                PointerPastRecord()


            Case "FIRST_MAILBOX"
                mb_num = 1
                ' Mailboxes are 1-based and share mb_num with NEXT_MAILBOX, which moves forward
                ' and runs the true branch until the last mailbox, then runs the false branch.
                mbx = DirectCast(PhoneApp.MailBoxes(1), clsMailbox)
                PointerPastRecord()

            Case "NEXT_MAILBOX"
                'at end of list?
                If mb_num < PhoneApp.MailBoxes.Count Then
                    mb_num += 1
                    mbx = DirectCast(PhoneApp.MailBoxes(mb_num), clsMailbox)


                    ExecuteCommand(sLine, 1)
                    Exit Sub
                End If

                ExecuteCommand(sLine, 2)

            Case "FIRST_UNREAD_MESSAGE"
                'uses mbx, the current selected mailbox
                Dim amsg As clsMessageFile
                If mbx Is Nothing Then LogScriptError("Mailbox is not set, use FIRST_MAILBOX: or DEFAULT_MAILBOX:")
                ' A mailbox with no unread messages runs the false branch; otherwise the unread
                ' messages are copied into a new mb_msg_list and the position reset to 1 before
                ' the true branch runs.
                If Not mbx Is Nothing AndAlso mbx.unread_messages > 0 Then
                    read_msg_num = 1
                    mb_msg_list = Nothing
                    mb_msg_list = New Collection

                    If mbx Is Nothing Then
                        LogScriptError("Mailbox is not set, use FIRST_MAILBOX: or DEFAULT_MAILBOX:")
                    Else
                        For Each amsg In mbx.messages
                            If amsg.HasBeenRead = False Then
                                'add it to the collection
                                mb_msg_list.Add(amsg)
                            End If
                        Next
                    End If

                    'execute the action
                    ExecuteCommand(sLine, 1)
                    Exit Sub
                End If

                ExecuteCommand(sLine, 2)

            ' Without a list from FIRST_UNREAD_MESSAGE or FIRST_READ_MESSAGE the false branch
            ' runs.
            Case "NEXT_UNREAD_MESSAGE"
                If mb_msg_list Is Nothing Then
                    'uh-oh error, something was missed on FIRST_ unrad message
                    'invalid action
                    'executre false

                    ExecuteCommand(sLine, 2)
                    Exit Sub

                End If

                'do we have another message
                If read_msg_num < mb_msg_list.Count Then
                    'execute the action
                    ExecuteCommand(sLine, 1)
                    ' The position is increased after the true branch has run, so that branch
                    ' still sees the previous value; with 3 messages it runs for positions 1 and
                    ' 2, after which the false branch runs.
                    read_msg_num += 1
                Else

                    ExecuteCommand(sLine, 2)

                End If


            Case "FIRST_READ_MESSAGE"
                'uses mbx, the current selected mailbox
                Dim amsg As clsMessageFile
                If mbx Is Nothing Then LogScriptError("Mailbox is not set, use FIRST_MAILBOX: or DEFAULT_MAILBOX:")
                ' Works like FIRST_UNREAD_MESSAGE but collects messages already marked as read,
                ' and needs total minus unread to be above zero.
                If Not mbx Is Nothing AndAlso (mbx.total_messages - mbx.unread_messages) > 0 Then
                    read_msg_num = 1
                    mb_msg_list = Nothing
                    mb_msg_list = New Collection

                    If mbx Is Nothing Then
                        LogScriptError("Mailbox is not set, use FIRST_MAILBOX: or DEFAULT_MAILBOX:")
                    Else
                        Dim x As Integer
                        x = CInt(mbx.total_messages - mbx.unread_messages)
                        For Each amsg In mbx.messages

                            If amsg.HasBeenRead = True Then
                                'add it to the collection
                                mb_msg_list.Add(amsg)
                            End If


                        Next
                    End If

                    'execute the action
                    ExecuteCommand(sLine, 1)
                    Exit Sub
                End If

                ExecuteCommand(sLine, 2)

            Case "NEXT_READ_MESSAGE"
                If mb_msg_list Is Nothing Then
                    'uh-oh error, something was missed on FIRST_ unrad message
                    'invalid action
                    'executre false

                    ExecuteCommand(sLine, 2)
                    Exit Sub

                End If

                'do we have another message
                If read_msg_num < mb_msg_list.Count Then
                    'execute the action
                    ExecuteCommand(sLine, 1)
                    read_msg_num += 1
                Else

                    ExecuteCommand(sLine, 2)

                End If

            Case "DELETE_MESSAGE" 'delete mesage utilizes the variables read_msg_num

                ' Deletes the message at the current list position, which is 1-based like the
                ' Collection, so a FIRST_UNREAD_MESSAGE or FIRST_READ_MESSAGE call must come
                ' first.
                gPhoneApp.MBDeleteMessage(gPhoneApp.gMessagesPath & mb_msg_list(read_msg_num).FileName)
                PointerPastRecord()

            Case "START_RING"
                'start a ringer
                Dim sTemp() As String
                ' Ringing is handled only for HIPHONE modems; on other types the line is just
                ' passed.
                If gModemType = hspenum_modemtypes.HIPHONE Then
                    If gMuteRings = 1 Then
                        gdriver.StopMuteRings(True)
                    End If

                    If parms <> "" Then

                        ' The parameter is "on,off,delay"; for example "START_RING:2,4,3" starts
                        ' the ringer with "2" and "4" and sets the initiator interval to 300.
                        sTemp = Split(parms, ",")
                        gdriver.StartRinger(CStr(sTemp(0)), CStr(sTemp(1)))
                        bRingStarted = False
                        HavePlayedRingEvent = True
                        ManualRingInitiator.Interval = CInt(Val(sTemp(2)) * 100)
                        ManualRingInitiator.Enabled = True
                    Else
                        ' With no parameter the selected contact's ring settings are used, and
                        ' nothing happens when no contact is selected.
                        If Not curr_cid_address_data Is Nothing Then
                            gdriver.StartRinger(curr_cid_address_data.RingOn, curr_cid_address_data.RingOff)
                            bRingStarted = False
                            HavePlayedRingEvent = True
                            ManualRingInitiator.Interval = CInt(Val(curr_cid_address_data.RingDelay) * 100)
                            ManualRingInitiator.Enabled = True
                        End If

                    End If

                End If
                PointerPastRecord()

            Case "STOP_RING"
                ' Stop the ringer
                StopRinger()
                PointerPastRecord()

            Case "SPEAKER_PHONE"
                'enables speaker phone
                Select Case parms
                    ' ATM2 and ATL2 are Hayes commands for speaker always on and medium speaker
                    ' volume; the speakerphone itself is switched on only for calls that are not
                    ' internal.
                    Case "ON"
                        'do stuff

                        gdriver.ModemOut("ATM2")
                        gdriver.ModemOut("ATL2")
                        gdriver.EnableSPSpeaker()

                        If gInternalCall = False Then
                            gdriver.EnableSpeakerPhone()
                        End If


                    ' Only the speaker is turned off, not the speakerphone line; any other
                    ' parameter does nothing.
                    Case "OFF"
                        'do other stuff
                        gdriver.DisableSPSpeaker()


                End Select
                PointerPastRecord()

            Case "SPEAKER_PHONE_LINE"
                Select Case parms
                    Case "ON"
                        gdriver.EnableSpeakerPhone()
                        gdriver.ModemOut("ATM2")

                    ' Disables the speakerphone; any other parameter than ON or OFF does nothing.
                    Case "OFF"
                        'do other stuff
                        gdriver.DisableSpeakerPhone()

                End Select
                PointerPastRecord()


            Case "VBSCRIPT"
                'goto is used to go to a label
                '1st:2nd   = GOTO:NAMEOFLABEL 
                'or process a line for an action
                '1st:2nd   = ISN:1->2->3
                'isn is the scriptline number.
                '1 is ok, 2 is bad, 3 is don't change the line pointer
                'action will always be 3 for not changing
                Dim sActionResult As Object
                Dim sScriptResult As String = ""
                Dim result2 As String

                'split the file
                result = InStr(1, sLine, ":")

                ' The text after the first ":" is taken from sLine and cut at the next ";", so the
                ' expression keeps any colons it contains.
                result2 = Mid(sLine, result + 1)

                'now look for the entry

                result = InStr(1, result2, ";")
                If result Then
                    result2 = Mid(result2, 1, result - 1)
                End If

                parms = result2

                ' Splitting on "$" puts each variable reference at the start of its own piece, so
                ' ReplaceStrings is applied piece by piece; for example "x = $VAR1 > 3" becomes "x
                ' = " and "$VAR1 > 3".
                Dim vbs() As String = Split(parms, "$")

                For i = 0 To UBound(vbs)

                    ' Split drops the "$" separators, so they are put back on every piece after
                    ' the first, and on the first only when the expression began with "$".
                    If i = 0 Then
                        'the first
                        If Mid(parms, 1, 1) = "$" Then
                            'it was a variable, not a script
                            vbs(i) = "$" & vbs(i)

                        End If
                    Else
                        'all others
                        vbs(i) = "$" & vbs(i)

                    End If
                    sScriptResult = vbs(i)

                    Call ReplaceStrings(sScriptResult)

                    vbs(i) = sScriptResult
                Next
                sScriptResult = Microsoft.VisualBasic.Join(vbs, "")

                ' The statement's result is converted with CBool, so only a value that converts to
                ' True runs the part at index 1.
                sActionResult = RunScriptStatement(sScriptResult)
                If CBool(sActionResult) = True Then
                    ExecuteCommand(sLine, 1)
                Else
                    ExecuteCommand(sLine, 2)
                End If

            Case Else
                ' Unknown keywords are logged and the method returns without calling
                ' PointerPastRecord.
                LogScriptError("Invalid command: " & action)
                Exit Sub

        End Select
    End Sub

#End Region

End Class
