' Handles ring detection and answering for one phone line, plus caller-ID announcements and
' speech-recognition results heard on it. The driver calls DriverOnRing for each ring; it counts
' rings, runs first-ring setup through OnRing_Action, and passes control to OnRing, which restarts
' the ring timer, repeats any stored announcement, raises the per-ring event and answers once the
' ring threshold is met or internal answer mode applies. Recognition results from the external
' path are packed into RecognitionInfo items on VRRecoQueue_INTERNAL, and VRThreadRecognition
' drains that queue on its own thread when VRRecoThreadEvent is signalled. ProcessVRPhrase either
' expands a duplicate-phrase ID into one queued entry plus held entries, or hands the phrase to
' trigger evaluation; Release_Held_Dupe_Command moves held entries back one at a time. State such
' as gInRings, gAnswering, gLineStatus and gAnnounceString is shared between the ring handlers,
' Announce and ClearCIDInfo.
Imports System.IO

Partial Public Class hspLine

    '****************************************************************************
    '        Globals for the Object (aka "Class")
    '****************************************************************************
    Private gVRMode As VR_Mode_for_Dequeue
    '****************************************************************************
    '        Other Module Globals
    '****************************************************************************
    Private gIgnoreRings As Boolean
    ''' <summary>
    ''' Receives the PhoneEvent notifications for each ring that passes OnRing's guards and for the
    ''' first ring of a call.
    ''' </summary>
    Private gPhoneApp As PhoneApp
    ''' <summary>
    ''' Compared with Now in DriverOnRing: while the handset is off hook, rings within 4 seconds of
    ''' this time are ignored.
    ''' </summary>
    Private gConnectionEstablished As Date
    ''' <summary>
    ''' DriverOnRing clears this before each call to OnRing.
    ''' </summary>
    Private gInFirstRing As Boolean    '  Used to prevent 2 "first rings" concurrently
    ''' <summary>
    ''' Reset to False by each ring that OnRing processes and by LineReset.
    ''' </summary>
    Private gInInitialPickup As Boolean
    ''' <summary>
    ''' When set, OnRing still raises the per-ring event but returns before any answer decision.
    ''' </summary>
    Private gPauseRing As Boolean
    ''' <summary>
    ''' Counts rings that arrive while the line is connected; the third one with the handset off
    ''' hook triggers a spoken notice.
    ''' </summary>
    Private gIsConnected_RingCount As Integer
    ''' <summary>
    ''' Set just before answering, so rings that arrive during the answer sequence return early in
    ''' OnRing.
    ''' </summary>
    Private gAnswering As Boolean
    ''' <summary>
    ''' Holds the text last spoken by Announce; OnRing repeats it on each ring when gMultAnnounce is
    ''' 1, and ClearCIDInfo empties it.
    ''' </summary>
    Private gAnnounceString As String  '   Assemble in which way to announce
    ''' <summary>
    ''' When nonzero, replaces gNumRings as the ring count at which OnRing answers.
    ''' </summary>
    Private gNumRingBackRings As Integer
    ''' <summary>
    ''' These two contacts and MyMailbox are dropped by ClearCIDInfo when caller ID is reset for a
    ''' new call.
    ''' </summary>
    Private gRightContact As clsContact
    Private gLeftContact As clsContact
    Private MyMailbox As clsMailbox
    ''' <summary>
    ''' Restarted by SetRingStopTime on each ring, with gRingStopTime as its tick limit.
    ''' </summary>
    Private gRingTimer As RingTimer
    ''' <summary>
    ''' Set by OnVRCommand_Internal from the recognized rule ID; it stays 0 when nothing was heard.
    ''' </summary>
    Private gVRCommandID As Integer
    Private gVROrigPhrase As String
    ''' <summary>
    ''' Set True at the end of OnVRCommand_Internal, after the phrase globals are filled in.
    ''' </summary>
    Private gVRCommand_Recognized As Boolean
    Private gCollectedText As String
    ''' <summary>
    ''' Manual-reset event that wakes VRThreadRecognition whenever an item is put on
    ''' VRRecoQueue_INTERNAL.
    ''' </summary>
    Private VRRecoThreadEvent As Threading.ManualResetEvent
    ''' <summary>
    ''' Work queue of RecognitionInfo items consumed by VRThreadRecognition; filled by
    ''' OnVRCommand_EXTERNAL, ProcessVRPhrase and Release_Held_Dupe_Command.
    ''' </summary>
    Private VRRecoQueue_INTERNAL As Queue
    ''' <summary>
    ''' Holds the second and later duplicate-phrase entries built by ProcessVRPhrase;
    ''' Release_Held_Dupe_Command moves them to the work queue one per call.
    ''' </summary>
    Private VRCommandQueue_Held As Queue

    '***************************************************************************
    '   Function:   OnRing
    '   Purpose:    Called when a ring event happens on the phone line
    '   Parameters: none.
    '   Returns:    none
    '***************************************************************************
    Private Sub OnRing()
        ' Ring count at which to answer: gNumRingBackRings if nonzero, otherwise gNumRings.
        Dim tnumrings As Integer

        '   Ringing may be disabled by the driver if we are connected
        '   locally or it can also be disabled externally if the mode
        '   is set to NEVER
        If gDetailedLogging Then WriteMon("HSPhone", "Ring")
        ' A runtime error jumps to errmsg, which logs it and leaves the routine without answering.
        On Error GoTo errmsg

        ' These guards run before any state change, so a ring that is disabled, arrives
        ' mid-answer, arrives while connected or is ignored changes nothing and raises no event.
        If gAnswerModeExternal = answer_mode_values.ANSWER_MODE_DISABLED Then Exit Sub
        If gAnswering Then Exit Sub
        If gLineStatus = line_status_values.LINE_CONNECTED Then Exit Sub
        If gIgnoreRings Then Exit Sub
        If gDetailedLogging Then WriteMon("HSPhone", "gRingStopTime = " & gRingStopTime.ToString)

        ' Each ring restarts the ring timer, so its countdown begins again from gRingStopTime
        ' after every processed ring.
        Call SetRingStopTime()
        ' as the ring has stopped as lcl waiting. reset back to ok to answer 
        gInInitialPickup = False

        ' Repeats the stored announcement on each ring when multiple announcements are selected;
        ' passing False means no further prefix is added to the stored text.
        If (gMultAnnounce = 1) AndAlso (gAnnounceString <> "") Then
            Call Announce(gAnnounceString, False)
        End If

        gLineStatus = line_status_values.LINE_RINGING
        gTimeoutTimer = 0
        If gDetailedLogging Then WriteMon("HSPhone", "Line ringing (line " & gLineName & "), count: " & gInRings.ToString & " ForceAnswer: " & gNumRingBackRings.ToString & " Normrings: " & gNumRings.ToString)

        ' The per-ring event is raised before the gPauseRing check, so rings that pass the guards
        ' raise it even while answering is paused.
        gPhoneApp.PhoneEvent(gLineNumber, event_values.EV_EACH_RING_EXTERNAL) '   simple On ring event for software use
        If gNumRingBackRings <> 0 Then
            tnumrings = gNumRingBackRings
        Else
            tnumrings = gNumRings
        End If
        If gPauseRing Then
            Exit Sub
        End If
        ' Example: with gNumRingBackRings 0 and gNumRings 4, the first three rings fall through
        ' and the fourth (gInRings = 4) answers, unless the mode is CID-only.
        If gInRings >= tnumrings Then
            'Ok, if the answer mode is set to CIDONLY and we didn't get a valid CLID, what should I do?
            If (gAnswerModeExternal = answer_mode_values.ANSWER_MODE_CID_ONLY) Or (gAnswerModeExternal = answer_mode_values.ANSWER_MODE_DISABLED) Then
                Exit Sub
            End If
            If gDetailedLogging Then WriteMon("HSPhone", "Answering call in " & Convert.ToString(gInRings) & " rings")
            ' gAnswering is set before the driver call, so rings reported during the answer return
            ' early in OnRing.
            gAnswering = True
            RecognizeVR()
            gdriver.Answer()
            OnConnected(False)
        ElseIf gAnswerModeExternal = answer_mode_values.ANSWER_MODE_INTERNAL Then
            If gDetailedLogging Then WriteMon("HSPhone", "Answering external call as internal")
            gAnswering = True
            RecognizeVR()
            gdriver.Answer()
            OnConnected(False)
        End If

        Exit Sub
errmsg:
        WriteMon("Error", "Program Error in OnRing: Line: " & gLineName & " " & Err.Description)
    End Sub

    '***************************************************************************
    '   Function:   DriverOnRing
    '   Purpose:    Called by the driver when it detects a Ring (RNG)
    '   Parameters: none.
    '   Returns:    none
    '***************************************************************************
    Public Sub DriverOnRing()
        ' Errors are skipped statement by statement, so a failure in one step does not stop the
        ' ring from being counted or passed on.
        On Error Resume Next
        '   The driver only calls this when we really have a ring condition
        '   Increment our Ring Count and go to the new gInRings Processing
        '   handler.   Also call OnRing for backwards compatibility
        If gHandsetOffHook Then
            ' With the handset off hook, rings in the first 4 seconds after gConnectionEstablished
            ' are dropped entirely and not counted; DateDiff "s" gives whole seconds elapsed.
            If DateDiff("s", gConnectionEstablished, Now()) < 4 Then Exit Sub
        End If
        ' Only rings while not connected add to gInRings; the count reaching 1 marks the first
        ' ring of a call and runs the first-ring setup before OnRing sees it.
        If gLineStatus <> line_status_values.LINE_CONNECTED Then
            gInRings = gInRings + 1

            If (gInRings = 1) Then
                Call OnRing_Action()
            End If
        End If

        If gLineStatus = line_status_values.LINE_CONNECTED Then
            gIsConnected_RingCount = gIsConnected_RingCount + 1
            ' Example: the first and second connected rings only log; the third, with the handset
            ' off hook, cuts off current speech and speaks the prompt; the fourth onward, or any
            ' ring with the handset on hook, only logs.
            If ((gIsConnected_RingCount = 3) And (gHandsetOffHook)) Then
                StopSpeaking()
                Speak("Excuse me, You have in incoming call. Press, Star, to connect to the call.")
            Else
                WriteMon("Phone Line " & gLineNumber.ToString, "Incoming Ring, ignoring as we are connected locally")
            End If
        Else
            'If the mutering option is set to mute the first burst of rings when the phone rings on borth sides, Mute them.
            If gModemType = hspenum_modemtypes.HIPHONE And gInRings = 2 And Not gCIDInfo.handled And gMuteRings = 1 Then
                'For example, some phones like like the Vonage phone adapters send a couple of
                'bursts immediatly. When CID information is present, the phone name is displayed on the PC but there seems to be
                'nothing on the calling side. There are also instances when there is no name present and one ring floods the
                'text messaging system
                gdriver.StopMuteRings(False)
            End If
            gInFirstRing = False
            ' gInFirstRing is cleared before each OnRing call for an unconnected ring.
            Call OnRing()
        End If
    End Sub

    '***************************************************************************
    '   Function:   AnswerLocal
    '   Purpose:    Answers the phone locally
    '   Parameters: none
    '   Returns:    0 if OK, 1 if Error
    '
    '   Notes:      This code is not used if the modemtype is MODEMTYPE_HININT
    '               This case is handled by someone else who later calls
    '               this function to update the program.
    '***************************************************************************
    Public Function AnswerLocal() As Integer
        ' With errors skipped, the function returns 0 in every case, including when OnConnected
        ' fails.
        On Error Resume Next

        '   This function is called by the UI interface when the
        '   user clicks the answer LOCAL button
        If gDetailedLogging Then
            WriteMon("HSPhone", "Answering locally, Connecting...")
        End If
        ' True marks the connection as local, unlike the False passed when OnRing answers a ring.
        OnConnected(True)
        AnswerLocal = 0
    End Function

    '***************************************************************************
    '   Function:   LineReset
    '   Purpose:    Resets the State of the Line if Reset from the User Interface
    '   Parameters: none
    '   Returns:    none
    '***************************************************************************
    Public Sub LineReset()
        ' Clears the pickup flag first so the line is ready to answer again, then forces a
        ' disconnect.
        gInInitialPickup = False
        ForceDisconnect(False)
    End Sub

    '***************************************************************************
    '   Function:   Announce
    '   Purpose:    Announces something during this call either explicitly or
    '               it translates the type flag into actual strings and
    '               then announces them.

    '   Parameters: tType
    '   Returns:    none
    '***************************************************************************
    Private Sub Announce(ByVal tType As String, ByVal announceCIDAlert As Boolean)
        Dim tstr As String = ""
        On Error Resume Next
        tstr = tType
        ' Single-letter caller-ID codes are expanded case-insensitively: "O" or "o" becomes "out
        ' of area" and "P" or "p" becomes "private"; any other text passes through.
        If UCase(tstr) = "O" Then tstr = "out of area"
        If UCase(tstr) = "P" Then tstr = "private"

        ' If the text names an existing file after FixPath, it is passed to Speak unchanged, with
        ' no prefix; otherwise, with announceCIDAlert, gCIDAnnounceProceed is put in front and
        ' commas become spaces.
        If IO.File.Exists(FixPath(tstr.Trim)) Then
            hsiface.Speak(tstr, False, gSpeakerApp)
        Else
            If announceCIDAlert Then
                tstr = gCIDAnnounceProceed & " " & tstr
                tstr = Replace(tstr, ",", " ")
            End If
            hsiface.Speak(tstr, False, gSpeakerApp)
        End If
        ' When the call is connected with the handset off hook, current speech is stopped and the
        ' text is also spoken through Speak, with gCIDAnnounceProceed put in front when
        ' announceCIDAlert is True.
        If gLineStatus = line_status_values.LINE_CONNECTED And gHandsetOffHook Then
            StopSpeaking()
            If announceCIDAlert Then
                tstr = gCIDAnnounceProceed & " " & tstr
            End If
            Speak(tstr)
        End If

        ' The final text, including any prefix, is stored so OnRing can repeat it on later rings.
        gAnnounceString = tstr
    End Sub

    ''' <summary>
    ''' Called from OnRing on each processed ring, so gRingTimer's tick count starts over from zero
    ''' with gRingStopTime as its limit; errors are skipped.
    ''' </summary>
    Private Sub SetRingStopTime()
        'Start our MRING state
        On Error Resume Next
        gRingTimer.InRingTick = 0
        gRingTimer.TimeInTicks = gRingStopTime
        gRingTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' Runs once per call, on the first counted ring and before OnRing; caller ID from the previous
    ''' call is cleared unless gNoResetCID is set.
    ''' </summary>
    Private Sub OnRing_Action()
        On Error Resume Next
        If gNoResetCID Then
        Else
            ClearCIDInfo()
        End If

        ' The fake caller-ID setting is re-read from HSPhone.ini at each first ring, so an edit
        ' takes effect on the next call; the default is "false".
        gFakeCIDEnable = CBool(hsiface.GetINISetting("HSPhone", "fakecidenable", "false", "HSPhone.ini"))

        gdriver.FakeCIDEnable = gFakeCIDEnable

        ' With test caller ID on, the name and number are read with their defaults and handed to
        ' the driver, and a warning is logged so the fake data shows in the log.
        If gFakeCIDEnable = True Then
            gdriver.FakeCIDName = hsiface.GetINISetting("HSPhone", "fakecidname", "Smith Bill", "HSPhone.ini")
            gdriver.FakeCIDNumber = hsiface.GetINISetting("HSPhone", "fakecidnumber", "5551212", "HSPhone.ini")
            WriteMon("Warning", "Fake CID information is enabled for testing and is set to Name=" & gdriver.FakeCIDName & " Number=" & gdriver.FakeCIDNumber)
        End If
        ' The first-ring event is raised only after the caller-ID reset and driver setup are done.
        gPhoneApp.PhoneEvent(gLineNumber, event_values.EV_FIRST_RING_EXTERNAL)
    End Sub

    ''' <summary>
    ''' Resets the caller-ID record along with the contacts, mailbox and announcement text tied to
    ''' it, so nothing from the previous caller is announced or repeated on the next call.
    ''' </summary>
    Public Sub ClearCIDInfo()
        On Error Resume Next
        WriteMon("Phone Line " & gLineNumber.ToString, "Clearing old Caller ID information")
        gCIDInfo.handled = False
        gCIDInfo.got_event = 0
        gCIDInfo.flags = 0
        gCIDInfo.Name = ""
        gCIDInfo.Number = ""
        gRightContact = Nothing
        MyMailbox = Nothing

        gLeftContact = Nothing
        gAnnounceString = ""
    End Sub


#Region "VR"

    ''' <summary>
    ''' Releases at most one held duplicate entry per call, and only in Command mode: it moves the
    ''' first real entry to VRRecoQueue_INTERNAL, signals the worker and returns True. It returns
    ''' False when not in Command mode, when nothing is held, when only Nothing entries were found,
    ''' or on an exception.
    ''' </summary>
    Private Function Release_Held_Dupe_Command() As Boolean

        Try

            If gVRMode <> VR_Mode_for_Dequeue.Command Then Return False

            If VRCommandQueue_Held IsNot Nothing Then
                If VRCommandQueue_Held.Count > 0 Then
                    'we have at least one "dupe" command in our holding queue, dispatch it
                    Dim krec As clsVR.RecognitionInfo = Nothing
                    ' The loop discards Nothing entries and stops at the first real entry or when
                    ' the queue is empty.
                    Do
                        krec = VRCommandQueue_Held.Dequeue
                    Loop While krec Is Nothing And VRCommandQueue_Held.Count > 0
                    If krec IsNot Nothing Then
                        VRRecoQueue_INTERNAL.Enqueue(krec)
                        VRRecoThreadEvent.Set()
                        Return True
                    End If
                End If
            End If

        Catch ex As Exception
            fDEBUG_VR("Exception in Release_Held_Dupe_Command for Phone Line " & gLineNumber.ToString & ": " & ex.Message)
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Turns a recognition result into the line's last-command globals and records it with
    ''' gLegacyVR instead of queueing it.
    ''' </summary>
    Private Sub OnVRCommand_Internal(ByVal info As SpeechLib.ISpeechRecoResult)
        Dim i As Integer
        Dim tStrings() As String
        Dim tCount As Integer
        Dim lastone As Integer
        Dim count As Integer
        Dim currvalue As Integer
        Dim phrasecommand As String = ""
        Dim tHeard As String = ""
        ' With errors skipped, an index outside the split words leaves that one assignment undone
        ' and parsing continues.
        On Error Resume Next
        tHeard = info.PhraseInfo.GetText()
        phrasecommand = tHeard
        If gDetailedLogging Then
            WriteMon("HSPhone", "Heard: " & tHeard)
        End If
        If info.PhraseInfo.Properties Is Nothing Then
            GoTo punch
        Else
            tCount = info.PhraseInfo.Properties.Count
            ' The heard text is split on spaces; each NUMBER or TYPE_STRING property replaces the
            ' word at its FirstElement with its Value and blanks the other words it covers.
            ' Example: "dial five five" with a NUMBER property at element 1 spanning 2 words and
            ' value "55" gives "dial", "55", "", rebuilt as "dial 55".
            tStrings = Split(tHeard)  'split string into an array
            Dim linecount As Integer
            If tCount > 0 Then
                lastone = tCount - 1
                For i = 0 To lastone
                    If info.PhraseInfo.Properties(i).Name = "NUMBER" Then
                        linecount = info.PhraseInfo.Properties(i).FirstElement
                        tStrings(linecount) = info.PhraseInfo.Properties(i).Value
                        If info.PhraseInfo.Properties(i).NumberOfElements > 1 Then
                            For count = 1 To info.PhraseInfo.Properties(i).NumberOfElements - 1
                                tStrings(linecount + count) = ""
                            Next
                        End If
                    End If

                    If info.PhraseInfo.Properties(i).Name = "TYPE_STRING" Then
                        linecount = info.PhraseInfo.Properties(i).FirstElement
                        tStrings(linecount) = info.PhraseInfo.Properties(i).Value
                        If info.PhraseInfo.Properties(i).NumberOfElements > 1 Then
                            For count = 1 To info.PhraseInfo.Properties(i).NumberOfElements - 1
                                tStrings(linecount + count) = ""
                            Next
                        End If
                    End If
                Next
                tHeard = ""
                lastone = UBound(tStrings)
                For i = 0 To lastone
                    If tStrings(i) <> "" Then tHeard = tHeard & " " & tStrings(i)
                Next
                tHeard = Trim(tHeard)
            End If
        End If
punch:
        ' The rule ID is read only when there is text, so an empty result leaves gVRCommandID at
        ' 0.
        If tHeard = "" Then
        Else
            currvalue = info.PhraseInfo.Rule.Id
        End If

        gVRCommandID = currvalue
        gCollectedText = tHeard

        gVRPhrase = tHeard
        If gDetailedLogging Then
            WriteMon("HSPhone", "Heard (parsed): " & tHeard)
        End If
        gVROrigPhrase = phrasecommand
        ' Yes and no are normalised in the parsed phrase and collected text before SetLastVR, but
        ' the original phrase keeps its raw wording until after that call, so the recorded raw
        ' phrase is what was actually said.
        If gVRCommandID = VC_YES Then
            gCollectedText = "yes"
            gVRPhrase = "yes"
        End If
        If gVRCommandID = VC_NO Then
            gCollectedText = "no"
            gVRPhrase = "no"
        End If
        gLegacyVR.SetLastVR(gVROrigPhrase, gVRPhrase, gVRCommandID, "Phone", gLineNumber.ToString)

        If gVRCommandID = VC_YES Then
            gVROrigPhrase = "yes"
        End If
        If gVRCommandID = VC_NO Then
            gVROrigPhrase = "no"
        End If
        ' Speech is stopped and the recognized flag is set last, after every global is filled in.
        StopSpeaking()
        gVRCommand_Recognized = True
    End Sub

    ''' <summary>
    ''' Parses like OnVRCommand_Internal, but packs the raw text, parsed text and rule ID into a
    ''' RecognitionInfo and queues it for VRThreadRecognition instead of setting globals.
    ''' </summary>
    Private Sub OnVRCommand_EXTERNAL(ByVal info As SpeechLib.ISpeechRecoResult)
        Dim i As Integer
        Dim tStrings() As String
        Dim nTokens As Integer
        Dim lastone As Integer
        Dim indx As Integer
        Dim currvalue As Integer
        Dim phrasecommand As String = ""
        Dim tHeard As String = ""
        On Error Resume Next
        phrasecommand = info.PhraseInfo.GetText()
        tHeard = phrasecommand
        If gDetailedLogging Then
            WriteMon("HSPhone", "Heard(raw): " & phrasecommand)
        End If

        If info.PhraseInfo.Properties Is Nothing Then
            GoTo punch

        Else
            nTokens = info.PhraseInfo.Properties.Count
            tStrings = Split(tHeard)
            Dim tokennum As Integer
            If nTokens > 0 Then
                lastone = nTokens - 1
                For i = 0 To lastone
                    If info.PhraseInfo.Properties(i).Name = "NUMBER" Then
                        tokennum = info.PhraseInfo.Properties(i).FirstElement
                        tStrings(tokennum) = info.PhraseInfo.Properties(i).Value
                        If info.PhraseInfo.Properties(i).NumberOfElements > 1 Then
                            For indx = 1 To info.PhraseInfo.Properties(i).NumberOfElements - 1
                                tStrings(tokennum + indx) = ""
                            Next
                        End If
                    End If

                    If info.PhraseInfo.Properties(i).Name = "TYPE_STRING" Then
                        tokennum = info.PhraseInfo.Properties(i).FirstElement
                        tStrings(tokennum) = info.PhraseInfo.Properties(i).Value
                        If info.PhraseInfo.Properties(i).NumberOfElements > 1 Then
                            For indx = 1 To info.PhraseInfo.Properties(i).NumberOfElements - 1
                                tStrings(tokennum + indx) = ""
                            Next
                        End If
                    End If
                Next
                tHeard = ""
                lastone = UBound(tStrings)
                For i = 0 To lastone
                    If tStrings(i) <> "" Then tHeard = tHeard & " " & tStrings(i)
                Next
                tHeard = tHeard.Trim
            End If
        End If
punch:
        ' The rule ID is read here on every path, so the jump past the repeated read for empty
        ' text gives the same value.
        currvalue = info.PhraseInfo.Rule.Id

        If tHeard = "" Then
            GoTo enqueue

        End If
        currvalue = info.PhraseInfo.Rule.Id
enqueue:
        Dim vrcommand As New clsVR.RecognitionInfo
        vrcommand.Raw_Phrase = phrasecommand
        vrcommand.Parsed_Phrase = tHeard
        vrcommand.Phrase_ID = currvalue
        ' The item is enqueued before Set, so the worker finds it when woken.
        VRRecoQueue_INTERNAL.Enqueue(vrcommand)
        VRRecoThreadEvent.Set()
    End Sub

    ''' <summary>
    ''' Runs on its own thread until it is aborted or an exception escapes, at which point it logs
    ''' and ends.
    ''' </summary>
    Private Sub VRThreadRecognition()
        Try

            Do

                ' The event is manual-reset and each wake-up empties the queue, so an item
                ' enqueued while the event is being reset is not left waiting.
                VRRecoThreadEvent.WaitOne()
                VRRecoThreadEvent.Reset()

                Do While VRRecoQueue_INTERNAL.Count > 0

                    Dim phrase As clsVR.RecognitionInfo = Nothing

                    phrase = VRRecoQueue_INTERNAL.Dequeue()

                    If phrase IsNot Nothing Then
                        ProcessVRPhrase(phrase)
                    End If

                Loop

            Loop

        Catch exTAexit As Threading.ThreadAbortException When Not Threading.Thread.CurrentThread.Name.EndsWith("_Recognition LOCAL")
            ' An abort on a thread whose name does not end in "_Recognition LOCAL" is logged as a
            ' normal stop; an abort on a thread with that name falls to the general handler and is
            ' logged as a warning.
            WriteMon("ASR", "Speech Recognition Stopped on Phone Line " & gLineNumber.ToString)
        Catch ex As Exception
            WriteMon("Warning", "In Recognition thread for Phone Line " & gLineNumber.ToString & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Phrase IDs from 410000 to 419999 mark a phrase shared by several events. Each
    ''' voice-recognition trigger is examined: a subtype above 3 sets gotoneofground, and a trigger
    ''' on an event whose Voice_Rec_Tag equals the ID produces a new entry carrying that event's
    ''' evRef as its ID.
    ''' </summary>
    Private Sub ProcessVRPhrase(ByRef phrase As clsVR.RecognitionInfo)

        Try

            If gDetailedLogging Then WriteMon("HSPhone", "Processing VR Phrase from Phone Line " & gLineNumber.ToString & ", ID=" & phrase.Phrase_ID.ToString & ", Raw_Phrase=" & phrase.Raw_Phrase & ", Command=" & phrase.Parsed_Phrase)

            'Detect a Duplicate Phrase Rule
            If phrase.Phrase_ID >= 410000 AndAlso phrase.Phrase_ID <= 419999 Then

                Dim trigevents = EventManager.GetEventsWithTrigger(Scheduler.Classes.TRIGGER_TYPE.TYPE_VOICE_REC)

                ' A duplicate-range phrase with no voice-recognition events is dropped without
                ' trigger evaluation.
                If trigevents Is Nothing Then Exit Sub

                If trigevents.Count < 1 Then Exit Sub

                Dim gotdupeforsecondtime As Boolean = False, gotoneofground As Boolean = False
                For Each trigevent In trigevents

                    If trigevent IsNot Nothing Then

                        Dim alltrigs = trigevent.Triggers.GetAllOf(Scheduler.Classes.TRIGGER_TYPE.TYPE_VOICE_REC)

                        If alltrigs IsNot Nothing AndAlso alltrigs.Count >= 1 Then

                            For Each tr In alltrigs
                                If tr Is Nothing Then Continue For

                                If tr.TriggerSubType > 3 Then
                                    gotoneofground = True
                                ElseIf trigevent.Voice_Rec_Tag = phrase.Phrase_ID Then

                                    Dim tRecInfo As New clsVR.RecognitionInfo
                                    tRecInfo.Host = phrase.Host
                                    tRecInfo.Parsed_Phrase = phrase.Parsed_Phrase
                                    tRecInfo.Phrase_ID = trigevent.evRef
                                    tRecInfo.Raw_Phrase = phrase.Raw_Phrase
                                    tRecInfo.DupeAfterFirst = gotdupeforsecondtime

                                    ' The first match goes straight onto the work queue and runs
                                    ' triggers unless a subtype-above-3 trigger was seen earlier
                                    ' in the scan; each later match is marked DupeAfterFirst and
                                    ' SkipAnyTrigs and waits in VRCommandQueue_Held. Example:
                                    ' three matching events give one queued entry and two held
                                    ' ones.
                                    If gotdupeforsecondtime = False Then
                                        If gotoneofground Then
                                            tRecInfo.SkipAnyTrigs = True
                                        End If
                                        gotdupeforsecondtime = True  ' one marker
                                        If gDetailedLogging Then WriteMon("HSPhone", "Queuing DUPE VR Phrase to be processed for Phone Line " & gLineNumber.ToString & ", ID=" & tRecInfo.Phrase_ID.ToString)

                                        VRRecoQueue_INTERNAL.Enqueue(tRecInfo)
                                    Else
                                        ' Always dont run the Dupes trigger for the rest.
                                        tRecInfo.SkipAnyTrigs = True
                                        If gDetailedLogging Then WriteMon("HSPhone", "Queuing DUPE VR Phrase to be processed LATER for Phone Line " & gLineNumber.ToString & ", ID=" & tRecInfo.Phrase_ID.ToString)
                                        VRCommandQueue_Held.Enqueue(tRecInfo)
                                    End If
                                End If

                            Next

                        End If

                    End If

                Next
                ' The duplicate-range phrase itself returns here without trigger evaluation; its
                ' queued entry is picked up by the worker's drain loop.
                VRRecoThreadEvent.Set()
                Exit Sub
            End If

        Catch ex As Exception
            ' If the duplicate scan throws, the phrase continues to the normal trigger path below.
            WriteMon("Error", "Exception processing duplicate event VR Phrases for Phone Line " & gLineNumber.ToString & ": " & ex.Message)
        End Try

        Try

            ' Entries marked SkipAnyTrigs bypass trigger evaluation but still reach
            ' NonHeldDupeCommandExists.
            If Not phrase.SkipAnyTrigs Then
                If gDetailedLogging Then WriteMon("HSPhone", "Checking Triggers for VR Phrase from Phone Line " & gLineNumber.ToString & ", Phrase=" & phrase.Raw_Phrase)
                ' The evaluation carries both the raw and the parsed phrase with RecID 0, marked
                ' as coming from the phone on this line.
                TriggerEvalEnqueue(New Scheduler.Classes.clsEventTriggerEval_VOICEREC With {.TimeVal = Now, .Voice_CMD = phrase.Raw_Phrase, .Phrase = phrase.Parsed_Phrase, .RecID = 0, .VRFrom = Scheduler.Classes.clsEventTriggerEval_VOICEREC.enumFrom.Phone, .Phone_Line = gLineNumber}, False)

            End If

            NonHeldDupeCommandExists(phrase)
        Catch ex As Exception
            WriteMon("Error", "Exception processing VR Phrase for Phone Line " & gLineNumber.ToString & ": " & ex.Message)
        End Try

    End Sub


#End Region

End Class
