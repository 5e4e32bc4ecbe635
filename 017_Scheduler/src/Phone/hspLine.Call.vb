Imports System.IO

' A call on the line: speaking and listening, the handset going off and on hook, the caller's
' touch tones and recognised phrases, taking a message into a mailbox, and ending the call.
Partial Public Class hspLine

    Private mRecordStarted As Date
    ''' <summary>The length in seconds of the last recording ($MESSAGE_LENGTH).</summary>
    Private MessageLength As Integer

#Region "Speaking and listening"
    ''' <summary>
    ''' Speaks text to the line; text that names an existing .wav file is played instead. It does
    ''' not wait: SpeakWait does, and the IVR script waits before its next line by itself.
    ''' </summary>
    Public Sub Speak(ByVal txt As String)
        If txt Is Nothing OrElse txt.Trim = "" Then Exit Sub
        If gdriver Is Nothing Then
            WriteMon("Warning", "Phone line " & gLineName & " has no device, not speaking: " & txt, "", 0, "", 0, True)
            Exit Sub
        End If
        Try
            If txt.Trim.ToLower.EndsWith(".wav") AndAlso File.Exists(PhoneUtil.OsPath(txt.Trim)) Then
                PlayWav(PhoneUtil.OsPath(txt.Trim))
                Exit Sub
            End If
            If gDetailedLogging Then WriteMon("Phone Line " & gLineNumber.ToString, "Speaking: " & txt, "", 0, "", 0, True)
            gdriver.Speak(ProcessText(txt))
        Catch ex As Exception
            WriteMon("Error", "Speaking on phone line " & gLineName & ": " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub

    ''' <summary>Waits until the line has finished speaking and playing.</summary>
    Public Sub SpeakWait()
        Try
            If gdriver IsNot Nothing Then gdriver.SpeakWait()
        Catch ex As Exception
            WriteMon("Error", "In SpeakWait on phone line " & gLineName & ": " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub

    ''' <summary>Stops what the line is saying or playing.</summary>
    Public Sub StopSpeaking()
        Try
            If gdriver Is Nothing Then Exit Sub
            gdriver.StopSpeaking()
            gdriver.StopPlayWave()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub StopListening()
        m_Listening = False
        If gdriver IsNot Nothing Then DisableListen()
    End Sub

    ''' <summary>Removes the voice commands a script or the scripting interface added to the line.</summary>
    Public Sub RemoveAllVoiceCommands()
        StopListening()
        ResetGrammarVariables()
        mCurrentGrammarIndex = 0
        ClearScriptCommands()
    End Sub

    ''' <summary>The names of the text-to-speech voices the line can speak with.</summary>
    Public Function TTSVoiceList() As Collection
        Dim c As New Collection
        Try
            Dim v As New SpeechLib.SpVoice
            Dim tokens As SpeechLib.ISpeechObjectTokens = v.GetVoices()
            For i As Integer = 0 To tokens.Count - 1
                c.Add(tokens.Item(i).GetDescription())
            Next
        Catch ex As Exception
            WriteMon("Warning", "Listing the text-to-speech voices: " & ex.Message, "", 0, "", 0, True)
        End Try
        Return c
    End Function
#End Region

#Region "Caller input and the handset"
    ''' <summary>A touch tone from the line or the handset: it goes to the digit buffer (On_Character).</summary>
    Private Sub modem_hspci_Process_DTMF(ByVal asDTMF As String)
        If asDTMF Is Nothing OrElse asDTMF = "" Then Exit Sub
        On_Character(asDTMF)
    End Sub

    ''' <summary>A phrase the line's recogniser heard: it feeds the script (lCommandID) and the voice triggers.</summary>
    Private Sub HandleRecognized(ByVal Recognized As SpeechLib.ISpeechRecoResult)
        If Recognized Is Nothing Then Exit Sub
        OnVRCommand_Internal(Recognized)
        lCommandID = gVRCommandID
        gCleanVRPhrase = gVRPhrase
        OnVRCommand_EXTERNAL(Recognized)
    End Sub

    Private Sub HandleOffHook()
        hook_change()
    End Sub

    ''' <summary>
    ''' The local handset was hung up: a call the handset had (internal, or taken over from the
    ''' script) ends, and digits dialed on the handset are reported as the dialed number.
    ''' </summary>
    Private Sub HandleOnHook()
        If Not gHandsetOffHook Then Exit Sub
        gHandsetOffHook = False
        WaitingForCommandKey = False
        gTimeoutTimerInt.Logging = False
        gParentPhoneApp.PhoneEvent(gLineNumber, event_values.EV_ON_HOOK, "")
        If LastNumberDialed <> "" Then
            gDialiedDTMFCondition = True
            gParentPhoneApp.PhoneEvent(gLineNumber, event_values.EV_DIALED_NUMBER, LastNumberDialed)
            LogOutgoingCall(FormatPhoneNumber(LastNumberDialed), "Unknown")
            LastNumberDialed = ""
        End If
        If gLineStatus = line_status_values.LINE_CONNECTED AndAlso (gInternalCall OrElse Not gRunningScript.Enabled) Then
            ForceDisconnect(False)
        End If
    End Sub

    ''' <summary>Empties the caller's digits and the recognition result of the line.</summary>
    Private Sub ClearAllInput()
        ClearDigits()
        nDTMFCount = 0
        lCommandID = -1
        gVRPhrase = ""
        gCollectedText = ""
        gVRCommand_Recognized = False
        Q_VR.Clear()
    End Sub

    Private Sub ClearBuffer()
        ClearDigits()
        nDTMFCount = 0
    End Sub
#End Region

#Region "Rings"
    ''' <summary>Forgets the rings of the current call and any custom ring in progress.</summary>
    Private Sub PatternReset()
        gRingTimer.Enabled = False
        gInRings = 0
        gIsConnected_RingCount = 0
        RingSuppressionDelay.Running = False
        gRingSuppressed = False
        gRingSupressionInProgress = False
    End Sub

    ''' <summary>The handset just went off hook: rings in the next seconds are not a new call.</summary>
    Private Sub RingDebounce()
        gConnectionEstablished = Now
        gRingTimer.Enabled = False
        gIsConnected_RingCount = 0
    End Sub

    ''' <summary>Stops the local ringer a script started (START_RING).</summary>
    Private Sub StopRinger()
        ManualRingInitiator.Stop()
        bRingStarted = False
        HavePlayedRingEvent = False
        Try
            If gdriver IsNot Nothing Then gdriver.RingOff()
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Ending a call"
    ''' <summary>
    ''' Ends the call: a message being recorded is kept (if long enough), then the line is reset
    ''' and (unless shutting down) waits for the next call. bHungUp: the far end hung up (the line
    ''' is then LINE_NOT_CONNECTED until the next call).
    ''' </summary>
    Private Sub DisconnectLine(ByVal bHungUp As Boolean, ByVal bShutdown As Boolean)
        If bHungUp Then WriteMon("Phone Line " & gLineNumber.ToString, "Caller hung up", "", 0, "", 0, True)
        If gWavFilename <> "" Then EndRecord(False, False)
        ForceDisconnect(bShutdown)
        ' the far end went away: the line waits for the next call
        If bHungUp AndAlso Not bShutdown Then gLineStatus = line_status_values.LINE_NOT_CONNECTED
    End Sub

    ''' <summary>
    ''' A person took over the call (the handset was picked up): the script and a recording in
    ''' progress are dropped; with bHangUp the call is ended too.
    ''' </summary>
    Private Sub StopCall(ByVal bHangUp As Boolean, ByVal bLog As Boolean)
        If bLog Then WriteMon("Phone Line " & gLineNumber.ToString, "Stopping the call handling", "", 0, "", 0, True)
        If gWavFilename <> "" Then EndRecord(True, False)
        ResetScript(False, False)
        ClearTimers()
        If bHangUp Then ForceDisconnect(False)
    End Sub

    ''' <summary>Clears the state one call leaves on the line (ForceDisconnect, through ResetScript).</summary>
    Private Sub ResetCallState()
        gAnswering = False
        gInInitialPickup = False
        gIsConnected_RingCount = 0
        gLineDropDetected = 0
        gAAInProgress = 0
        gAAcontact = Nothing
        gRingTimer.Enabled = False
        RingSuppressionDelay.Running = False
        gRingSupressionInProgress = False
        gDialiedDTMFCondition = False
        WaitingForCommandKey = False
        gForceDisconnect = False
        gForceHangup = False
        mHangUpAfterMaxLength = False
        If HavePlayedRingEvent Then StopRinger()
    End Sub
#End Region

#Region "Messages"
    ''' <summary>The mailbox marked as default (attribute 8), else the first mailbox, else Nothing.</summary>
    Private Function DefaultMailBox() As clsMailbox
        For Each mb As clsMailbox In PhoneApp.MailBoxes
            If (mb.attributes And 8) <> 0 Then Return mb
        Next
        If PhoneApp.MailBoxes.Count > 0 Then Return CType(PhoneApp.MailBoxes(1), clsMailbox)
        Return Nothing
    End Function

    ''' <summary>Starts recording the caller's message for the mailbox (a running recording is ended first).</summary>
    Private Sub RecordMessage(ByVal mb As clsMailbox)
        If mb Is Nothing Then Exit Sub
        If gWavFilename <> "" Then EndRecord(False, False)
        bDoNotReset = False
        mRecordStarted = Now
        WriteMon("Phone Line " & gLineNumber.ToString, "Recording a message for mailbox " & mb.username, "", 0, "", 0, True)
        SetupRecord(mb)
    End Sub

    ''' <summary>
    ''' Ends the recording in progress. A message recording becomes a message of its mailbox (saved
    ''' with the mailboxes, then EV_ON_ANY_MESSAGE_LEFT), unless bDiscard is set or it is shorter than
    ''' the minimum message length (not checked with bIgnoreLengthCheck); then its file is deleted.
    ''' A recording to a named file (RECORD:file) only ends.
    ''' </summary>
    Private Sub EndRecord(ByVal bDiscard As Boolean, ByVal bIgnoreLengthCheck As Boolean)
        Dim fname As String = gWavFilename
        If fname Is Nothing OrElse fname = "" Then Exit Sub
        gWavFilename = ""
        Try
            If gdriver IsNot Nothing Then gdriver.StopRecordToFile()
        Catch ex As Exception
            WriteMon("Error", "Stopping the recording on phone line " & gLineName & ": " & ex.Message, "", 0, "", 0, True)
        End Try

        Dim secs As Integer = WaveSeconds(fname)
        If secs < 0 Then secs = CInt(Math.Max(0, (Now - mRecordStarted).TotalSeconds))
        MessageLength = secs
        caller_id_length = secs

        If bDoNotReset Then
            bDoNotReset = False
            Exit Sub
        End If

        Dim msg As clsMessageFile = gCurMessage
        Dim mb As clsMailbox = gMbox
        gCurMessage = Nothing
        If msg Is Nothing OrElse mb Is Nothing Then Exit Sub

        If bDiscard OrElse (Not bIgnoreLengthCheck AndAlso secs < gApp.gMinRecordTime) Then
            WriteMon("Phone Line " & gLineNumber.ToString, "Message of " & secs.ToString & " seconds discarded (" & fname & ")", "", 0, "", 0, True)
            Try
                If File.Exists(PhoneUtil.OsPath(fname)) Then File.Delete(PhoneUtil.OsPath(fname))
            Catch ex As Exception
            End Try
            Exit Sub
        End If

        msg.length = secs
        If mb.messages Is Nothing Then mb.messages = New Collection
        mb.messages.Add(msg)
        gApp.SaveMailboxes()
        gLastLoggedMsg = msg
        gAnyMessageHasBeenLeft = True
        WriteMon("Phone Line " & gLineNumber.ToString, "Message of " & secs.ToString & " seconds left in mailbox " & mb.username & " from " & msg.CIDName & " " & msg.CIDNumber, "", 0, "", 0, True)
        ConvertMessage(fname)
        gApp.PhoneEvent(gLineNumber, event_values.EV_ON_ANY_MESSAGE_LEFT, "")
    End Sub

    ''' <summary>The play time of a PCM WAV file in whole seconds, or -1 when it cannot be read.</summary>
    Private Shared Function WaveSeconds(ByVal fname As String) As Integer
        Try
            Using fs As New FileStream(PhoneUtil.OsPath(fname), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim br As New BinaryReader(fs)
                If New String(br.ReadChars(4)) <> "RIFF" Then Return -1
                br.ReadInt32()
                If New String(br.ReadChars(4)) <> "WAVE" Then Return -1
                Dim byteRate As Integer = 0
                Do While fs.Position + 8 <= fs.Length
                    Dim id As String = New String(br.ReadChars(4))
                    Dim size As Integer = br.ReadInt32()
                    If id = "fmt " Then
                        Dim fmt As Byte() = br.ReadBytes(size)
                        byteRate = BitConverter.ToInt32(fmt, 8)
                    ElseIf id = "data" Then
                        If byteRate <= 0 Then Return -1
                        Return CInt(Math.Min(CLng(size), fs.Length - fs.Position) \ byteRate)
                    Else
                        fs.Seek(size + (size And 1), SeekOrigin.Current)
                    End If
                Loop
            End Using
        Catch ex As Exception
        End Try
        Return -1
    End Function

    Private Sub SetplayWaiting100percent(ByVal percent As Integer)
        gCallControlState.PlayPercent = percent
    End Sub
#End Region

#Region "Text"
    Private Shared Function ProperCase(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return StrConv(s.Trim, VbStrConv.ProperCase)
    End Function

    ''' <summary>
    ''' A contact's name for a list line, ending in " - " so a label can follow: "First Last",
    ''' "Last, First" with LastFirst, the company in brackets after a name or alone; "" when all
    ''' three are empty.
    ''' </summary>
    Private Shared Function FormatContactName(ByVal First As String, ByVal Last As String, ByVal Company As String, ByVal LastFirst As Boolean) As String
        First = If(First, "").Trim
        Last = If(Last, "").Trim
        Company = If(Company, "").Trim
        Dim name As String
        If LastFirst AndAlso Last <> "" AndAlso First <> "" Then
            name = Last & ", " & First
        Else
            name = (First & " " & Last).Trim
        End If
        If Company <> "" Then name = If(name = "", Company, name & " (" & Company & ")")
        If name = "" Then Return ""
        Return name & " - "
    End Function

    ''' <summary>The devices by "K" &amp; reference (the voice-command device lookups of the script).</summary>
    Private ReadOnly Property colDevices As SortedList
        Get
            Return DeviceListSL
        End Get
    End Property
#End Region

End Class
