' Resolves the $-prefixed tokens used by phone-line scripts, matches dialed digits to
' phone-trigger events, and carries out confirmed voice-recognition commands for one line.
' ReplaceStrings rewrites a string in place from this line's caller-ID contact, mailbox, DTMF
' buffer, $VAR slots and global settings. ExtractFile and ReplaceVarFromVar build on that same
' state to resolve file paths and single variables. TriggerDTMF scans enabled phone-trigger events
' for the dialed digits and stores the matched event's script subroutine name in script_sp. The VR
' helpers act on the device named by TSP_OBJID, TSP_DTMF and cur_vr_phrase, so those fields must
' be set before they are called.
Imports Scheduler.Classes
Imports System.IO
Imports HomeSeerAPI

Partial Public Class hspLine

    ''' <summary>
    ''' Its value is what ReplaceStrings substitutes for the $MESSAGE_LENGTH token.
    ''' </summary>
    Private caller_id_length As Integer
    ''' <summary>
    ''' ReportError sets this to True when a script parse error is logged.
    ''' </summary>
    Dim script_exec_error As Boolean

    'special conditions for inbound calls from trunks
    Dim cid_addrbook As clsContact 'the appropriate contact information (or nothing) for the incoming call
    Dim cid_mailbox As clsMailbox 'the mailbox the incoming call is for (or nothing since the default rule uses the
    'first mailbox.
    Dim script_line As Integer          'current script line, used for error reporting
    Dim script_sp As String             'script subroutine of the matched dtmf event
    'dtmf
    Dim TSP_DTMF As Integer
    Dim TSP_OBJID As String             'device objid for the handset
    Dim cur_vr_phrase As String         'the device string used by the API
    ''' <summary>
    ''' ReplaceVarFromVar reads slots 0 through 32. ReplaceStrings reads whichever one- or two-digit
    ''' slot number follows $VAR.
    ''' </summary>
    Dim svTempVar() As Object           'values for the $VAR variables
    ''' <summary>
    ''' Holds -1 when GetDeviceRef could not resolve a device.
    ''' </summary>
    Dim TSP_HSRef As Integer
    Dim phonesum As Collection          'voicemail message summaries
    Dim intVoicemsgnum As Integer       'message index
    ''' <summary>
    ''' When empty, ReplaceStrings stores and uses "Please say yes or no." instead. The
    ''' ProcessConfirmed routines clear it so that default comes back.
    ''' </summary>
    Dim cur_confirm_phrase As String    'allows for a confirmation confirm success phrase
    Dim cur_executing_phrase As String  'allows for a confirmation executing phrase

    ''' <summary>
    ''' ProcessConfirmed_Phone compares TSP_DTMF with this value and, when they are equal, cancels
    ''' instead of running a device command.
    ''' </summary>
    Const fn_script As Integer = 93001  'function used to trigger the main session script for this line


    '-----------------------------------------------------------------------------------------------
    ' Function:     ExtractFile
    ' Inputs:       type - "$MESSAGE_FILE" for the current voicemail message
    '               stval - string containing the file after a ":"
    ' Outputs:      n/a
    ' Returns:      relative path (filename)
    ' Description:  For "$MESSAGE_FILE" returns the path of the current voicemail message and
    '               marks it as read. Otherwise the file is extracted from stval and checked
    '               to find where it exists.
    '------------------------------------------------------------------------------------------------
    Private Function ExtractFile(ByVal type As String, ByVal stval As String) As String
        Dim c As Integer
        ExtractFile = ""

        If type = "$MESSAGE_FILE" Then
            '1] find the FileName of the current message
            '2] mark the message as read
            '3] if it was not read before, trigger the MSG READ event

            Call gPhoneApp.MarkAsRead(gPhoneApp.gMessagesPath & phonesum(intVoicemsgnum).FileName)

            ' The returned path is the message folder joined with the summary's file name, so
            ' intVoicemsgnum must index a valid entry in phonesum.
            ExtractFile = gPhoneApp.gMessagesPath & phonesum(intVoicemsgnum).FileName


            ' HasBeenRead is read from the summary entry after MarkAsRead, and the read event is
            ' raised only while that flag is still false.
            If Not phonesum(intVoicemsgnum).HasBeenRead Then
                Call parent.PhoneEvent(CInt(phonesum(intVoicemsgnum).LineNum), event_values.EV_ON_ANY_MESSAGES_READ, "")
            End If
        Else
            Dim templocalvoicem As String = ""
            ' If there is no colon, InStr returns 0 and Mid starts at 1, so the whole string is
            ' taken as the file name.
            c = InStr(1, stval, ":")
            templocalvoicem = Mid(stval, c + 1)
            ' Tokens inside the name are expanded first, so a name such as "$VAR1.wav" resolves
            ' through the $VAR slots.
            ReplaceStrings(templocalvoicem)
            ' Example: "play:hello.wav" yields "hello.wav". If no such file exists as given,
            ' gPath\hello.wav is tried, and then gPath\phonewaves\hello.wav is returned without
            ' being checked.
            If Not System.IO.File.Exists(templocalvoicem.Trim) Then
                ExtractFile = gPath & "\" & templocalvoicem

                'fix invalid filepath detection
                If Dir(ExtractFile) = "" Then
                    ExtractFile = gPath & "\phonewaves\" & templocalvoicem
                End If
            Else
                ExtractFile = templocalvoicem
            End If
        End If

    End Function

    '-----------------------------------------------------------------------------------------------
    ' Function:     ReplaceVarFromVar
    ' Inputs:       stval - String containing a $ variable
    ' Outputs:      Returns the value of the $ variable, or the string with $VAR variables filled in
    '-----------------------------------------------------------------------------------------------
    Private Function ReplaceVarFromVar(ByVal stval As String) As String
        On Error Resume Next
        ' Only a string that starts with "$" is examined. Any other value comes back unchanged.
        If VarType(stval) = VariantType.String Then
            If Mid(stval, 1, 1) = "$" Then
                ' The configuration and DTMF cases match only when the whole string is exactly
                ' that token. Any other text takes the $VAR substitution path.
                Select Case stval
                    Case "$CONFIG_MIN_MESSAGE_LENGTH"
                        ReplaceVarFromVar = parent.gMinRecordTime
                        Exit Function
                    Case "$CONFIG_MAX_MESSAGE_LENGTH"
                        ReplaceVarFromVar = parent.gMaxRecordTime
                        Exit Function
                    Case "$CONFIG_HANGUP_TIMER"
                        ReplaceVarFromVar = gHangUpTimer
                        Exit Function
                    Case "$DTMF_KEY"
                        If DTMFCount > 0 Then
                            ' Returns the most recent key. Example: DTMFBuffer "123" with
                            ' DTMFCount 3 gives "3".
                            ReplaceVarFromVar = Mid(DTMFBuffer, DTMFCount, 1)
                        Else
                            ReplaceVarFromVar = ""
                        End If
                        Exit Function
                    Case "$DTMF"
                        ReplaceVarFromVar = DTMFBuffer
                        Exit Function
                    Case Else
                        If InStr(1, stval, "$VAR", vbBinaryCompare) Then
                            Dim kx As Integer = 0
                            ' Counting down replaces the two-digit slots before the one-digit
                            ' ones, so "$VAR12" is not first turned into slot 1's value followed
                            ' by "2".
                            For kx = 32 To 0 Step -1
                                stval = Replace(stval, "$VAR" & kx.ToString, svTempVar(kx))
                            Next kx
                        End If
                        ReplaceVarFromVar = stval
                        Exit Function
                End Select
            Else
                ReplaceVarFromVar = stval
            End If
        Else
            ReplaceVarFromVar = stval
        End If
    End Function
    ''' <summary>
    ''' Matches the dialed digits against enabled phone-trigger events. It stops at the first main
    ''' trigger that matches and takes that event's script subroutine name.
    ''' </summary>
    Sub TriggerDTMF(ByVal dtmf As String)
        If StringIsNullOrEmpty(dtmf) Then Exit Sub
        Dim ev As Classes.EventClass = Nothing
        Dim etrig As EvTrig_PHONE = Nothing
        Dim tests As String = ""
        Dim wasfound As Boolean
        Dim ln As Integer
        ln = Len(dtmf)
        wasfound = False
        If EventManager Is Nothing Then Exit Sub
        Try
            Dim applicableTriggers As List(Of Classes.EventClass) = EventManager.GetEventsWithTrigger(Classes.TRIGGER_TYPE.TYPE_PHONE)
            If applicableTriggers Is Nothing Then Exit Sub
            If applicableTriggers.Count < 1 Then Exit Sub

            ' ev is declared outside this loop, so after the Exit For it still refers to the
            ' matched event used below.
            For Each ev In applicableTriggers
                If ev Is Nothing Then Continue For
                If ev.MiscCheck(Classes.evMISC.DISABLED) Then Continue For

                Dim triggers() As Classes.EvTrig_BASE = ev.Triggers.GetAllMains
                If triggers Is Nothing OrElse triggers.Count < 1 Then
                    Continue For
                End If

                For Each t As Classes.EvTrig_BASE In triggers
                    'check main trigger
                    If t Is Nothing Then Continue For
                    If t.TriggerType <> TRIGGER_TYPE.TYPE_PHONE Then Continue For
                    etrig = DirectCast(t, EvTrig_PHONE)
                    ' A trigger whose digits are empty or "0" never takes part in matching.
                    If etrig.dtmf <> "" And dtmf <> "" And etrig.dtmf <> "0" Then

                        tests = etrig.dtmf
                        ' A shorter trigger is left-padded with zeros to the dialed length.
                        ' Example: trigger "5" against dialed "005" becomes "005" and matches. A
                        ' longer trigger is not padded and can only match through "??".
                        If Len(tests) < ln Then
                            Dim kx As Integer
                            For kx = 1 To (ln - Len(tests))
                                tests = "0" & tests
                            Next kx
                        End If

                        ' "??" acts as a wildcard that matches any dialed digits.
                        If tests = dtmf Or etrig.dtmf = "??" Then
                            wasfound = True
                            Exit For
                        End If
                    End If
                Next
                If wasfound Then Exit For
            Next
        Catch ex As Exception
            ' Any exception during matching is logged with the line's name and number, and the
            ' method returns without raising events or speaking.
            WriteMon("Error", "Exception in TriggerDTMF(A) for line " & gLineName & " (" & gLineNumber.ToString & "): " & ex.Message)
            Exit Sub
        End Try


        If wasfound Then
            Speak(EventName(ev))
            ' The event name is announced first, then the detected digits are reported through the
            ' parent's EV_DTMF_DETECTED event.
            Call parent.PhoneEvent(gLineNumber, event_values.EV_DTMF_DETECTED, dtmf)
            script_sp = ""
            Dim actcollection As New List(Of Classes.EvAct_BASE)
            ' Script actions are gathered from the event's own actions first, then from its
            ' group's global actions, so an event-level script takes precedence.
            If ev.Actions IsNot Nothing AndAlso ev.Actions.Count > 0 Then
                Dim acts() As Classes.EvAct_BASE = ev.Actions.GetAll
                For Each act As Classes.EvAct_BASE In acts
                    If act IsNot Nothing AndAlso act.Action_Type = ACTION_TYPE.ACTION_SCRIPT Then
                        actcollection.Add(act)
                    End If
                Next
            End If
            If ev.EvGroup IsNot Nothing AndAlso ev.EvGroup.GlobalActions IsNot Nothing AndAlso ev.EvGroup.GlobalActions.Count > 0 Then
                Dim acts() As Classes.EvAct_BASE = ev.EvGroup.GlobalActions.GetAll
                For Each act As Classes.EvAct_BASE In acts
                    If act IsNot Nothing AndAlso act.Action_Type = ACTION_TYPE.ACTION_SCRIPT Then
                        actcollection.Add(act)
                    End If
                Next
            End If
            If actcollection.Count >= 1 Then
                ' Every item was filtered to ACTION_SCRIPT above, which this typed loop relies on
                ' for its cast.
                For Each act As EvACT_SCRIPT In actcollection
                    If act Is Nothing Then Continue For
                    ' Scripts starting with "&" are skipped, and the first remaining one supplies
                    ' the subroutine name.
                    If act.Script.StartsWith("&") Then Continue For
                    script_sp = act.Script
                    ' Everything from the first "(" onward is dropped. Example: "Main(1,2)"
                    ' becomes "Main".
                    If script_sp.IndexOf("(") >= 0 Then
                        script_sp = script_sp.Substring(0, script_sp.IndexOf("("))
                    End If
                    Exit For
                Next
            End If
            Throw New Exception("ERROR TriggerDTMF of hspLine script execution method not implemented.")

        Else
            'no match for the dialed digits
            If Not wasfound And Len(dtmf) Then
                Speak("No match for entry")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Expands every known $ token in stval in place. It makes up to 10 passes, because one pass
    ''' replaces only one $VAR number and a substituted value may itself contain tokens.
    ''' </summary>
    Public Sub ReplaceStrings(ByRef stval As String)
        On Error Resume Next
        Dim kx As Integer
        Dim spos As Integer

        For kx = 1 To 10

            ' Mailbox tokens are left untouched when no mailbox is set for the call.
            If cid_mailbox Is Nothing Then
                'nothing
            Else
                'MAILBOX_CLOSED
                If (cid_mailbox.attributes And &H2) Then
                    ' When bit 2 of the mailbox attributes is set, $MAILBOX_CLOSED becomes FALSE.
                    ' When the bit is clear, it becomes TRUE.
                    stval = Replace(stval, "$MAILBOX_CLOSED", "FALSE")
                Else
                    stval = Replace(stval, "$MAILBOX_CLOSED", "TRUE")
                End If
                stval = Replace(stval, "$MAILBOX_PASSCODE", cid_mailbox.passcode)
                stval = Replace(stval, "$MAILBOX_NAME", cid_mailbox.username)
                stval = Replace(stval, "$MAILBOX_NUMBER", Convert.ToString(cid_mailbox.Number))
                stval = Replace(stval, "$MESSAGES_TOTAL", Convert.ToString(cid_mailbox.total_messages))
                stval = Replace(stval, "$MESSAGES_UNREAD", Convert.ToString(cid_mailbox.unread_messages))
                stval = Replace(stval, "$MESSAGES_READ", Convert.ToString(cid_mailbox.total_messages - cid_mailbox.unread_messages))
                ' Uses phonesum(intVoicemsgnum), so the current message index must be valid while
                ' a mailbox is set.
                stval = Replace(stval, "$MESSAGE_DATE", Format(phonesum(intVoicemsgnum).mdate, "dddd MMMM d h:mm tt"))
                stval = Replace(stval, "$MAILBOX_GREETING", cid_mailbox.greeting)
            End If

            ' Without a matching contact only $CID_MATCH_ADDRBOOK is resolved, and the other
            ' $ADDRBOOK tokens stay unresolved.
            If cid_addrbook Is Nothing Then
                stval = Replace(stval, "$CID_MATCH_ADDRBOOK", "FALSE")
            Else
                If (cid_addrbook.cidflags And 1) Then
                    stval = Replace(stval, "$ADDRBOOK_BLOCK", "TRUE")
                Else
                    stval = Replace(stval, "$ADDRBOOK_BLOCK", "FALSE")
                End If
                ' $ADDRBOOK_ANNOUNCE_TEXT must be replaced before $ADDRBOOK_ANNOUNCE, because the
                ' shorter token is a prefix of it and would otherwise eat its start.
                stval = Replace(stval, "$ADDRBOOK_ANNOUNCE_TEXT", cid_addrbook.announce_local_wav)
                If (cid_addrbook.cidflags And 2) Then
                    stval = Replace(stval, "$ADDRBOOK_ANNOUNCE", cid_addrbook.announce_local_wav)
                Else
                    stval = Replace(stval, "$ADDRBOOK_ANNOUNCE", "")
                End If
                stval = Replace(stval, "$ADDRBOOK_SPEC_ANN", cid_addrbook.announcement)
                stval = Replace(stval, "$CID_MATCH_ADDRBOOK", "TRUE")
                stval = Replace(stval, "$ADDRBOOK_CUSTOM1", Convert.ToString(cid_addrbook.custom1))
                stval = Replace(stval, "$ADDRBOOK_CUSTOM2", Convert.ToString(cid_addrbook.custom2))
                stval = Replace(stval, "$ADDRBOOK_CELL", cid_addrbook.cell_phone)
                stval = Replace(stval, "$ADDRBOOK_BUSINESS", cid_addrbook.business_phone)
                stval = Replace(stval, "$ADDRBOOK_PHONE", cid_addrbook.home_phone)
                stval = Replace(stval, "$ADDRBOOK_LAST", cid_addrbook.Last)
                stval = Replace(stval, "$ADDRBOOK_FIRST", cid_addrbook.First)
                If (cid_addrbook.cidflags And 32) Then
                    stval = Replace(stval, "$ADDRBOOK_PRIVATE", "TRUE")
                Else
                    stval = Replace(stval, "$ADDRBOOK_PRIVATE", "FALSE")
                End If
                If (cid_addrbook.cidflags And 64) Then
                    stval = Replace(stval, "$ADDRBOOK_OUT_OF_AREA", "TRUE")
                Else
                    stval = Replace(stval, "$ADDRBOOK_OUT_OF_AREA", "FALSE")
                End If
            End If


            If DTMFCount > 0 Then
                ' $DTMF_KEY and $DTMF_COUNT are replaced before $DTMF for the same prefix reason.
                stval = Replace(stval, "$DTMF_KEY", Mid(DTMFBuffer, DTMFCount, 1))
            Else
                stval = Replace(stval, "$DTMF_KEY", "")
            End If
            stval = Replace(stval, "$DTMF_COUNT", DTMFCount.ToString)
            stval = Replace(stval, "$DTMF", DTMFBuffer)
            stval = Replace(stval, "$MESSAGE_LENGTH", caller_id_length.ToString)
            If InStr(1, stval, "$VAR", vbBinaryCompare) Then
                Dim holdval As String = ""
                Dim varnum As Integer

                ' Only the first $VAR occurrence is handled in each pass. If the character after
                ' the first digit is also a digit, two digits are read as the slot number.
                spos = InStr(1, stval, "$VAR", vbBinaryCompare)
                holdval = Mid(stval, (spos + 5), 1)
                If IsNumeric(holdval) Then
                    varnum = Val(Mid(stval, (spos + 4), 2))
                Else
                    varnum = Val(Mid(stval, (spos + 4), 1))
                End If

                ' For a one-digit slot the (?!\d) lookahead stops "$VAR1" from matching inside
                ' "$VAR12". Each "$" in the value is doubled so the regex does not treat it as a
                ' group reference. Example: "$VAR3 $VAR12" resolves slot 3 in pass one and slot 12
                ' in pass two.
                stval = System.Text.RegularExpressions.Regex.Replace(stval, "\$VAR" & varnum.ToString & If(varnum < 10, "(?!\d)", ""), svTempVar(varnum).ToString.Replace("$", "$$"))
            End If
            stval = Replace(stval, "$DEFAULT_PROMPT", gExtTTSPrompt)
            stval = Replace(stval, "$INTERNAL_PROMPT", gTTSPrompt)
            stval = Replace(stval, "$EXIT_PHRASE", gIntExitAck)
            ' Time and date are taken from the clock at the moment of substitution.
            stval = Replace(stval, "$TIME", Format(Now, "h:mm tt"))
            stval = Replace(stval, "$DATE", Format(Now, "dddd, MMM d yyyy"))
            stval = Replace(stval, "$CONFIG_MIN_MESSAGE_LENGTH", parent.gMinRecordTime.ToString)
            stval = Replace(stval, "$CONFIG_MAX_MESSAGE_LENGTH", parent.gMaxRecordTime.ToString)
            stval = Replace(stval, "$CONFIG_HANGUP_TIMER", gHangUpTimer.ToString)

            stval = Replace(stval, "$CID_NAME", gCIDInfo.Name)
            stval = Replace(stval, "$CID_NUMBER", gCIDInfo.Number)
            If cur_confirm_phrase = "" Then cur_confirm_phrase = "Please say yes or no."
            stval = Replace(stval, "$VR_PHRASE_CONFIRM", cur_confirm_phrase)
            If cur_executing_phrase = "" Then cur_executing_phrase = "OK, Executing."
            stval = Replace(stval, "$VR_PHRASE_EXECUTING", cur_executing_phrase)
            stval = Replace(stval, "$VR_PHRASE", cur_vr_phrase)


            ' Passes stop once no "$" remains. A literal "$" that is not a token keeps the loop
            ' going until all 10 passes are used.
            spos = InStr(1, stval, "$")
            If spos = 0 Then Exit For
        Next
    End Sub
    Private Sub ReportError(ByVal emessage As String)
        On Error Resume Next
        WriteMon("Error", "Script parse error on line " & (script_line + 1).ToString & " " & emessage)
        script_exec_error = True
    End Sub

    Private Sub GetDeviceRef()
        ' Starts at -1 so that an exception or a missing device both leave the "not found" value.
        TSP_HSRef = -1
        Dim d1 As DeviceClass = Nothing
        Try
            d1 = VoiceCommandGetDevice(cur_vr_phrase, TSP_DTMF, cur_vr_phrase)
        Catch ex As Exception
            d1 = Nothing
            Exit Sub
        End Try
        If d1 Is Nothing Then Exit Sub
        TSP_HSRef = d1.HSRef
    End Sub
    ''' <summary>
    ''' Runs the command already confirmed for the stored device and speaks any non-blank result. It
    ''' clears the confirmation phrase so the default is restored for the next prompt.
    ''' </summary>
    Private Sub ProcessConfirmed_Phone()
        On Error Resume Next
        Dim speakresult As String = ""
        cur_confirm_phrase = ""
        If Err.Number = 0 Then
            ' fn_script cancels the pending command instead of executing it. Codes 90061 to 90063
            ' run the same call as the plain device case and differ only in the debug label.
            If TSP_DTMF = fn_script Then
                fDEBUG_VR("Recognize_Phone: Cancel DV-1")
                SubControlVR_Cancel(TSP_OBJID, TSP_DTMF, cur_vr_phrase, "")
            ElseIf TSP_DTMF >= 90061 And TSP_DTMF <= 90063 Then
                fDEBUG_VR("Recognize_Phone: Stat 1-3")
                speakresult = SubControlVR(TSP_OBJID, TSP_DTMF, cur_vr_phrase, "")
                If speakresult IsNot Nothing Then
                    If speakresult.Trim <> "" Then
                        Speak(speakresult)
                    End If
                End If
            Else
                fDEBUG_VR("Recognize_Phone: Device (plain)")
                speakresult = SubControlVR(TSP_OBJID, TSP_DTMF, cur_vr_phrase, "")
                If speakresult IsNot Nothing Then
                    If speakresult.Trim <> "" Then
                        Speak(speakresult)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears the confirmation phrase and runs the hidden variant of the command. Nothing is
    ''' spoken, and any exception is discarded.
    ''' </summary>
    Private Sub ProcessConfirmed_Hidden()
        Try
            cur_confirm_phrase = ""
            SubControlVR_Hidden(TSP_OBJID, TSP_DTMF, cur_vr_phrase, "")
        Catch ex As Exception
        End Try
    End Sub


End Class
