' Wraps SAPI text-to-speech and in-process speech recognition for one host and instance, and runs
' a small listen-mode state machine on top of them. Speech output goes through the SpVoice in gSP,
' with voice, output device, rate and volume chosen by token description. Recognition uses a
' context whose grammar XML is produced by gSpeakHost, written to disk, and loaded once into
' Grammar. SetListenMode is the hub: it loads the grammar if needed, stops recognition, and
' restarts it through StartListening, which switches rule ids per mode. Recognition events forward
' results to gSpeakHost and move between attention and command modes, while two timers resume
' listening after speech and end command mode after a timeout. InitTTS and InitVR must run before
' Init, because Init reaches SetOutput, which uses gSP, and SetListenMode, which uses Grammar.
Imports SpeechLib
Imports HomeSeerAPI
Imports System.IO
Imports System.Text

Public Class sapi


    Dim WithEvents gSP As SpeechLib.SpVoice

    ''' <summary>
    ''' Created in InitVR with event interests limited to Recognition and FalseRecognition, which
    ''' are the two handlers below.
    ''' </summary>
    Dim WithEvents RecoContext As SpInProcRecoContext

    ''' <summary>
    ''' Built in InitVR and afterwards reached only through RecoContext.Recognizer.
    ''' </summary>
    Private Recognizer_t As ISpeechRecognizer
    Dim Token As ISpeechObjectToken
    Dim Grammar As ISpeechRecoGrammar
    ''' <summary>
    ''' SetSpeaker's loop variable, so after a search it holds the last profile token examined.
    ''' </summary>
    Dim tokenObject As SpObjectToken
    Dim theRecognizers As SpeechLib.ISpeechObjectTokens
    Dim gRules As ISpeechGrammarRules
    Dim gRule As ISpeechGrammarRule
    Dim State As ISpeechGrammarRuleState


    ''' <summary>
    ''' Records the mode that was active just before a switch to MODE_NOT_LISTENING.
    ''' </summary>
    Public LastListenMode As listen_modes = listen_modes.MODE_COMMANDS

    ''' <summary>
    ''' StartListening turns each mode into rule states: ATTENTION enables only the attention rule,
    ''' COMMANDS enables every rule except yes, no and attention, and CONFIRM enables only yes and
    ''' no.
    ''' </summary>
    Public Enum listen_modes
        MODE_NOT_LISTENING = 0
        MODE_ATTENTION = 1
        MODE_COMMANDS = 2
        MODE_CONFIRM = 3
    End Enum

    ''' <summary>
    ''' The desired mode, set by SetListenMode. It can differ from whether the recognizer is
    ''' actually running, which ActuallyListening tracks.
    ''' </summary>
    Public ListenMode As listen_modes

    ''' <summary>
    ''' True only after StartListening has made the recognizer active. It makes StartListening and
    ''' StopListening do nothing when recognition is already in the requested state.
    ''' </summary>
    Private ActuallyListening As Boolean
    ''' <summary>
    ''' Polls every 200 ms once Init has run, to resume recognition after speech has finished.
    ''' </summary>
    Private WithEvents TmrListen As New Timers.Timer
    ''' <summary>
    ''' One-shot timeout for command mode, restarted each time MODE_COMMANDS is entered.
    ''' </summary>
    Private WithEvents TmrCommands As New Timers.Timer
    Public TTSInitialized As Boolean
    Public VRInitialized As Boolean
    ''' <summary>
    ''' Set after CmdLoadFromFile succeeds. RebuildVR clears it so that the next SetListenMode
    ''' reloads the grammar file.
    ''' </summary>
    Public GrammarLoaded As Boolean = False


    ''' <summary>
    ''' Decimal language id. InitVR overwrites it with the recognizer's first supported language,
    ''' and CreateGrammarFile writes it in hex into the grammar.
    ''' </summary>
    Public VRLanguageID As String = "1033"

    ''' <summary>
    ''' Finds a recognizer profile whose description exactly matches speaker_name (case-sensitive)
    ''' and makes it current. Recognition is paused during the switch and resumed only if it was
    ''' actively running. If enumeration throws, the error is logged and the sub returns without
    ''' resuming.
    ''' </summary>
    Public Sub SetSpeaker(ByVal speaker_name As String)
        Dim i As Integer

        Dim s As String = ""
        Dim speaker_found As Boolean = False

        Dim bWasListening As Boolean = False

        If ActuallyListening Then
            StopListening()
            bWasListening = True
        End If

        Try

            ' Empty required and optional attribute strings return every profile.
            Dim specs As ISpeechObjectTokens = RecoContext.Recognizer.GetProfiles("", "")

            ' the specs collection is zero-based, so the lower bound is 0
            For i = 0 To (specs.Count - 1)

                tokenObject = specs.Item(i)
                s = tokenObject.GetDescription
                If s = speaker_name Then
                    RecoContext.Recognizer.Profile = tokenObject
                    speaker_found = True
                    Exit For
                End If

            Next i
        Catch ex As Exception
            gMainForm.WriteLog("Error setting a new speaker: " & ex.Message)
            Exit Sub
        End Try

        If Not speaker_found Then
            gMainForm.WriteLog("Warning, Voice recognition speaker " & speaker_name & " was not found on this system. Create the speaker in the Speech control panel.")
        Else
            gMainForm.WriteLog("Voice recognition speaker profile has been change to " & speaker_name)
        End If

        ' StartListening(False) still does nothing if ListenMode is MODE_NOT_LISTENING.
        If bWasListening Then
            StartListening(False)
        End If

    End Sub

    ''' <summary>
    ''' Returns the current output token's description, or an empty string if gSP is not set or the
    ''' call fails.
    ''' </summary>
    Public Function GetCurrentAudioDevice() As String
        Dim tok As SpObjectToken
        Dim s As String = ""
        Try
            tok = gSP.AudioOutput
            s = tok.GetDescription

        Catch ex As Exception

        End Try

        Return s
    End Function

    ''' <summary>
    ''' Returns the token objects themselves, not names; callers read GetDescription. A failure
    ''' yields an empty collection. The loop reuses the class-level Token field, which is left on
    ''' the last device.
    ''' </summary>
    Public Function GetDeviceList() As Collection
        Dim col As New Collection
        Try
            If gSP.GetAudioOutputs("", "").Count > 0 Then
                For Each Token In gSP.GetAudioOutputs("", "")
                    col.Add(Token)
                Next Token
            End If

        Catch ex As Exception
        End Try


        Return col
    End Function

    ''' <summary>
    ''' Same pattern as GetDeviceList but over the installed voices.
    ''' </summary>
    Public Function GetVoiceList() As Collection
        Dim col As New Collection
        Try
            If gSP.GetVoices("", "").Count > 0 Then
                For Each Token In gSP.GetVoices("", "")
                    col.Add(Token)
                Next Token
            End If

        Catch ex As Exception
        End Try


        Return col

    End Function

    ''' <summary>
    ''' Case-insensitive, trimmed match on description, so " Speakers " selects a device described
    ''' as "speakers". If nothing matches or a call fails, the current output stays unchanged.
    ''' </summary>
    Public Sub SetOutput(ByVal sOutput As String)
        On Error Resume Next
        Dim Token As ISpeechObjectToken
        If gSP.GetAudioOutputs("", "").Count > 0 Then
            For Each Token In gSP.GetAudioOutputs("", "")
                If Token.GetDescription().Trim().ToLower() = sOutput.Trim().ToLower Then
                    gSP.AudioOutput = Token
                    Exit For
                End If
            Next Token
        End If
    End Sub

    ''' <summary>
    ''' Same matching as SetOutput, applied to voices. After the search, 500 ms of XML silence is
    ''' queued asynchronously whether or not a voice matched.
    ''' </summary>
    Public Sub SetVoice(ByVal sVoice As String)
        On Error Resume Next
        Dim Token As ISpeechObjectToken
        If gSP.GetVoices("", "").Count > 0 Then
            For Each Token In gSP.GetVoices("", "")
                If Token.GetDescription().Trim().ToLower() = sVoice.Trim().ToLower Then
                    gSP.Voice = Token
                    GC.Collect()
                    Exit For
                End If
            Next Token
        End If
        'speak something that won't be heard to become "de-persistent" on old versions of windows
        gSP.Speak("<Silence msec=""500""/>", SpeechVoiceSpeakFlags.SVSFIsXML Or SpeechVoiceSpeakFlags.SVSFlagsAsync)

    End Sub


    Public Function GetVoiceName() As String
        On Error Resume Next
        If gSP Is Nothing Then
            Return ""
        End If
        Dim tokenDefaultVoice As ISpeechObjectToken = gSP.Voice

        'this token has info that we need
        Dim sVoice As String = tokenDefaultVoice.GetDescription

        Return sVoice
    End Function

    ''' <summary>
    ''' The value goes straight to SpVoice.Rate, and any error from the assignment is swallowed,
    ''' leaving the previous rate in place.
    ''' </summary>
    Public Sub SetSpeed(ByVal Speed As Integer)
        Try

            gSP.Rate = Speed

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' If reading the rate throws, the function falls through and returns the Integer default of 0.
    ''' </summary>
    Public Function GetSpeed() As Integer
        Try
            Return (gSP.Rate)
        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Only 0 through 100 inclusive are applied, so -1 or 101 leaves the volume unchanged.
    ''' </summary>
    Public Sub SetVolume(ByVal Vol As Integer)
        On Error Resume Next
        If Vol >= 0 And Vol < 101 Then
            gSP.Volume = Vol
        End If

    End Sub

    ''' <summary>
    ''' Has no guard, so InitTTS must have succeeded before this is called.
    ''' </summary>
    Public Function GetVolume() As Short
        Return gSP.Volume
    End Function

    ''' <summary>
    ''' Writes the grammar XML only when the file is absent, so an existing file is reused as is,
    ''' and deleting it forces regeneration on the next SetListenMode. The text comes from
    ''' gSpeakHost.CreateGrammar using the current attention, yes, no and ignore phrases.
    ''' </summary>
    Private Sub CreateGrammarFile()
        Dim Grammar_text As String = ""
        ' With gWorkingDir "C:\HS", host "PC1" and instance "A", this gives
        ' "C:\HS\Grammar\Grammar_PC1#A_Final.xml". SetListenMode builds the same path to load it,
        ' so the two must stay identical.
        Dim Grammar_Location As String = gWorkingDir & "\Grammar\Grammar_" & gLocalHostName.Trim & "#" & gInstanceName.Trim & "_Final.xml"

        'VB.net XML is too darn ugly, so instead we let the Homeseer DLL create the grammar file for us
        If Not File.Exists(Grammar_Location) Then
            Try
                Grammar_text = gSpeakHost.CreateGrammar(gLocalHostName, gInstanceName, gAttentionPhrase, gYesPhrase, gNoPhrase, gIgnorePhrase)
                ' Normalizes Nothing to an empty string so the Trim below cannot throw.
                If Grammar_text Is Nothing Then Grammar_text = ""
                If Grammar_text.Trim() = "" Then
                    gMainForm.WriteLog("Error creating grammar file! (CreateGrammar empty)")
                    Exit Sub
                End If
                ' Rewrites the default LANGID attribute using the hex form of the decimal id; for
                ' example, "2057" becomes Hex(2057) = "809". For "1033" the hex is "409", so the
                ' text is unchanged.
                If VRLanguageID <> "10332" Then
                    'ensure that the proper talk language is set for the language which is being used.
                    Grammar_text = Grammar_text.Replace("LANGID=""409""", "LANGID=""" & Hex(Val(VRLanguageID)) & """")
                End If
                ' A failure to create the directory is ignored here; WriteAllText then throws and
                ' the outer Catch logs it.
                If Not System.IO.Directory.Exists(gWorkingDir & "\Grammar") Then
                    Try
                        System.IO.Directory.CreateDirectory(gWorkingDir & "\Grammar")
                    Catch ex As Exception

                    End Try
                End If
                ' Overwrites rather than appends, and uses the system default ANSI encoding.
                My.Computer.FileSystem.WriteAllText(Grammar_Location, Grammar_text, False, System.Text.Encoding.Default)
            Catch ex As Exception
                gMainForm.WriteLog("Error creating grammar file! : " & ex.Message)
            End Try


        End If
    End Sub


    ''' <summary>
    ''' Does nothing when voice recognition is disabled. Otherwise it ensures the grammar file
    ''' exists, records the new mode, stops any active recognition, loads the grammar once, and
    ''' restarts recognition for the new mode. Nothing assigns the Integer result, so callers get 0.
    ''' </summary>
    Public Function SetListenMode(ByVal mode As listen_modes) As Integer

        If Not gVREnabled Then Exit Function

        ' The previous mode is saved only when an active mode is left for NOT_LISTENING.
        If (mode = listen_modes.MODE_NOT_LISTENING) And (ListenMode <> listen_modes.MODE_NOT_LISTENING) Then LastListenMode = ListenMode

        CreateGrammarFile()
        Dim Grammar_Location As String = gWorkingDir & "\Grammar\Grammar_" & gLocalHostName.Trim & "#" & gInstanceName.Trim & "_Final.xml"

        ' Must be set before StartListening runs, because StartListening chooses rule states from
        ' ListenMode.
        ListenMode = mode
        Select Case mode
            Case listen_modes.MODE_NOT_LISTENING : If gIsListening Then
                StopListening()
                gIsListening = False
            End If
            Case listen_modes.MODE_ATTENTION

                ' Stopping first clears ActuallyListening; without it, StartListening would skip
                ' the rule switch for the new mode.
                If gIsListening Then StopListening()

                ' gFatalProblem latches after a failed load, so later calls neither retry the load
                ' nor start recognition, and StartListening shows an error status instead.
                If (gFatalProblem = False) And GrammarLoaded = False Then
                    Try
                        Grammar.CmdLoadFromFile(Grammar_Location, SpeechLoadOption.SLODynamic)
                        GrammarLoaded = True
                    Catch ex As Exception
                        gFatalProblem = True
                        gMainForm.WriteLog("Error loading grammar file " & Grammar_Location & " : " & ex.Message)
                    End Try
                End If

                If GrammarLoaded = True Then
                    Try
                        StartListening(False)
                    Catch ex As Exception
                        gMainForm.WriteLog("Exception enabling recognition (" & mode.ToString & "): " & ex.Message)
                    End Try

                End If

                ' The speak host is notified for this host and instance only when attention mode
                ' is entered.
                gSpeakHost.Reset_mDoIt(gLocalHostName, gInstanceName)

                ' gIsListening is set even when the grammar failed to load, so TmrListen keeps
                ' trying StartListening, which then only reports the error.
                gIsListening = True

            ' Same steps as attention mode, but without the host reset and without a timeout.
            Case listen_modes.MODE_CONFIRM

                If gIsListening Then StopListening()

                If (gFatalProblem = False) And GrammarLoaded = False Then
                    Try
                        Grammar.CmdLoadFromFile(Grammar_Location, SpeechLoadOption.SLODynamic)
                        GrammarLoaded = True

                    Catch ex As Exception
                        gFatalProblem = True
                        gMainForm.WriteLog("Error loading grammar file " & Grammar_Location & " : " & ex.Message)
                    End Try
                End If

                If GrammarLoaded = True Then
                    Try
                        StartListening(False)
                    Catch ex As Exception
                        gMainForm.WriteLog("Exception enabling recognition (" & mode.ToString & "): " & ex.Message)
                    End Try

                End If


                gIsListening = True

            Case listen_modes.MODE_COMMANDS

                If gIsListening Then StopListening()

                If (gFatalProblem = False) And GrammarLoaded = False Then
                    Try
                        Grammar.CmdLoadFromFile(Grammar_Location, SpeechLoadOption.SLODynamic)
                        GrammarLoaded = True
                    Catch ex As Exception
                        gFatalProblem = True
                        gMainForm.WriteLog("Error loading grammar file " & Grammar_Location & " : " & ex.Message)
                    End Try
                End If

                If GrammarLoaded = True Then
                    Try
                        StartListening(False)
                    Catch ex As Exception
                        gMainForm.WriteLog("Exception enabling recognition (" & mode.ToString & "): " & ex.Message)
                    End Try

                End If

                ' Disabling before setting the interval restarts the countdown; for example,
                ' gCommandTimeout = 5 gives 5000 ms. SynchronizingObject raises Elapsed on the
                ' form's thread.
                gIsListening = True
                TmrCommands.Enabled = False
                TmrCommands.Interval = gCommandTimeout * 1000
                TmrCommands.SynchronizingObject = gMainForm
                TmrCommands.Enabled = True
        End Select

        ' Refreshes the form's listen menu after every mode change, including when recognition
        ' failed to start.
        gMainForm.SyncListenMenu()

    End Function

    ''' <summary>
    ''' On failure a message box is shown, gSP stays Nothing and TTSInitialized stays False.
    ''' </summary>
    Public Sub InitTTS()
        'initializes the speech object
        Try
            gSP = New SpVoice
            TTSInitialized = True
        Catch ex As Exception
            MsgBox("Error initializing text-to-speech, probably not installed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the in-process recognizer on the system's default audio input, creates the
    ''' recognition context, takes the recognizer's first supported language, and creates grammar id
    ''' 1. Any failure is logged, and VRInitialized stays False.
    ''' </summary>
    Public Sub InitVR()
        If Not gVREnabled Then
            Exit Sub
        End If

        Try


            Recognizer_t = New SpInprocRecognizer

            Dim Category As SpObjectTokenCategory
            Category = New SpObjectTokenCategory
            ' The category's Default is the id of the default audio input token, which is then
            ' applied to the recognizer.
            Category.SetId("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\AudioInput")

            Dim Obj As SpObjectToken
            Obj = New SpObjectToken
            Obj.SetId(Category.Default)

            Recognizer_t.AudioInput() = Obj


            ' Create a new recognition context.
            RecoContext = Recognizer_t.CreateRecoContext

            ' Subscribe to and handle recognition events.
            RecoContext.EventInterests = SpeechLib.SpeechRecoEvents.SREFalseRecognition Or SpeechLib.SpeechRecoEvents.SRERecognition

            Dim State As ISpeechRecognizerStatus = RecoContext.Recognizer.Status
            ' Overrides the "1033" default, and CreateGrammarFile later writes this value into the
            ' grammar.
            VRLanguageID = State.SupportedLanguages(0)
            Grammar = RecoContext.CreateGrammar(1)
            VRInitialized = True
        Catch ex As Exception
            gMainForm.WriteLog("Error initializing voice recognition, maybe not installed?: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets each later step run even if an earlier one fails. The phrases are
    ''' always pushed to the host, because gPhrasesChanged is forced True just before the check.
    ''' </summary>
    Public Sub Init()
        'Init SAPI

        On Error Resume Next


        gPhrasesChanged = True
        If gIsListening Then
            ' Setting ListenMode before RebuildVR makes RebuildVR's SetListenMode(ListenMode)
            ' enter attention mode.
            ListenMode = listen_modes.MODE_ATTENTION

        End If

        If gPhrasesChanged = True Then
            GetPhrases()
        End If

        ' RebuildVR reloads the grammar through SetListenMode. The call below therefore finds
        ' GrammarLoaded already True and only switches mode.
        RebuildVR()

        If gIsListening Then
            SetListenMode(sapi.listen_modes.MODE_ATTENTION)
        Else
            SetListenMode(sapi.listen_modes.MODE_NOT_LISTENING)
        End If

        TmrListen.AutoReset = True
        TmrListen.SynchronizingObject = gMainForm
        TmrListen.Interval = 200
        TmrListen.Enabled = True


    End Sub
    ''' <summary>
    ''' The flag is cleared before the call, so a failing SetAttentionPhrases is not retried until
    ''' something sets gPhrasesChanged again.
    ''' </summary>
    Public Sub GetPhrases()

        Try
            gPhrasesChanged = False
            gSpeakHost.SetAttentionPhrases(gAttentionPhrase, gAttentionAckPhrase, gIgnorePhrase, gIgnoreAckPhrase, gLocalHostName, gInstanceName)
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Returns the host's attention menu text, or an empty string when the host is missing or the
    ''' call fails.
    ''' </summary>
    Private Function BuildAttentionMenu() As String
        Dim sReturn As String = ""

        'Check for a null object: if the plugin has a fatal error preloading due to the
        'grammar file having problems then the speak host will be nothing.
        If gSpeakHost Is Nothing Then
            Return ""
        End If

        Dim ErrorReturn As String = ""
        Try
            ErrorReturn = gSpeakHost.GetAttentionMenu(gLocalHostName, gInstanceName)
            Return (ErrorReturn)
        Catch ex As Exception
            gMainForm.WriteLog("Error in build attention menu: " & ex.Message)
        End Try


        Return ""

    End Function

    ''' <summary>
    ''' Reapplies the configured output device, clears GrammarLoaded so the grammar is reloaded from
    ''' disk, and re-enters the current mode. The file itself is regenerated only if it no longer
    ''' exists.
    ''' </summary>
    Public Sub RebuildVR()
        On Error Resume Next
        SetOutput(gTTSDevice)


        GrammarLoaded = False

        SetListenMode(ListenMode)

    End Sub

    ''' <summary>
    ''' Rule id 0 addresses all top-level rules. The rules are deactivated first, then the
    ''' recognizer is made inactive with purge, which discards queued audio. The status text is
    ''' updated even when nothing was active.
    ''' </summary>
    Public Sub StopListening()
        If Not gVREnabled Then Exit Sub

        If (ActuallyListening = True) Then
            Try
                Grammar.CmdSetRuleIdState(0, SpeechRuleState.SGDSInactive)
                RecoContext.Recognizer.State = SpeechRecognizerState.SRSInactiveWithPurge

            Catch ex As Exception
                gMainForm.WriteLog("Error in stop listen: " & ex.Message)
            End Try
            ' Cleared even if the calls above failed, so the next StartListening tries again.
            ActuallyListening = False
        End If
        gMainForm.UpdateStatusVR("Not Listening")
    End Sub

    ''' <summary>
    ''' force overrides MODE_NOT_LISTENING, and the call does nothing if recognition is already
    ''' active. When the grammar is not loaded, this delegates to SetListenMode(MODE_ATTENTION),
    ''' which loads the grammar and calls back here. That recursion ends because GrammarLoaded
    ''' becomes True or gFatalProblem is set, and it replaces any other mode with attention.
    ''' </summary>
    Public Sub StartListening(ByVal force As Boolean)
        If Not gVREnabled Then Exit Sub

        If (ListenMode <> listen_modes.MODE_NOT_LISTENING) Or force = True Then

            'Start Listening
            If ActuallyListening = False Then
                Try

                    'turn on phrases
                    If gFatalProblem Then

                    ElseIf GrammarLoaded = False Then
                        SetListenMode(sapi.listen_modes.MODE_ATTENTION)
                    Else
                        Select Case ListenMode
                            ' Order matters: rule id 0 sets every rule first, and the named ids
                            ' then override it. In COMMANDS this leaves VC_EXIT active along with
                            ' the command rules, while yes, no and attention are turned off.
                            Case listen_modes.MODE_ATTENTION : Grammar.CmdSetRuleIdState(0, SpeechRuleState.SGDSInactive)
                                Grammar.CmdSetRuleIdState(VC_ATTENTION, SpeechRuleState.SGDSActive)
                            Case listen_modes.MODE_COMMANDS : Grammar.CmdSetRuleIdState(0, SpeechRuleState.SGDSActive)
                                Grammar.CmdSetRuleIdState(VC_YES, SpeechRuleState.SGDSInactive)
                                Grammar.CmdSetRuleIdState(VC_NO, SpeechRuleState.SGDSInactive)
                                Grammar.CmdSetRuleIdState(VC_ATTENTION, SpeechRuleState.SGDSInactive)

                            Case listen_modes.MODE_CONFIRM : Grammar.CmdSetRuleIdState(0, SpeechRuleState.SGDSInactive)
                                Grammar.CmdSetRuleIdState(VC_YES, SpeechRuleState.SGDSActive)
                                Grammar.CmdSetRuleIdState(VC_NO, SpeechRuleState.SGDSActive)

                        End Select

                        ' The recognizer is activated only after the rule states are set, and
                        ' ActuallyListening becomes True only here.
                        RecoContext.Recognizer.State = SpeechRecognizerState.SRSActive
                        ActuallyListening = True
                    End If


                Catch ex As Exception
                    gMainForm.WriteLog("Error in StartListening: " & ex.Message)
                End Try
            End If

            ' The status is chosen from ListenMode even if activation failed and was only logged.
            If gFatalProblem Then
                gMainForm.UpdateStatusVR("Error loading the grammar or in starting listening mode.")
            ElseIf ListenMode = listen_modes.MODE_ATTENTION Then
                gMainForm.UpdateStatusVR("Listening for Attention (" & gAttentionPhrase & ")")
            ElseIf ListenMode = listen_modes.MODE_CONFIRM Then
                gMainForm.UpdateStatusVR("Listening for Confirmation (" & gYesPhrase & " or " & gNoPhrase & ")")
            Else
                gMainForm.UpdateStatusVR("Listening for Commands")
            End If

        End If

        gMainForm.SyncListenMenu()


    End Sub

    ''' <summary>
    ''' Text containing ":\" is treated as a file path, such as "C:\sounds\bell.wav", and played by
    ''' gWavePlayer; anything else is spoken asynchronously as SAPI XML. Recognition is stopped
    ''' after output starts, and IsSpeaking or TmrListen restarts it later.
    ''' </summary>
    Public Sub Speak(ByVal txt As String, ByVal wait As Boolean)

        'will speak text use sapi, or play a wave file using the wave player class.
        Dim PlayingWave As Boolean

        Try
            If InStr(txt, ":\") <> 0 Then
                ' wav file can be spoken as well
                Try
                    gWavePlayer.FilenameSet(txt)

                    gWavePlayer.Play()

                    PlayingWave = True

                Catch ex As Exception
                    gMainForm.WriteLog("Error speaking WAVE file: " & ex.Message)
                    Exit Sub
                End Try

            Else
                gSP.Speak(txt, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync Or SpeechLib.SpeechVoiceSpeakFlags.SVSFIsXML)
            End If
        Catch ex As Exception
            gMainForm.WriteLog("Error in Speak: " & ex.Message)
            Exit Sub
        End Try

        If gIsListening Then StopListening()

        ' A wave file is always waited for, whatever the wait flag says. Polling every 100 ms with
        ' DoEvents keeps the form responsive during the wait.
        If PlayingWave = True Then
            Do
                System.Threading.Thread.Sleep(100)
                System.Windows.Forms.Application.DoEvents()
            Loop While gWavePlayer.IsPlaying

        Else

            ' Each IsSpeaking poll restarts listening once speech ends, provided gIsListening is
            ' set.
            If wait Then
                Do
                    System.Threading.Thread.Sleep(100)
                    System.Windows.Forms.Application.DoEvents()
                Loop While Me.IsSpeaking
            End If
        End If

    End Sub

    ''' <summary>
    ''' Purge-before-speak drops current and queued speech and replaces it with 500 ms of silence.
    ''' </summary>
    Public Sub StopSpeaking()
        gSP.Speak("<Silence msec=""500""/>", SpeechLib.SpeechVoiceSpeakFlags.SVSFPurgeBeforeSpeak Or SpeechLib.SpeechVoiceSpeakFlags.SVSFIsXML Or SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
    End Sub


    ''' <summary>
    ''' WaitUntilDone(10) blocks for at most 10 ms and returns True once the voice queue is empty.
    ''' As a side effect, a finished queue restarts listening. If the call throws, the voice is
    ''' reported as not speaking.
    ''' </summary>
    Public Function IsSpeaking() As Boolean
        Try

            If gSP.WaitUntilDone(10) = True Then
                IsSpeaking = False
                If gIsListening Then StartListening(False)
            Else
                IsSpeaking = True
            End If


        Catch ex As Exception
            IsSpeaking = False
        End Try

    End Function

    Public Sub Pause()
        Try
            gSP.Pause()
        Catch ex As Exception

        End Try

    End Sub

    Public Sub UnPause()
        Try
            gSP.Resume()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds the result text, replacing the spoken words of NUMBER and TYPE_STRING properties with
    ''' their values. It then maps the yes and no rule ids to fixed words, reports to the host, and
    ''' either changes mode or passes the result on for handling.
    ''' </summary>
    Private Sub RecoContext_Recognition(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, _
    ByVal RecognitionType As SpeechLib.SpeechRecognitionType, ByVal Result As ISpeechRecoResult) _
    Handles RecoContext.Recognition
        Dim NumProps As Integer
        Dim WordArray() As String

        Dim WordPos As Integer

        Dim e, k As Integer

        Dim nResultID As Integer
        Dim sResultText As String = ""

        Dim sLastVRGuess As String = ""

        On Error Resume Next
        ' The raw recognized text is kept in sLastVRGuess for SetLastVR, separate from the
        ' rewritten text.
        sResultText = Result.PhraseInfo.GetText()
        sLastVRGuess = sResultText
        ' Return a string for the word, some is a number.
        If Result.PhraseInfo.Properties Is Nothing Then
            ' A result without properties returns here, so nothing is reported to the host.
            Exit Sub
        Else
            NumProps = Result.PhraseInfo.Properties.Count
        End If

        ' See if we picked up any "someone said numbers" items in the grammar
        WordArray = Split(sResultText, " ")
        ' FirstElement indexes into the space-split words. For "set level to zero point five",
        ' with a NUMBER property at FirstElement 3, NumberOfElements 3 and Value "0.5", the array
        ' becomes set, level, to, 0.5, "", "", and the rebuilt text is "set level to 0.5".
        If NumProps > 0 Then

            For e = 0 To NumProps - 1

                If Result.PhraseInfo.Properties.Item(e).Name = "NUMBER" Then
                    ' Insert the word they said into the array
                    WordPos = Result.PhraseInfo.Properties.Item(e).FirstElement
                    WordArray(WordPos) = Result.PhraseInfo.Properties.Item(e).Value

                    ' If more than one word then blank out '"zero" "point" "five" values (words in WordArray)
                    If Result.PhraseInfo.Properties.Item(e).NumberOfElements > 1 Then
                        For k = 1 To Result.PhraseInfo.Properties.Item(e).NumberOfElements - 1
                            WordArray(WordPos + k) = ""
                        Next
                    End If
                End If

                ' If we enabled wild card words in our grammar I should check for words for the $WildCard$
                ' type = TYPE_STRING  Name = WILDCARD
                If Result.PhraseInfo.Properties.Item(e).Name = "TYPE_STRING" Then
                    ' Insert the word they said into the array
                    WordPos = Result.PhraseInfo.Properties.Item(e).FirstElement
                    ' Wildcard text replaces its spoken words in the same way as NUMBER.
                    WordArray(WordPos) = Result.PhraseInfo.Properties.Item(e).Value

                    ' If more than one word then blank out '"zero" "point" "five" values (words in WordArray)
                    If Result.PhraseInfo.Properties.Item(e).NumberOfElements > 1 Then
                        For k = 1 To Result.PhraseInfo.Properties.Item(e).NumberOfElements - 1
                            WordArray(WordPos + k) = ""
                        Next
                    End If
                End If

            Next
            ' Rebuilds the sentence from the non-empty words only, dropping the blanks left above.
            sResultText = ""
            ' Find the array element with an empty string so it can
            ' be used to build the answer string
            For e = 0 To UBound(WordArray)
                If WordArray(e) <> "" Then
                    sResultText = sResultText & " " & WordArray(e)
                End If
            Next
            sResultText = sResultText.Trim()

        End If

        ' An empty result becomes "*" and keeps rule id 0, so it falls through to Case Else and
        ' reaches Recognize.
        If sResultText = "" Then
            sResultText = "*"
        Else
            nResultID = Result.PhraseInfo.Rule.Id
        End If


        ' SetLastVR receives the raw guess with normalized text. sLastVRGuess itself is normalized
        ' only afterwards, so Recognize gets "yes" or "no" in both arguments.
        If (nResultID = VC_YES) Then sResultText = "yes"
        If (nResultID = VC_NO) Then sResultText = "no"

        ' Display it
        gSpeakHost.SetLastVR(sLastVRGuess, sResultText, nResultID, gLocalHostName, gInstanceName)

        If (nResultID = VC_YES) Then sLastVRGuess = "yes"
        If (nResultID = VC_NO) Then sLastVRGuess = "no"


        ' An exit rule speaks the ignore acknowledgement and returns to attention mode. The
        ' attention rule speaks its acknowledgement and enters command mode, which starts the
        ' timeout. Every other result, including yes and no, goes to the host's Recognize.
        Select Case nResultID

            Case VC_EXIT
                ' Exit words only during tests

                If gIgnoreAckPhrase <> "" Then gSpeakHost.SpeakFromClient(gIgnoreAckPhrase, gLocalHostName & ":" & gInstanceName)
                SetListenMode(sapi.listen_modes.MODE_ATTENTION)

            Case VC_ATTENTION
                If gAttentionAckPhrase <> "" Then gSpeakHost.SpeakFromClient(gAttentionAckPhrase, gLocalHostName & ":" & gInstanceName)
                SetListenMode(sapi.listen_modes.MODE_COMMANDS)

            Case Else
                gSpeakHost.Recognize(sLastVRGuess, sResultText, nResultID, gLocalHostName, gInstanceName)

        End Select

    End Sub


    ''' <summary>
    ''' The match is case-sensitive, and any other string, for example "command", leaves the mode
    ''' unchanged.
    ''' </summary>
    Public Sub SetVRState(ByVal state As String)

        Select Case state

            Case "CONFIRM"
                SetListenMode(listen_modes.MODE_CONFIRM)

            Case "ATTENTION"
                SetListenMode(listen_modes.MODE_ATTENTION)
            Case "COMMAND"
                SetListenMode(listen_modes.MODE_COMMANDS)
        End Select

    End Sub
    ''' <summary>
    ''' VB's And does not short-circuit, so IsSpeaking, with its possible StartListening side
    ''' effect, runs on every tick whatever the other conditions are.
    ''' </summary>
    Private Sub TmrListen_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TmrListen.Elapsed
        If (gIsListening = True) And (ActuallyListening = False) And (IsSpeaking() = False) Then StartListening(False)

    End Sub

    ''' <summary>
    ''' Acts only in command mode with gSpeakFalseVR set: it speaks gDoNotUnderstand and re-enters
    ''' command mode, which restarts the command timeout.
    ''' </summary>
    Private Sub RecoContext_FalseRecognition(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal Result As ISpeechRecoResult) Handles RecoContext.FalseRecognition


        If (gSpeakFalseVR) And (ListenMode = listen_modes.MODE_COMMANDS) Then
            Try
                gSpeakHost.SpeakFromClient(gDoNotUnderstand, gLocalHostName & ":" & gInstanceName)
            Catch ex As Exception

            End Try

            SetListenMode(sapi.listen_modes.MODE_COMMANDS)
        End If
    End Sub

    ''' <summary>
    ''' One-shot: the timer disables itself, then returns to attention mode unless recognition has
    ''' been switched off.
    ''' </summary>
    Private Sub TmrCommands_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TmrCommands.Elapsed
        TmrCommands.Enabled = False
        If ListenMode <> listen_modes.MODE_NOT_LISTENING Then
            SetListenMode(listen_modes.MODE_ATTENTION)
        End If

    End Sub

    ''' <summary>
    ''' These are compared with Rule.Id in recognition results and passed to CmdSetRuleIdState, so
    ''' they must match the rule ids in the grammar produced by gSpeakHost.CreateGrammar.
    ''' </summary>
    Public Const VC_EXIT = 94000
    Public Const VC_YES = 94001
    Public Const VC_NO = 94002

    Public Const VC_ATTENTION = 94003
    Public Const VC_ATTENTION_plus = 94004


End Class
