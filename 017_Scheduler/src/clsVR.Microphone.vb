' Handles one phrase recognized from a microphone and routes it by numeric Phrase_ID ranges. IDs
' from 410000 to 419999 are matched against each event's Voice_Rec_Tag. The first match is queued
' on RecognitionQueue, any later matches wait on DupeQueue, and MREV_Rec is signaled. All other
' IDs first go through the configured voice triggers, then through the built-in command ranges,
' which either run at once or ask for confirmation. Confirmation spans two calls through the
' shared fields mDoIt, mLastCommand, mLastCommandID, mLastDeviceVR and mLastEventName: the asking
' call stores the command and returns "CONFIRM", and the next call runs it when the answer parses
' as "yes". The result ("ATTENTION", "COMMAND", "CONFIRM" or empty) is returned and, on the main
' path, also sent to the speaker app's VR state.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports Scheduler.Classes
Imports System.Reflection

Partial Public Class clsVR

    ''' <summary>
    ''' vData is ByRef because the general time event path (ID 92005) rewrites vData.Parsed_Phrase,
    ''' replacing an event name with an EVREF token, and the caller sees that change.
    ''' </summary>
    Private Function Recognize_Microphone(ByRef vData As RecognitionInfo) As String
        Dim strParsedPhrase As String = ""
        Dim strResults As String = ""
        Dim strResponse As String = ""

        ' strParsedPhrase is the working copy that is stored as mLastCommand and passed to the
        ' command handlers; it is refreshed whenever vData.Parsed_Phrase is rewritten below.
        strParsedPhrase = vData.Parsed_Phrase
        ' mLastVRPhrase fills the {phrase} in confirmation prompts and is spoken on execution; on
        ' an answering call it holds the spoken answer, which is why the stored mLastCommand is
        ' used for matching then.
        mLastVRPhrase = vData.Raw_Phrase 'actual spoken words
        gLegacyVR.SetLastVR(vData.Raw_Phrase, vData.Parsed_Phrase, 0, vData.Host, "")

        fDEBUG_VR("Recognize_Microphone: vData.Phrase_ID=" & vData.Phrase_ID.ToString & ", Raw=" & vData.Raw_Phrase & ", Parsed=" & vData.Parsed_Phrase)
        Dim Confirm As Boolean = False
        Dim ConfirmString As String = ""
        Dim DeviceVRName As String = ""
        ' ID 0 returns an empty string without touching mDoIt or the VR state, so a pending
        ' confirmation survives an unrecognized utterance.
        If vData.Phrase_ID = 0 Then
            gSpeech.speakdev(100, "I don't understand", True, vData.Host, True, True)
            Recognize_Microphone = ""
            Exit Function
        ElseIf vData.Phrase_ID >= 410000 And vData.Phrase_ID <= 419999 Then
            'This is a command for the Alexa emulator!
            Dim ListOfTrigs As List(Of EventClass) = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_VOICE_REC)
            ' With no event carrying a voice trigger, nothing is queued and MREV_Rec is not
            ' signaled.
            If ListOfTrigs Is Nothing Then
                Recognize_Microphone = ""
                Exit Function
            ElseIf ListOfTrigs.Count < 1 Then
                Recognize_Microphone = ""
                Exit Function
            End If

            ' AnotherTimeThrough turns true at the first match, so only that match goes to
            ' RecognitionQueue; each later match is marked DupeAfterFirst and SkipAnyTrigs and
            ' goes to DupeQueue. Example: three events tagged 410005 give one entry in
            ' RecognitionQueue and two in DupeQueue.
            Dim AnotherTimeThrough As Boolean = False
            ' bCheckForMultipleTriggers latches once any trigger with TriggerSubType above 3 has
            ' been scanned, and it affects only matches found after that point in list order.
            Dim bCheckForMultipleTriggers = False
            For Each evCurEvent As EventClass In ListOfTrigs
                If evCurEvent Is Nothing Then Continue For
                Dim ThisEventsTriggerList As List(Of EvTrig_BASE) = evCurEvent.Triggers.GetAllOf(TRIGGER_TYPE.TYPE_VOICE_REC)
                If ThisEventsTriggerList Is Nothing Then Continue For
                If ThisEventsTriggerList.Count < 1 Then Continue For

                For Each evt As EvTrig_BASE In ThisEventsTriggerList
                    If evt Is Nothing Then Continue For
                    ' Triggers with subtype above 3 are never compared with the tag. Matching uses
                    ' the event's Voice_Rec_Tag, so each qualifying trigger of a matching event
                    ' yields its own queue entry.
                    If evt.TriggerSubType > 3 Then
                        bCheckForMultipleTriggers = True
                    ElseIf evCurEvent.Voice_Rec_Tag = vData.Phrase_ID Then
                        'We found an event that is completely configured, enqueue it!
                        Dim tempRecInfo As New RecognitionInfo
                        tempRecInfo.Host = vData.Host
                        tempRecInfo.Parsed_Phrase = vData.Parsed_Phrase
                        ' The queued copy carries the event's evRef as its Phrase_ID in place of
                        ' the matched tag; host and both phrases are copied unchanged.
                        tempRecInfo.Phrase_ID = evCurEvent.evRef
                        tempRecInfo.Raw_Phrase = vData.Raw_Phrase

                        tempRecInfo.DupeAfterFirst = AnotherTimeThrough
                        If Not AnotherTimeThrough Then
                            ' The first entry skips the trigger scan only when a subtype above 3
                            ' was seen earlier in the scan.
                            If bCheckForMultipleTriggers Then tempRecInfo.SkipAnyTrigs = True
                            AnotherTimeThrough = True
                            ' DupeQueue entries are released one at a time at the end of a later,
                            ' non-confirming recognition.
                            RecognitionQueue.Enqueue(tempRecInfo)
                        Else
                            tempRecInfo.SkipAnyTrigs = True
                            DupeQueue.Enqueue(tempRecInfo)
                        End If
                    End If
                Next
            Next
            'signal there is something in the recognition queue
            MREV_Rec.Set()
            ' MREV_Rec is set even when no tag matched, and this path returns an empty string
            ' without updating the VR state.
            Recognize_Microphone = ""
            Exit Function
        Else

            Try
                ' SkipAnyTrigs, which is set on the entries queued above, bypasses the
                ' voice-trigger scan, so such an entry goes straight to the Phrase_ID range
                ' handling.
                If vData.SkipAnyTrigs = False Then
                    Dim ListOfTrigs As List(Of EventClass) = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_VOICE_REC)
                    If ListOfTrigs IsNot Nothing Then
                        If ListOfTrigs.Count > 0 Then
                            For Each evCurEvent As EventClass In ListOfTrigs
                                If evCurEvent Is Nothing Then Continue For

                                ' Disabled events are skipped; GetAllMains returns main triggers
                                ' of every type, so they are filtered to voice recognition below.
                                If Not evCurEvent.MiscCheck(evMISC.DISABLED) Then
                                    Dim ThisEventsTriggerList() As EvTrig_BASE = evCurEvent.Triggers.GetAllMains

                                    If ThisEventsTriggerList IsNot Nothing Then
                                        If ThisEventsTriggerList.Count >= 1 Then
                                            For Each evt As EvTrig_BASE In ThisEventsTriggerList
                                                If evt Is Nothing Then Continue For
                                                If evt.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC Then
                                                    Dim evTrigger As EvTrig_VOICE_REC = Nothing
                                                    Try
                                                        ' A failed cast is caught, evTrigger stays Nothing,
                                                        ' and that trigger is skipped rather than aborting
                                                        ' the scan.
                                                        evTrigger = CType(evt, EvTrig_VOICE_REC)
                                                    Catch ex As Exception
                                                        evTrigger = Nothing
                                                    End Try
                                                    If evTrigger IsNot Nothing Then
                                                        ' Only triggers that report themselves as configured
                                                        ' are evaluated.
                                                        If evTrigger.TriggerConfigured Then
                                                            Dim WhenPhrase As String = vData.Parsed_Phrase
                                                            Dim Saystring As String = vData.Raw_Phrase
                                                            ' While a confirmation is pending, the stored
                                                            ' command is matched so the same trigger that asked
                                                            ' the question is found again.
                                                            If mDoIt Then
                                                                ' User is confirming a command; mLastCommand holds the "real" VR phrase to match.
                                                                WhenPhrase = mLastCommand
                                                                Saystring = mLastCommand
                                                            End If

                                                            ' The first matching configured trigger wins. Exit
                                                            ' Function returns before the DupeQueue drain; an
                                                            ' answered confirmation is cleared and its VR state set first.
                                                            If evTrigger.TriggerTrue(WhenPhrase, Saystring, 0, vData.Host, clsEventTriggerEval_VOICEREC.enumFrom.Microphone, 0) Then
                                                                'We found an event that is completely configured
                                                                If Not mDoIt And evTrigger.Misc(evTrigMISC.VOICE_CONFIRM) = True Then
                                                                    ' The trigger asks for confirmation, so the GoTo
                                                                    ' skips the range logic and lands in the prompt
                                                                    ' block. That block stores strParsedPhrase as
                                                                    ' mLastCommand and vData.Phrase_ID as
                                                                    ' mLastCommandID, sets mDoIt and returns "CONFIRM".
                                                                    Confirm = True
                                                                    ConfirmString = gEventVRConfirm
                                                                    GoTo Confirm_Command
                                                                Else
                                                                    ' When mDoIt is false the event runs immediately.
                                                                    ' When mDoIt is true it runs only on "yes". Example:
                                                                    ' a first call stored "turn on lights"; a second
                                                                    ' call answering "no" matches again through
                                                                    ' mLastCommand, but strParsedPhrase is "no", so
                                                                    ' "cancelled" is spoken.
                                                                    If strParsedPhrase = "yes" Or Not mDoIt Then
                                                                        gSpeech.speakdev(100, Replace(gEventVREx, "{event}", evCurEvent.Name), True, vData.Host, True, True)
                                                                        ' The event is not run here; an evaluation request
                                                                        ' with RecID 0 and the matched phrase is queued for
                                                                        ' the trigger evaluator.
                                                                        Trigger.TriggerEvalEnqueue(New clsEventTriggerEval_VOICEREC() With {.TimeVal = Now, .Voice_CMD = Saystring, .Host = vData.Host, .Phrase = WhenPhrase, .RecID = 0, .VRFrom = clsEventTriggerEval_VOICEREC.enumFrom.Microphone}, False)
                                                                    Else
                                                                        gSpeech.speakdev(100, "cancelled", True, vData.Host, True, True)
                                                                    End If
                                                                End If
                                                                ' Without a pending confirmation, the function's
                                                                ' return value is never assigned on this path, so
                                                                ' the caller gets Nothing and SetVRState is not
                                                                ' called.
                                                                If mDoIt Then
                                                                    mDoIt = False
                                                                    ' The result rule used throughout: an empty
                                                                    ' mIgnoreString gives "ATTENTION", anything else
                                                                    ' gives "COMMAND".
                                                                    If mIgnoreString = "" Then strResults = "ATTENTION" Else strResults = "COMMAND"
                                                                    gSpeech.REMSpeech.SetVRState(strResults, vData.Host)
                                                                    Recognize_Microphone = strResults
                                                                End If
                                                                Exit Function
                                                            End If
                                                        End If
                                                    End If
                                                End If


                                            Next
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
                ' With custom commands active, the built-in ranges are not handled; the jump to
                ' the exit label also skips SetVRState and the DupeQueue release.
                If gCustomCommandsActive Then
                    fDEBUG_VR("Recognize_Microphone: Custom commands active, exiting.")
                    Recognize_Microphone = ""
                    GoTo Exit_Recognize_Microphone
                End If

                If vData.Phrase_ID = 0 Then
                    WriteMon("Warning", "Voice vData.Phrase_ID zero for recognized voice command: " & vData.Raw_Phrase, "", 0, "HomeSeer", 0, True)
                    fDEBUG_VR("Recognize_Microphone: vData.Phrase_ID=0, Exiting")
                    Recognize_Microphone = ""
                    GoTo Exit_Recognize_Microphone

                ElseIf vData.Phrase_ID < 90000 And vData.Phrase_ID > 0 Then
                    ' IDs 1 to 89999 are event references. This lookup only records the event's
                    ' name; a missing event raises on .Name, reports EVENT_NOT_FOUND and leaves
                    ' with an empty result.
                    fDEBUG_VR("Recognize_Microphone: Event (DV_VC_BASE)")

                    'Event Trigger Command
                    Try
                        Dim VREvent As EventClass = Nothing
                        VREvent = EventManager.GetEvent(vData.Phrase_ID)
                        gLastCommandSelected = VREvent.Name
                        gLegacyVR.gLastCommandSelected = gLastCommandSelected
                    Catch ex As Exception
                        gSpeech.ResponseObject.ResponseType = eResponseType.EVENT_NOT_FOUND
                        gSpeech.speakdev(0, "", False, vData.Host, True, True)
                        Recognize_Microphone = ""
                        GoTo Exit_Recognize_Microphone
                    End Try
                End If

                Dim strDeviceResponse As String = ""
                Dim VRDev As DeviceClass = Nothing
                ' mDoIt means this call is the answer to an earlier prompt. The stored
                ' mLastCommand, mLastCommandID and mLastDeviceVR drive the work, and the current
                ' phrase is only tested for "yes".
                If mDoIt Then
                    fDEBUG_VR("Recognize_Microphone: DoIt=True")

                    ' This is an exact comparison, so only the parsed text "yes" accepts; any
                    ' other answer falls to the cancel branch.
                    If strParsedPhrase = "yes" Then
                        fDEBUG_VR("Recognize_Microphone: mLastCommandID=" & mLastCommandID.ToString & ", CMD=" & mLastCommand & ", VR=" & mLastDeviceVR)
                        ' Stored IDs of 90000 and above are built-in commands; lower IDs were
                        ' events, handled in the Else branch.
                        If mLastCommandID >= 90000 Then
                            If mLastCommandID >= 91000 And mLastCommandID <= 91003 Then
                                fDEBUG_VR("Recognize_Microphone: Reminder 1-4")
                                'reminders 1-4
                                strResponse = VoiceCommandGetReminderText(mLastCommand, mLastCommandID, mLastDeviceVR)
                                ' A Nothing or blank reminder text means nothing is spoken and
                                ' VoiceCommandReminder is not called.
                                If strResponse Is Nothing = False Then
                                    If strResponse.Trim <> "" Then
                                        gSpeech.speakdev(100, gRemindEx & " " & strResponse, True, vData.Host, True, True)
                                        VoiceCommandReminder(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host)
                                    End If
                                End If
                            ElseIf mLastCommandID >= 92001 And mLastCommandID <= 92004 Then
                                fDEBUG_VR("Recognize_Microphone: Event 1-4")
                                'time events 1-4
                                strResponse = VoiceCommandGetTimeEventName(mLastCommand, mLastCommandID, mLastDeviceVR)
                                If strResponse Is Nothing = False Then
                                    If strResponse.Trim <> "" Then
                                        ' Within 92001 to 92004, the first two IDs use the "in"
                                        ' templates and the last two use the "at" templates.
                                        ' Whether the stored command contains "run event" picks
                                        ' the name or VR wording. Example: ID 92003 with "run
                                        ' event porch at 6" speaks gEventNameEx with the event
                                        ' name substituted.
                                        If mLastCommandID >= 92001 And mLastCommandID <= 92002 Then
                                            'in
                                            If mLastCommand.ToLower.Contains("run event") Then
                                                gSpeech.speakdev(100, Replace(gEventInNameEx, "{event}", strResponse), True, vData.Host, True, True)
                                            Else
                                                gSpeech.speakdev(100, Replace(gEventInVREx, "{event}", strResponse), True, vData.Host, True, True)
                                            End If
                                        Else
                                            'at
                                            If mLastCommand.ToLower.Contains("run event") Then
                                                gSpeech.speakdev(100, Replace(gEventNameEx, "{event}", strResponse), True, vData.Host, True, True)
                                            Else
                                                gSpeech.speakdev(100, Replace(gEventVREx, "{event}", strResponse), True, vData.Host, True, True)
                                            End If
                                        End If
                                        ' Scheduling happens only after the acknowledgement is
                                        ' spoken, and only when an event name was resolved.
                                        VoiceCommandEventComplex(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host, 0)
                                    End If
                                End If
                            ElseIf mLastCommandID = 93001 Then
                                fDEBUG_VR("Recognize_Microphone: Cancel Device")
                                'cancel device

                                VRDev = VoiceCommandGetDevice(mLastCommand, mLastCommandID, mLastDeviceVR)
                                ' When the device cannot be resolved, a warning is spoken and
                                ' VoiceCommandDeviceCancel is not called.
                                If VRDev Is Nothing Then
                                    gSpeech.speakdev(100, "The device was not found. The delayed actions may not be removed.", True, vData.Host, True, True)
                                Else
                                    gSpeech.speakdev(100, Replace(gRemoveDelayDeviceEx, "{device}", DeviceName(VRDev, False)), True, vData.Host, True, True)
                                    VoiceCommandDeviceCancel(mLastCommand, mLastCommandID, mLastDeviceVR, "")
                                End If
                            ElseIf mLastCommandID >= 93011 And mLastCommandID <= 93012 Then
                                fDEBUG_VR("Recognize_Microphone: Cancel Event")
                                'cancel timed event
                                Dim VREv As EventClass = VoiceCommandGetEvent(mLastCommand, mLastCommandID, mLastDeviceVR)
                                ' The event name is needed only for the spoken text;
                                ' VoiceCommandEventCancel below runs whether or not the event was
                                ' found.
                                If VREv Is Nothing = False Then
                                    gSpeech.speakdev(100, Replace(gRemoveDelayEventEx, "{event}", VREv.Name), True, vData.Host, True, True)
                                Else
                                    gSpeech.speakdev(100, "The event was not found. The event actions may not be removed.", True, vData.Host, True, True)
                                End If

                                VoiceCommandEventCancel(mLastCommand, mLastCommandID, mLastDeviceVR, "")
                            ElseIf mLastCommandID = 92005 Then
                                fDEBUG_VR("Recognize_Microphone: Event 5")
                                'general time event
                                strResponse = VoiceCommandGetTimeEventName(mLastCommand, mLastCommandID, mLastDeviceVR)
                                If strResponse Is Nothing = False Then
                                    If strResponse.Trim <> "" Then
                                        If mLastCommand.Trim.ToLower.Contains("run event") Then
                                            gSpeech.speakdev(100, Replace(gEventNameEx, "{event}", strResponse), True, vData.Host, True, True)
                                        Else
                                            gSpeech.speakdev(100, Replace(gEventVREx, "{event}", strResponse), True, vData.Host, True, True)
                                        End If
                                        VoiceCommandEventComplex(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host, 0)
                                    End If
                                End If
                            ElseIf mLastCommandID >= 90061 And mLastCommandID <= 90063 Then
                                ' Status IDs 90061 to 90063 speak the text returned by
                                ' VoiceCommandDevice when it is non-blank.
                                fDEBUG_VR("Recognize_Microphone: Stat 1-3")
                                'status 1-3
                                DeviceVRName = VoiceCommandDevice(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host)
                                If DeviceVRName Is Nothing = False Then
                                    If DeviceVRName.Trim <> "" Then
                                        If mLastCommandID >= 90011 And mLastCommandID <= 90013 Then
                                            gSpeech.speakdev(100, DeviceVRName, True, vData.Host, True, True)
                                        Else
                                            gSpeech.speakdev(100, DeviceVRName, True, vData.Host, True, True)
                                        End If
                                    End If
                                End If
                            Else
                                'devices
                                fDEBUG_VR("Recognize_Microphone: Device Default, mLastCommandID: " & mLastCommandID.ToString & "->mLastDeviceVR: " & mLastDeviceVR)
                                ' Any other built-in ID is treated as a device command. Its
                                ' returned text is not spoken; IDs 90011 and 90012 use the "in"
                                ' template, and both templates use the stored mLastDeviceVR.
                                DeviceVRName = VoiceCommandDevice(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host)
                                If mLastCommandID >= 90011 And mLastCommandID <= 90012 Then
                                    gSpeech.speakdev(100, Replace(gDeviceVRInEx, "{phrase}", mLastDeviceVR), True, vData.Host, True, True)
                                Else
                                    gSpeech.speakdev(100, Replace(gDeviceVREx, "{phrase}", mLastDeviceVR), True, vData.Host, True, True)
                                End If
                            End If
                        Else
                            fDEBUG_VR("Recognize_Microphone: Event Default")
                            'events
                            gSpeech.speakdev(100, Replace(gEventVREx, "{event}", mLastEventName), True, vData.Host, True, True)
                            ' A failure to enqueue is swallowed; the acknowledgement has already
                            ' been spoken at that point.
                            Try
                                ' .Phrase is mLastCommand, the stored command, because mLastVRPhrase
                                ' at this point holds the spoken answer.
                                Trigger.TriggerEvalEnqueue(New clsEventTriggerEval_VOICEREC() With {.TimeVal = Now, .Voice_CMD = mLastCommand, .Host = vData.Host, .Phrase = mLastCommand, .RecID = mLastCommandID, .VRFrom = clsEventTriggerEval_VOICEREC.enumFrom.Microphone}, False)
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        fDEBUG_VR("Recognize_Microphone: Command Cancelled")
                        ' Any answer other than "yes" ends up here, and the stored command is
                        ' dropped.
                        gSpeech.speakdev(100, "cancelled", True, vData.Host, True, True)
                    End If

                    ' mDoIt is cleared on every answer, so one reply always ends the pending
                    ' confirmation whatever it said.
                    mDoIt = False
                    If mIgnoreString = "" Then
                        strResults = "ATTENTION"
                    Else
                        strResults = "COMMAND"
                    End If
                Else
                    ' With no pending confirmation, Confirm and ConfirmString are chosen by ID
                    ' range; each range sets its own prompt template.
                    fDEBUG_VR("Recognize_Microphone: DoIt=False, Checking to see if it should be confirmed.")
                    'determine if confirmation is needed
                    If vData.Phrase_ID <= 0 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: vData.Phrase_ID <= 0")
                        'do not confirm
                    ElseIf vData.Phrase_ID < 90000 And vData.Phrase_ID > 0 Then
                        'events:  run event via voice
                        fDEBUG_VR("Recognize_Microphone: Confirm: VC Base")
                        Try
                            ' When the event is missing, the inner Try absorbs the failure on ev
                            ' and Confirm stays false, so the event runs without a prompt.
                            Dim ev As EventClass = EventManager.GetEvent(vData.Phrase_ID)
                            Try
                                If ev.VoiceRecConfirm Then
                                    Confirm = True
                                    ConfirmString = gEventVRConfirm
                                End If
                            Catch ex As Exception

                            End Try

                        Catch ex As Exception
                            WriteMon("Warning", "Error in Recognize, accessing EventList: " & ex.Message, "", 0, "HomeSeer", 0, True)
                        End Try
                    ElseIf vData.Phrase_ID = 92005 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: Event 5")

                        ' The first event name found in the parsed phrase is swapped for "EVREF:"
                        ' plus its evRef, so VoiceCommandGetEvent can resolve it. Example: "run
                        ' event garage at 7" and an event named "Garage" with evRef 12 give "run
                        ' event EVREF:12 at 7". Names are lower-cased before the test, and list
                        ' order decides when one name contains another.
                        If Not vData.Parsed_Phrase.Contains("EVREF:") Then
                            Dim EventList2 As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
                            If EventList2 IsNot Nothing Then
                                If EventList2.Count > 0 Then
                                    For Each evT As EventClass In EventList2
                                        If vData.Parsed_Phrase.Contains(evT.Name.ToLower) Then
                                            vData.Parsed_Phrase = vData.Parsed_Phrase.Replace(evT.Name.ToLower, "EVREF:" & evT.evRef.ToString)
                                            strParsedPhrase = vData.Parsed_Phrase
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        Dim vrev As EventClass = Nothing
                        Try
                            vrev = VoiceCommandGetEvent(vData.Parsed_Phrase, vData.Phrase_ID, vData.Raw_Phrase)
                        Catch ex As Exception
                            vrev = Nothing
                        End Try
                        ' A confirmation is asked only when the event resolves; otherwise the
                        ' command runs directly through the complex event branch.
                        If vrev Is Nothing = False Then
                            Confirm = True
                            ConfirmString = gEventNameConfirm
                        End If
                    Else
                        Confirm = False
                        ' IDs 90051 to 90058 are confirmed only when gVerifyAllCommands is set.
                        If vData.Phrase_ID >= 90051 And vData.Phrase_ID <= 90058 Then
                            fDEBUG_VR("Recognize_Microphone: Confirm: VC_ALL_1/VC_ALL_21B")
                            'all commands
                            Confirm = gVerifyAllCommands
                            ConfirmString = gDeviceVRConfirm
                        ElseIf vData.Phrase_ID >= 91000 And vData.Phrase_ID <= 91003 Then
                            fDEBUG_VR("Recognize_Microphone: Confirm: REMINDER 1-2")
                            'reminder commands
                            Confirm = True
                            ' Reminder IDs 91000 and 91001 use the "in" prompt; 91002 and 91003
                            ' use the plain one.
                            If vData.Phrase_ID >= 91000 And vData.Phrase_ID <= 91001 Then
                                ConfirmString = gRemindInVRConfirm
                            Else
                                ConfirmString = gRemindVRConfirm
                            End If
                        ElseIf vData.Phrase_ID >= 92001 And vData.Phrase_ID <= 92004 Then
                            fDEBUG_VR("Recognize_Microphone: Confirm: EVENT 1-4")
                            ' Timed event IDs 92001 to 92004 depend on gVerifyDateTimeCommands;
                            ' the first two use the "in" prompt.
                            Confirm = gVerifyDateTimeCommands
                            If vData.Phrase_ID >= 92001 And vData.Phrase_ID <= 92002 Then
                                ConfirmString = gEventInVRConfirm
                            Else
                                ConfirmString = gEventVRConfirm
                            End If
                        ElseIf vData.Phrase_ID = 93001 Then
                            fDEBUG_VR("Recognize_Microphone: Confirm: CANCEL DEVICE")
                            'cancel device
                            ConfirmString = gRemoveDelayDeviceConfirm
                            Confirm = True
                        ElseIf vData.Phrase_ID >= 93011 And vData.Phrase_ID <= 93012 Then
                            fDEBUG_VR("Recognize_Microphone: Confirm: CANCEL EVENT")
                            'cancel timed event
                            ConfirmString = gRemoveDelayEventConfirm
                            ' Cancel-event IDs get a template but Confirm is false, so the
                            ' override below, which covers only 90011 to 90043, leaves them
                            ' unconfirmed.
                            Confirm = False
                        ElseIf vData.Phrase_ID = 90000 Or vData.Phrase_ID = 90001 Then
                            fDEBUG_VR("Recognize_Microphone: Confirm: DV ON/OFF/DIM")
                            VRDev = Nothing

                            'Commands to turn on or off devices
                            'get to determine if there should be an acknowledgement
                            VRDev = VoiceCommandGetDevice(vData.Parsed_Phrase, vData.Phrase_ID, vData.Raw_Phrase)
                            If VRDev Is Nothing Then
                                WriteMon("Warning", "In Recognize, could not access DeviceList (Index=" & mLastCommandID.ToString & ", V=" & mLastCommand & ")", "", 0, "HomeSeer", 0, True)
                            Else
                                If (VRDev.Misc And &H400) = &H400 Then
                                    Confirm = True
                                End If
                            End If

                            ConfirmString = gDeviceVRConfirm
                        End If
                    End If
                    If Confirm = False Then
                        fDEBUG_VR("Recognize_Microphone: Command is NOT going to be confirmed, check for global confirm override for some device commands.")
                        ' For IDs 90011 to 90043 that were not already confirmed,
                        ' gVerifyDateTimeCommands forces a prompt; 90011 and 90012 get the "in"
                        ' wording.
                        If vData.Phrase_ID >= 90011 And vData.Phrase_ID <= 90043 Then
                            fDEBUG_VR("Recognize_Microphone: Confirm: VC_IN_1 TO VC_CAL_3")
                            'device in commands
                            If gVerifyDateTimeCommands = True Then
                                Confirm = True
                                If vData.Phrase_ID >= 90011 And vData.Phrase_ID <= 90012 Then
                                    ConfirmString = gDeviceVRInConfirm
                                Else
                                    ConfirmString = gDeviceVRConfirm
                                End If
                            Else
                                ConfirmString = gDeviceVRConfirm
                            End If
                        End If
                    End If
                    ' Status queries are never confirmed, even when a rule above asked for it.
                    If vData.Phrase_ID >= 90061 And vData.Phrase_ID <= 90063 And Confirm = True Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: STAT_1 TO STAT_3, NO ACK")
                        'status commands
                        Confirm = False
                    End If

' Also reached by GoTo from the trigger scan, with gEventVRConfirm as the prompt and whatever
' vData.Phrase_ID the phrase carried.
Confirm_Command:
                    If Confirm Then
                        fDEBUG_VR("Recognize_Microphone: Confirming Command")
                        ' The prompt substitutes the raw spoken words for {phrase} and appends a
                        ' question mark.
                        gSpeech.speakdev(100, Replace(ConfirmString, "{phrase}", mLastVRPhrase) & "?", True, vData.Host, True, True)
                        ' For an event ID the event name is kept for the answer's acknowledgement;
                        ' for a built-in ID the raw phrase becomes mLastDeviceVR; an ID of 0 or
                        ' below stores neither.
                        If vData.Phrase_ID > 0 Then
                            If vData.Phrase_ID < 90000 And vData.Phrase_ID > 0 Then
                                Dim tempEvent As EventClass = EventManager.GetEvent(vData.Phrase_ID)
                                Try
                                    mLastEventName = tempEvent.Name
                                Catch ex As Exception

                                End Try
                            Else
                                mLastDeviceVR = mLastVRPhrase
                            End If
                        End If
                        ' Together with mDoIt, these fields make up the pending command. Example:
                        ' "turn on kitchen" with ID 90000 and &H400 set stores ID 90000 and
                        ' returns "CONFIRM"; a following "yes" runs the default device branch with
                        ' these stored values.
                        mLastCommand = strParsedPhrase
                        mLastCommandID = vData.Phrase_ID
                        mDoIt = True
                        strResults = "CONFIRM"
                        ' Listening is restarted so the yes or no answer is captured by the next
                        ' call.
                        gSpeech.StartListening(vData.Host)
                    Else
                        fDEBUG_VR("Recognize_Microphone: Executing Command!")
                        ' Without confirmation, IDs of 90000 and above run built-in handlers
                        ' immediately, and lower IDs queue an event evaluation.
                        If vData.Phrase_ID >= 90000 Then
                            If vData.Phrase_ID >= 91000 And vData.Phrase_ID <= 91003 Then
                                'reminders
                                fDEBUG_VR("Recognize_Microphone: Executing: Reminder")
                                gSpeech.speakdev(100, mLastVRPhrase, True, vData.Host, True, True)
                                VoiceCommandReminder(strParsedPhrase, vData.Phrase_ID, mLastVRPhrase, vData.Host)
                            ElseIf vData.Phrase_ID >= 92001 And vData.Phrase_ID <= 92005 Then
                                'complex events
                                fDEBUG_VR("Recognize_Microphone: Executing: Complex Event")
                                gSpeech.speakdev(100, mLastVRPhrase, True, vData.Host, True, True)
                                VoiceCommandEventComplex(strParsedPhrase, vData.Phrase_ID, mLastVRPhrase, vData.Host, 0)
                            ElseIf vData.Phrase_ID >= 93011 And vData.Phrase_ID <= 93012 Then
                                'cancel event
                                fDEBUG_VR("Recognize_Microphone: Executing: Cancel Event")
                                ' The cancel-event IDs only speak the phrase back on this path.
                                gSpeech.speakdev(100, mLastVRPhrase, True, vData.Host, True, True)
                            Else
                                'device commands
                                fDEBUG_VR("Recognize_Microphone: Executing: Device")
                                strDeviceResponse = VoiceCommandDevice(strParsedPhrase, vData.Phrase_ID, mLastVRPhrase, vData.Host)
                                ' ResponseType is read after VoiceCommandDevice returns; on
                                ' anything but success the handler's own text is spoken so that
                                ' failure details reach the user.
                                If gSpeech.ResponseObject.ResponseType <> eResponseType.DEVICE_TRIGGER_SUCCESS Then
                                    'include any fail/error text, if provided
                                    gSpeech.speakdev(100, strDeviceResponse, True, vData.Host, True, True)
                                Else
                                    gSpeech.speakdev(100, Replace(gDeviceVREx, "{phrase}", mLastVRPhrase), True, vData.Host, True, True)
                                End If
                            End If
                        Else
                            'events
                            fDEBUG_VR("Recognize_Microphone: Executing: Event")
                            Try
                                ' Unlike the trigger path, the request carries the event ID as
                                ' RecID, with the parsed phrase as the command and the raw words
                                ' as the phrase.
                                Trigger.TriggerEvalEnqueue(New clsEventTriggerEval_VOICEREC() With {.TimeVal = Now, .Voice_CMD = strParsedPhrase, .Host = vData.Host, .Phrase = mLastVRPhrase, .RecID = vData.Phrase_ID, .VRFrom = clsEventTriggerEval_VOICEREC.enumFrom.Microphone}, False)
                            Catch ex As Exception

                            End Try
                        End If
                        If mIgnoreString = "" Then
                            strResults = "ATTENTION"
                        Else
                            strResults = "COMMAND"
                        End If

                    End If
                End If
                ' Once the work is done (not on "CONFIRM"), one deferred duplicate is released to
                ' RecognitionQueue, and an "ATTENTION" result becomes "COMMAND" whenever an entry
                ' is released.
                If strResults <> "CONFIRM" Then
                    If DupeQueue IsNot Nothing Then
                        If DupeQueue.Count > 0 Then
                            Dim tempRecInfo As RecognitionInfo = Nothing
                            ' Nothing entries are discarded until a real entry appears or the
                            ' queue empties; tempRecInfo can still end up Nothing if only Nothing
                            ' entries were queued.
                            Do
                                tempRecInfo = DupeQueue.Dequeue
                            Loop While tempRecInfo Is Nothing And DupeQueue.Count > 0
                            If tempRecInfo Is Nothing = False Then
                                If strResults = "ATTENTION" Then
                                    strResults = "COMMAND"
                                End If
                                RecognitionQueue.Enqueue(tempRecInfo)
                                MREV_Rec.Set()
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' After an exception, strResults keeps whatever was set before the failure, often
                ' empty, and is still sent to SetVRState below.
                WriteMon("Warning", "In recognize: " & ex.ToString, "", 0, "HomeSeer", 0, True)
                fDEBUG_VR("Recognize_Microphone: EXCEPTION: " & ex.Message)
            End Try
            fDEBUG_VR("Recognize_Microphone: Exiting, setting speaker app VR state to: " & strResults)
            ' The speaker app's VR state is updated on this main path, including after exceptions.
            gSpeech.REMSpeech.SetVRState(strResults, vData.Host)
            Recognize_Microphone = strResults
        End If
' Jumps here bypass SetVRState and return the empty string assigned just before the jump.
Exit_Recognize_Microphone:
    End Function

End Class
