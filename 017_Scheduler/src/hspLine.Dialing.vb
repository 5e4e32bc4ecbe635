' Dialing out, DTMF key handling, voice-recognition results and handset off-hook handling for one
' phone line. ScriptDialing calls DialNumber, which cleans the number, adds prefixes, dials
' through the driver for the modem type and logs the call. ScriptDialing then polls gLineStatus
' until the call connects, fails or times out. The disableDTMFDial flag links dialing and key
' input: while it is set, On_Character2 drops incoming keys. hook_change sets WaitingForCommandKey
' and last_offhook, and On_Character reads both to decide what the next key from the handset
' means.
Imports HomeSeerAPI
Partial Public Class hspLine

    Dim parent As PhoneApp

    ''' <summary>
    ''' Stamped by hook_change; On_Character connects the call only if the command key arrives
    ''' within 5 seconds of this time.
    ''' </summary>
    Dim last_offhook As DateTime

    ''' <summary>
    ''' Set by hook_change when an off-hook is not answered at once; On_Character clears it on the
    ''' next key.
    ''' </summary>
    Dim WaitingForCommandKey As Boolean

    Dim OffHookRecoverOK As Boolean

    ''' <summary>
    ''' When above zero, On_Character treats a "*" from an off-hook handset as a request to take the
    ''' incoming call.
    ''' </summary>
    Dim blockRings As Integer

    ''' <summary>
    ''' Holds the keys pressed on the handset while the line is not connected and outgoing-call
    ''' logging is 1; a leading command key is not stored.
    ''' </summary>
    Private LastNumberDialed As String
    ''' <summary>
    ''' Re-entry guard for ScriptDialing and a gate for On_Character2. DialNumber sets it, and in
    ''' this code only ScriptDialing's connected branch clears it.
    ''' </summary>
    Private disableDTMFDial As Boolean
    Dim HandsetDisabled As Boolean

    Dim SayPauseDelay As Integer

    Dim LineMonInt As clsMonInt

    Const CWWaitTime As Integer = 10000 '10 seconds

    Dim VoiceRepeaterTimer As clsMonInt
    Dim RingTimer10Sec As clsMonInt
    Dim gTimeoutTimerInt As clsMonInt

    Dim last_speaker_out_ID As Integer
    Dim LastDTMFTime As Date
    Dim BlockRingsStartTime As Integer
    Dim CIDTimer As Integer


#Region "Voice Recognition of phone line"
    Dim CurrentVRPhrase As String
    Dim vrPhraseID As Integer
    Dim vrRawPhrase As String
    Private vrPhraseActive As Boolean

    ''' <summary>
    ''' Ends with vrPhraseActive set, after the recognized phrase has been stored, turned into a
    ''' trigger and recorded as the last recognition.
    ''' </summary>
    Private Sub ProcessVRPhraseBroadcast(ByRef vr As clsVR.RecognitionInfo)
        If vr Is Nothing Then Exit Sub

        Try
            Me.vrPhraseID = vr.Phrase_ID
            CurrentVRPhrase = vr.Parsed_Phrase
            Me.gVRPhrase = vr.Parsed_Phrase
            If gDetailedLogging = True Then
                WriteMon("HSPhone", "Heard (parsed): " & vr.Parsed_Phrase, "", 0, "", 0, True)
            End If
            vrRawPhrase = vr.Raw_Phrase

            ' Turns the yes and no recognition IDs into fixed words, so triggers and scripts see
            ' "yes" or "no" whatever text the recognizer parsed.
            If vrPhraseID = VC_YES Then
                CurrentVRPhrase = "yes"
                Me.gVRPhrase = "yes"
            End If
            If vrPhraseID = VC_NO Then
                CurrentVRPhrase = "no"
                Me.gVRPhrase = "no"
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception processing VR Phrase (Load Data) for Phone Line " & Me.gLineNumber.ToString & ": " & ex.Message, "", 0, "", 0, True)
            ' A failure while loading the data leaves before any trigger is queued or last-VR
            ' record is written.
            Exit Sub
        End Try

        If gDetailedLogging = True Then
            WriteMon("HSPhone VR", "Processing (Line " & gLineNumber.ToString & ") ID=" & Me.vrPhraseID.ToString & ", Raw=" & vrRawPhrase & ", Parsed=" & gVRPhrase, "", 0, "", 0, True)
        End If

        Try
            ' The trigger gets the raw phrase before the yes/no rewrite below, but the parsed
            ' phrase after it.
            TriggerEvalEnqueue(New Classes.clsEventTriggerEval_VOICEREC With {.TimeVal = Now, .VRFrom = Classes.clsEventTriggerEval_VOICEREC.enumFrom.Phone, .Voice_CMD = vrRawPhrase, .Host = "", .Phone_Line = gLineNumber, .Phrase = Me.gVRPhrase, .RecID = vrPhraseID}, False)
        Catch ex As Exception
            WriteMon("Error", "Exception loading trigger data for VR Phrase from Phone Line " & Me.gLineNumber.ToString & ": " & ex.Message, "", 0, "", 0, True)
        End Try

        'Set Last VR
        Try
            gLegacyVR.SetLastVR(vrRawPhrase, gVRPhrase, vrPhraseID, "Phone", gLineNumber.ToString)
        Catch
        End Try

        'If we are getting a Yes / No, set it into the raw phrase for the script processor.
        Try
            ' Raw is rewritten only after the trigger and last-VR record have used the original
            ' text.
            If vrPhraseID = VC_YES Then
                vrRawPhrase = "yes"
            End If
            If vrPhraseID = VC_NO Then
                vrRawPhrase = "no"
            End If
        Catch
        End Try

        Try
            ' Stops any prompt being spoken, since the caller has already answered.
            StopSpeaking()
        Catch

        End Try
        vrPhraseActive = True

    End Sub

#End Region

#Region "Scripting Dialing"
    'This is used for VR dialing numbers thru the Voice Recognition Module calling subs in scheduler. 
    Public Function ScriptDialing(ByVal Number As String, ByVal hangup As Boolean, Optional ByVal NoWait As Boolean = False, Optional ByVal addprefix As Boolean = False) As line_status_values
        ' Errors are ignored line by line, so a failed driver call does not stop the status
        ' polling below.
        On Error Resume Next
        Dim secondnum As String = ""
        Dim x As Integer, y As Integer

        ' A second call made while dialing is in progress returns at once, with no status
        ' assigned.
        If disableDTMFDial = True Then Exit Function
        disableDTMFDial = True

        OffHookRecoverOK = False

        HandsetDisabled = False

        BlockRingsStartTime = 0
        gTimeoutTimer = -60
        CIDTimer = -32000
        gTimeoutTimer = -30
        LineMonInt.Logging = True

        Call PatternReset()

        ' Only the part before the semicolon is dialed. The rest is kept and sent as tones once
        ' the call connects, for example an internal extension.
        If InStr(1, Number, ";") <> 0 Then
            secondnum = MidString(Number, 2, ";")

            Number = MidString(Number, 1, ";")
        End If

        DialNumber(Number, hangup, addprefix)

        ' When hangup is set, the line is dropped right after dialing and no status is assigned.
        If hangup = True Then
            Call ForceDisconnect(False)
        Else

            ' Polls about every 10 ms for up to 5001 passes, which is roughly 50 seconds plus any
            ' time spent in the other branches.
            For x = 0 To 5000
                System.Threading.Thread.Sleep(10)
                Application.DoEvents()
                ' Exit after telephone rings or line is busy, just in case.
                Select Case gLineStatus
                    ' A line still marked as dialing is forced to connected after a 2 second wait,
                    ' so the next pass takes the connected branch. A busy result that arrives
                    ' first is caught by the busy case instead.
                    Case line_status_values.LINE_DIALING
                        '2 second delay in case line busy is received while dialing
                        System.Threading.Thread.Sleep(2000)
                        gLineStatus = line_status_values.LINE_CONNECTED
                    Case line_status_values.LINE_IDLE
                        ScriptDialing = line_status_values.LINE_ERROR
                        WriteMon("Warning", "Resetting line due to error dialing. (2)", "", 0, "", 0, True)
                        Call ForceDisconnect(False)
                        Exit Function
                    Case line_status_values.LINE_BUSY
                        ScriptDialing = line_status_values.LINE_BUSY
                        WriteMon("Warning", "Resetting line due to line busy. (3)", "", 0, "", 0, True)
                        Call ForceDisconnect(False)
                        Exit Function
                    Case line_status_values.LINE_REORDER
                        ScriptDialing = line_status_values.LINE_REORDER
                        WriteMon("Warning", "Resetting line due to reorder tone", "", 0, "", 0, True)
                        Call ForceDisconnect(False)
                        Exit Function
                    ' Connecting re-enables DTMF input by clearing disableDTMFDial.
                    Case line_status_values.LINE_CONNECTED

                        LineMonInt.Logging = True
                        disableDTMFDial = False

                        'used to create a delay, reduces the response time so that we can safely mute the mic.
                        If NoWait = False Then
                            ' Waits 80 × 100 ms = 8 seconds, polling HandsetDisabled each time. If
                            ' it becomes set, the call is dropped and reported as busy.
                            For y = 0 To 79
                                System.Threading.Thread.Sleep(100)
                                If HandsetDisabled = True Then
                                    WriteMon("Warning", "Resetting line due to line busy (4)", "", 0, "", 0, True)
                                    Call ForceDisconnect(False)
                                    ScriptDialing = line_status_values.LINE_BUSY
                                    Exit Function
                                End If
                            Next
                        End If

                        'dial commands for internal transfers
                        If secondnum <> "" Then
                            Dim c As String = ""
                            Dim x2 As Integer

                            x2 = 1

                            ' Sends the keys one at a time with 100 ms between them, and each
                            ' comma pauses one second. For example "12,3" sends 1 and 2, waits,
                            ' then sends 3. Mid returns "" past the end of the string, which ends
                            ' the loop.
                            Do
                                c = Mid(secondnum, x2, 1)
                                If c = "" Then
                                    Exit Do
                                End If
                                If c = "," Then
                                    System.Threading.Thread.Sleep(1000)
                                Else
                                    SendTones(c, 0)
                                    'sleep between numbers 
                                    System.Threading.Thread.Sleep(100)
                                End If
                                x2 += 1
                            Loop
                            WriteMon("Warning", "Resetting line due to dialing complete. (6)", "", 0, "", 0, True)
                            Call ForceDisconnect(False)
                        End If

                        ' Returns the live line status, which is connected unless something else
                        ' changed it during the wait.
                        ScriptDialing = gLineStatus
                        Exit Function
                End Select
            Next

            WriteMon("Warning", "Resetting line due to dialing timeout. (7)", "", 0, "", 0, True)
            Call ForceDisconnect(False)
            ScriptDialing = line_status_values.LINE_TIMEOUT
        End If

    End Function
#End Region

#Region "Dialing Number"

    'This code dials numbers
    Sub DialNumber(ByVal num As String, ByVal hangup As Boolean, ByVal addprefix As Boolean)
        Dim DialString As String = ""
        Dim DialedNumber As String = ""

        On Error Resume Next

        ' An empty number leaves gLineStatus as it was, so a polling caller such as ScriptDialing
        ' sees the status from before the call.
        If num = "" Then
            WriteMon("Warning", "No phone number to dial, exiting dial", "", 0, "", 0, True)
            Exit Sub
        End If

        OffHookRecoverOK = False

        On Error GoTo err_

        ' The prefix length checks below count only the characters RemoveChar keeps.
        DialString = RemoveChar(num)
        DialedNumber = DialString

        gLineStatus = line_status_values.LINE_DIALING

        disableDTMFDial = True

        StopListening()

        ' Prefixes apply only to numbers of 7 or more characters. From 10 characters the
        ' long-distance prefix goes first, and the general prefix is then put in front of it. For
        ' example "5551234567" with long-distance prefix "1" and general prefix "9" becomes
        ' "915551234567".
        If addprefix = True Then
            'Add prefixes to phone number
            If Len(DialedNumber) >= 7 Then
                If Len(DialedNumber) >= 10 Then
                    If gPrefixLD <> "" Then
                        DialedNumber = gPrefixLD & DialedNumber
                    End If
                End If

                If gPrefixAll <> "" Then
                    DialedNumber = gPrefixAll & DialedNumber
                End If
            End If
        End If

        WriteMon("Phone Line " & gLineNumber.ToString, "Dialing number: " & DialedNumber, "", 0, "", 0, True)
        Dim DialCompleted As String = ""

        Select Case gModemType

            Case hspenum_modemtypes.HIPHONE

                BlockRingsStartTime = 0

                gdriver.dial(DialedNumber)

            ' Mutes the speaker, then dials. A driver reply of "BUSY" marks the line busy, and
            ' ScriptDialing's busy case then hangs up.
            Case hspenum_modemtypes.HSPCI
                gdriver.SpeakerVolume(0)

                DialCompleted = gdriver.dial(DialedNumber)
                If DialCompleted = "BUSY" Then
                    gLineStatus = line_status_values.LINE_BUSY

                End If

            Case hspenum_modemtypes.TAPI


        End Select

        parent.PhoneEvent(gLineNumber, event_values.EV_DIALED_NUMBER, "")

        Dim nam As String = "Unknown"

        'search for number in contacts
        Dim search_results As Boolean = False

        Dim y As Integer
        If gLogOutgoingCalls <> 0 Then
            Dim adr As clsContact = Nothing

            'See if number exists in address book. 1 time without wildcards. and 2 time with wildcards.
            y = 1
            ' Makes two passes over the address book, the first skipping wildcard entries and the
            ' second using only them. An exact entry therefore wins over a wildcard match, and the
            ' first matching contact supplies the name "First Last".
            Do
                For Each adr In PhoneApp.AddressBook
                    If y = 1 Then
                        If Global_Utils.HasWildCard(adr) = True Then Continue For
                    End If

                    If y = 2 Then
                        If Global_Utils.HasWildCard(adr) = False Then Continue For
                    End If

                    If ((ComparePhoneNumber(DialedNumber, adr.home_phone) _
                        Or ComparePhoneNumber(DialedNumber, adr.home_phone_2) _
                        Or ComparePhoneNumber(DialedNumber, adr.cell_phone) _
                        Or ComparePhoneNumber(DialedNumber, adr.cell_phone_2) _
                        Or ComparePhoneNumber(DialedNumber, adr.fax_home) _
                        Or ComparePhoneNumber(DialedNumber, adr.fax_work) _
                        Or ComparePhoneNumber(DialedNumber, adr.business_phone) _
                        Or ComparePhoneNumber(DialedNumber, adr.business_phone_2)) _
                    And DialedNumber <> "") Then
                        search_results = True
                        nam = adr.First & " " & adr.Last
                        Exit For
                    End If
                Next

                If search_results = True Then
                    Exit Do
                End If
                If y = 1 Then
                    y = 2
                Else
                    Exit Do
                End If
            Loop
        End If
        ' Called even when logging is off; LogOutgoingCall checks the setting again and then does
        ' nothing.
        LogOutgoingCall(FormatPhoneNumber(DialedNumber), nam)
        Exit Sub

err_:
        WriteMon("Error", "Program Error in DialNumber: " & "Line: " & Me.gLineName & " " & Err.Description, "", 0, "", 0, True)

    End Sub

    ''' <summary>
    ''' Keeps digits and the dial symbols # * , ! in their order and drops everything else. For
    ''' example "(555) 123-4567,#" becomes "5551234567,#". A Nothing input gives "".
    ''' </summary>
    Private Function RemoveChar(ByVal i As String) As String
        Dim strLen As Short
        Dim CharNum As Short
        Dim asciinum As Integer
        Dim result As String = ""


        RemoveChar = ""


        If i Is Nothing Then Exit Function

        strLen = Len(i)

        For CharNum = 1 To strLen

            asciinum = Asc(Mid(i, CharNum, 1))

            ' push all the numbers together
            If asciinum >= 48 And asciinum <= 57 Then
                result = result & Mid(i, CharNum, 1)
            Else
                Select Case asciinum
                    Case 35 '#
                    Case 42 '*
                    Case 44 ',
                    Case 33 '!

                    Case Else
                        GoTo skipped
                End Select
                result = result & Mid(i, CharNum, 1)

            End If
skipped:
        Next
        RemoveChar = result


    End Function

    Private Sub LogOutgoingCall(ByVal PhoneNumber As String, ByVal name As String)

        If gLogOutgoingCalls <> 0 Then

            Try
                ' Appends one line per call to the callers log, with fields separated by the ~!~
                ' marker.
                My.Computer.FileSystem.WriteAllText(PhoneUtil.OsPath(PhoneApp.gExePath & "\Data\HSPhone\Callers.log"), Date.Now & " ~!~Info~!~Outgoing call, Number: " & PhoneNumber & " Name: " & name & vbCrLf, True)
            Catch ex As Exception
                WriteMon("Error", "Writing to callers.log file in LogOutGoingCall: " & ex.Message, "", 0, "", 0, True)
            End Try

        End If
    End Sub

#End Region

#Region "On Character"

    Private Sub On_Character(ByVal ValIn As String)
        Dim numstr As String

        On Error Resume Next
        SayPauseDelay = 0
        ' all incoming characters go through this sub
        numstr = ValIn
        numstr = numstr.Trim

        ' Collects the number typed on the handset for the log. The first key is skipped if it is
        ' the command key.
        If gLineStatus <> line_status_values.LINE_CONNECTED Then
            If gHandsetOffHook = True And (gLogOutgoingCalls = 1) Then
                If Not (numstr = gCommandKey And (LastNumberDialed = "")) Then
                    LastNumberDialed = LastNumberDialed & numstr
                End If
            End If
        End If

        If WaitingForCommandKey = True Then
            ' Any key other than the command key ends the wait and is passed on as an ordinary
            ' key. On this modem type, with logging off, audio goes to the line; with logging on,
            ' the timeout timer is set up instead.
            If numstr <> gCommandKey Then
                WaitingForCommandKey = False
                If gModemType = hspenum_modemtypes.HIPHONE Then
                    If gLogOutgoingCalls = 0 Then
                        gdriver.HandsetLine() ' This shifts audio to the line side (mic and speaker)
                    Else
                        Me.gTimeoutTimerInt.Duration = CWWaitTime
                        Me.gTimeoutTimerInt.Interval = 15000
                        Me.gTimeoutTimerInt.Logging = True
                    End If
                End If
                On_Character2(numstr)
                Exit Sub
            Else
                'special handling for x>1 conditions
                If DateDiff(DateInterval.Second, last_offhook, Now) <= 5 Then
                    gdriver.HandsetModem() ' This shifts audio to the handset side
                    WaitingForCommandKey = False
                    OffHookRecoverOK = False
                    OnConnected(True)
                Else
                    WaitingForCommandKey = False
                End If
            End If

        ElseIf blockRings > 0 Then
            ' "*" from an off-hook handset drops the application's current call and puts the
            ' handset on the incoming call, answering it first on this modem type.
            If numstr = "*" And Me.gHandsetOffHook = True Then
                WriteMon("Phone Line " & gLineNumber.ToString, "Switching to incoming call", "", 0, "", 0, True)
                StopSpeaking()
                StopListening()
                ClearBuffer()
                StopCall(False, False)
                Me.VoiceRepeaterTimer.Logging = False
                If gModemType = hspenum_modemtypes.HIPHONE Then
                    gdriver.Answer()
                End If
                gdriver.HandsetLine() ' Audio goes directly to the handset
            Else
                On_Character2(numstr)
            End If
        Else
            On_Character2(numstr)
        End If

    End Sub

    Private Sub On_Character2(ByVal ValIn As String)
        ValIn = ValIn.Trim

        ' Each key resets the timeout counter, so activity keeps the session open.
        gTimeoutTimer = 0
        last_speaker_out_ID = 0

        ' Keys arriving while a dial is in progress are dropped so they do not mix with the number
        ' being dialed.
        If disableDTMFDial = True Then
            WriteMon("Warning", "Ignoring DTMF due to busy dialing", "", 0, "", 0, True)
            Exit Sub
        End If

        StopListening()
        StopSpeaking()
        ' Keys build up in DTMFBuffer, and DTMFCount and LastDTMFTime record how many there are
        ' and when the last one arrived.
        DTMFBuffer = DTMFBuffer & ValIn
        DTMFCount += 1
        LastDTMFTime = Now

    End Sub
#End Region

#Region "Hook Change"
    Private Sub hook_change()

        Try
            ' Repeated off-hook events are ignored until the handset is marked back on hook.
            If gHandsetOffHook = True Then Exit Sub

            gDialiedDTMFCondition = False

            last_offhook = Now

            gHandsetOffHook = True

            parent.PhoneEvent(gLineNumber, event_values.EV_OFF_HOOK, "")
            RingDebounce()

            If gMuteRings = 1 Then
                gdriver.StopMuteRings(False)
            End If

            ' did i just answer a call
            If gLineStatus = line_status_values.LINE_CONNECTED Then
                StopSpeaking()
                StopListening()
                gdriver.SpeakWait()

                StopCall(False, False)

                ClearBuffer()

                VoiceRepeaterTimer.Logging = False
                gdriver.HandsetLine()
            Else

                If gModemType = hspenum_modemtypes.HIPHONE Then
                    If gMuteRings = 1 Then
                        gdriver.StopMuteRings(False)
                    End If
                End If

                ' Picking up while the line rings is treated as answering the incoming call by
                ' hand: the ring count and ring timer are reset and the application stays out.
                If gLineStatus = line_status_values.LINE_RINGING Then
                    gLineStatus = line_status_values.LINE_IDLE
                    gInRings = 0
                    RingTimer10Sec.Logging = False
                    WriteMon("Phone Line " & gLineNumber.ToString, "Ignoring off hook due to incoming call", "", 0, "", 0, True)

                    If gModemType = hspenum_modemtypes.HIPHONE Then
                        gdriver.HandsetLine()
                    End If
                ElseIf Me.gAnswerInternalEnabled <> 1 Then
                    WriteMon("Phone Line " & gLineNumber.ToString, "Internal answer is disabled, ignoring off-hook", "", 0, "", 0, True)
                ElseIf gAnswerOffHook = 1 Then
                    If Me.gDetailedLogging = True Then
                        WriteMon("HSPhone", "Immediate answer is enabled, answering now", "", 0, "", 0, True)
                    End If
                    gdriver.HandsetMonitorDTMF()
                    gdriver.HandsetModem()
                    gdriver.ModemOut("ATM0")

                    WaitingForCommandKey = False
                    OffHookRecoverOK = False
                    OnConnected(True)
                Else
                    ' Otherwise the driver only watches for keys and the line waits for the
                    ' command key, which On_Character handles.
                    Select Case gModemType
                        Case hspenum_modemtypes.HSPCI
                            gdriver.HandsetMonitorDTMF()
                            gdriver.ModemOut("ATM0")

                        Case hspenum_modemtypes.HIPHONE
                            gdriver.HandsetMonitorDTMF()

                        Case hspenum_modemtypes.TAPI

                    End Select

                    WaitingForCommandKey = True

                    If gDetailedLogging = True Then WriteMon("HSPhone", "Waiting for Command Key (" & gCommandKey & ") ...", "", 0, "", 0, True)
                End If
            End If

            ' Runs on every path that gets past the guard, so the 10-second ring timer stays off
            ' once the handset is up.
            RingTimer10Sec.Logging = False

        Catch ex As Exception
            WriteMon("Error", "In off hook: " & ex.Message, "", 0, "", 0, True)
        End Try

    End Sub
#End Region

End Class
