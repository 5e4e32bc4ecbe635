' Stand-in for a telephony driver: one phone line of a voice device (the PCI voice card or the USB
' phone-line box). What the line and the local handset do comes in over the loopback control port
' (DeviceControlPort) and goes out to the program as the driver's events; what the program makes the
' device do (answer, dial, play, record, speak, ring the handset ...) is reported back over the port.
' There is no telephone line and no speech engine: speaking and playing take their time and report
' their text or file; recording writes a WAV file from caller audio that the test supplies.
'
' Control commands (one per line):   RING | CID name|number | DTMF digits | HANGUP | OFFHOOK | ONHOOK
'   SILENCE | DIALTONE | REORDER | MAXLEN | SAY [ruleid|]phrase | NOMATCH phrase | LOG text
'   AUDIO wavfile (caller audio for the next recordings) | DIALRESULT text | TIMESCALE percent | STATUS
Imports System.Collections.Generic
Imports System.IO
Imports System.Threading

Public MustInherit Class PhoneLineDriver

    Public Event EVRing()
    Public Event EVCid(ByVal Name1 As String, ByVal Number As String)
    Public Event EVDtmf(ByVal asDTMF As String)
    Public Event EVHangUp()
    Public Event EVOffHook()
    Public Event EVOnHook()
    Public Event EVSilence()
    Public Event EVRecognition(ByVal Recognized As SpeechLib.ISpeechRecoResult)
    Public Event EVFalseRecognition(ByVal UnRecognized As SpeechLib.ISpeechRecoResult)
    Public Event EVDialTone()
    Public Event EVReorderTone()
    Public Event EVLog(ByVal ModuleName As String, ByVal EventDescription As String)
    Public Event EVMaxLength()

    Private WithEvents mPort As DeviceControlPort
    Private ReadOnly mLock As New Object
    Private mOffHook As Boolean
    Private mHandsetOffHook As Boolean
    Private mPlayUntil As DateTime = DateTime.MinValue
    Private mSpeakUntil As DateTime = DateTime.MinValue
    Private mRecording As WaveRecording
    Private mRecordThread As Thread
    Private mCallerAudio As String = ""
    Private mNextDialResult As String = ""
    Private mTimeScale As Integer = 100
    Private mRecognitionOn As Boolean
    Private ReadOnly mRules As New List(Of Integer)
    Private mGrammarFile As String = ""
    Private mRingCount As Integer

    Public MuteRings As Boolean
    Public FakeCIDEnable As Boolean
    Public FakeCIDName As String = ""
    Public FakeCIDNumber As String = ""
    ''' <summary>The recogniser's language (LCID), US English.</summary>
    Public VRLanguageID As Integer = 1033
    Public IsWaveLooping As Boolean

    Protected Sub New(ByVal deviceName As String)
        mPort = New DeviceControlPort(deviceName)
    End Sub

    ''' <summary>Opens the device: starts its control port on 127.0.0.1 (0 = any free port). Returns the port.</summary>
    Public Function OpenDevice(ByVal controlPort As Integer) As Integer
        Return mPort.Start(controlPort)
    End Function

    Public Sub CloseDevice()
        StopRecordToFile()
        mPort.Stop()
    End Sub

    Public ReadOnly Property ControlPort As DeviceControlPort
        Get
            Return mPort
        End Get
    End Property

    Protected Sub Report(ByVal text As String)
        mPort.Report(text)
    End Sub

    Private Function Scaled(ByVal ms As Integer) As DateTime
        Return DateTime.UtcNow.AddMilliseconds(CDbl(ms) * mTimeScale / 100.0)
    End Function

#Region "Line control"
    Public Sub WaitForCall()
        mOffHook = False
        mRingCount = 0
        Report("WAITFORCALL")
    End Sub

    Public Sub Answer()
        mOffHook = True
        Report("ANSWER")
    End Sub

    Public Sub HangUp()
        StopPlayWave()
        mSpeakUntil = DateTime.MinValue
        StopRecordToFile()
        mOffHook = False
        mRingCount = 0
        Report("HANGUP")
    End Sub

    ''' <summary>Dials the number; returns "" or the result the test set with DIALRESULT (e.g. BUSY).</summary>
    Public Function Dial(ByVal number As String) As String
        mOffHook = True
        Report("DIAL " & number)
        Dim r As String = mNextDialResult
        mNextDialResult = ""
        Return r
    End Function

    Public Sub SendTone(ByVal digit As String, Optional ByVal duration As Integer = 100)
        Report("TONE " & digit & " " & duration.ToString)
    End Sub

    Public Sub SetLinePower(ByVal power As Integer)
        Report("LINEPOWER " & power.ToString)
    End Sub

    Public Sub StopMuteRings(ByVal ringNow As Boolean)
        MuteRings = False
        Report("UNMUTERINGS " & ringNow.ToString)
    End Sub

    Public Sub SetSilenceTimeout(ByVal seconds As Integer)
        Report("SILENCETIMEOUT " & seconds.ToString)
    End Sub

    Public Sub EnableSoftSilenceDetection(ByVal level As Integer)
        Report("SOFTSILENCE " & level.ToString)
    End Sub

    Public Sub SpeakerVolume(ByVal level As Integer)
        Report("SPEAKERVOLUME " & level.ToString)
    End Sub

    Public Sub ModemOut(ByVal command As String)
        Report("MODEM " & command)
    End Sub

    Public Sub RawCommand(ByVal command As Integer, ByVal data As Integer)
        Report("RAW " & command.ToString & " " & data.ToString)
    End Sub
#End Region

#Region "Local handset"
    Public Sub StartRinger(ByVal onTime As Integer, ByVal offTime As Integer)
        Report("RINGER " & onTime.ToString & " " & offTime.ToString)
    End Sub

    Public Sub RingOn()
        Report("RINGON")
    End Sub

    Public Sub RingOff()
        Report("RINGOFF")
    End Sub

    Public Sub HandsetLine()
        Report("HANDSET LINE")
    End Sub

    Public Sub HandsetModem()
        Report("HANDSET MODEM")
    End Sub

    Public Sub HandsetMonitorDTMF()
        Report("HANDSET MONITORDTMF")
    End Sub

    Public Sub EnableSpeakerPhone()
        Report("SPEAKERPHONE ON")
    End Sub

    Public Sub DisableSpeakerPhone()
        Report("SPEAKERPHONE OFF")
    End Sub

    Public Sub EnableSPSpeaker()
        Report("SPSPEAKER ON")
    End Sub

    Public Sub DisableSPSpeaker()
        Report("SPSPEAKER OFF")
    End Sub
#End Region

#Region "Audio: play, speak, record"
    ''' <summary>Plays a WAV file to the line. Returns "" on success, else the error text.</summary>
    Public Function PlayWavefile(ByVal fileName As String, ByRef isPlaying As Boolean) As String
        Dim ms As Integer
        Try
            ms = WaveFile.DurationMs(fileName)
        Catch ex As Exception
            isPlaying = False
            Return ex.Message
        End Try
        mPlayUntil = Scaled(ms)
        isPlaying = True
        Report("PLAY " & fileName)
        Return ""
    End Function

    Public Sub StopPlayWave()
        If IsPlayingWav Then Report("STOPPLAY")
        mPlayUntil = DateTime.MinValue
    End Sub

    Public ReadOnly Property IsPlayingWav As Boolean
        Get
            Return DateTime.UtcNow < mPlayUntil
        End Get
    End Property

    ''' <summary>Speaks text to the line: reported, and busy for about 60 ms a character.</summary>
    Public Sub Speak(ByVal text As String)
        If text Is Nothing Then text = ""
        mSpeakUntil = Scaled(60 * text.Length)
        Report("SPEAK " & text)
    End Sub

    Public Sub StopSpeaking()
        mSpeakUntil = DateTime.MinValue
    End Sub

    Public ReadOnly Property IsSpeaking As Boolean
        Get
            Return DateTime.UtcNow < mSpeakUntil
        End Get
    End Property

    ''' <summary>Waits until speaking and playing have ended (or the line hangs up).</summary>
    Public Sub SpeakWait()
        Do While IsSpeaking OrElse IsPlayingWav
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Records the line to a WAV file until silence, hang-up, StopRecordToFile or maxSeconds.</summary>
    Public Sub EnableRecordToFile(ByVal fileName As String, ByVal mode As Integer, ByVal maxSeconds As Integer)
        StopRecordToFile()
        SyncLock mLock
            mRecording = New WaveRecording(fileName, maxSeconds, mCallerAudio)
            mRecordThread = New Thread(AddressOf RecordWatch)
            mRecordThread.IsBackground = True
            mRecordThread.Start(mRecording)
        End SyncLock
        Report("RECORD " & fileName & " " & mode.ToString & " " & maxSeconds.ToString)
    End Sub

    ''' <summary>Ends a recording in progress and writes its file. Returns the file name, or "".</summary>
    Public Function StopRecordToFile() As String
        Dim rec As WaveRecording
        SyncLock mLock
            rec = mRecording
            mRecording = Nothing
        End SyncLock
        If rec Is Nothing Then Return ""
        Try
            rec.Finish()
        Catch ex As Exception
            RaiseEvent EVLog("PhoneDevice", "Recording " & rec.Path & " failed: " & ex.Message)
        End Try
        Report("RECORDED " & rec.Path)
        Return rec.Path
    End Function

    Public ReadOnly Property IsRecording As Boolean
        Get
            Return mRecording IsNot Nothing
        End Get
    End Property

    Private Sub RecordWatch(ByVal state As Object)
        Dim rec As WaveRecording = CType(state, WaveRecording)
        Do
            Thread.Sleep(50)
            If mRecording IsNot rec Then Exit Sub
        Loop Until rec.MaxReached
        StopRecordToFile()
        RaiseEvent EVMaxLength()
    End Sub
#End Region

#Region "Recognition"
    Public Sub EnableRecognition()
        mRecognitionOn = True
        Report("RECOGNITION ON")
    End Sub

    Public Sub DisableRecognition()
        mRecognitionOn = False
        Report("RECOGNITION OFF")
    End Sub

    ''' <summary>Loads a grammar file (it must exist) and clears the active rules.</summary>
    Public Sub LoadGrammarFromFile(ByVal fileName As String)
        If Not File.Exists(fileName) Then Throw New FileNotFoundException("Grammar file not found", fileName)
        mGrammarFile = fileName
        SyncLock mRules
            mRules.Clear()
        End SyncLock
        Report("GRAMMAR " & fileName)
    End Sub

    Public Sub EnableRecognitionRule(ByVal ruleId As Integer)
        mRecognitionOn = True
        SyncLock mRules
            If Not mRules.Contains(ruleId) Then mRules.Add(ruleId)
        End SyncLock
        Report("RULE " & ruleId.ToString)
    End Sub
#End Region

    Private Sub mPort_CommandReceived(ByVal command As String, ByVal argument As String, ByRef reply As String) Handles mPort.CommandReceived
        reply = "OK " & command
        Select Case command
            Case "RING"
                mRingCount += 1
                RaiseEvent EVRing()
                If FakeCIDEnable AndAlso mRingCount = 1 Then RaiseEvent EVCid(FakeCIDName, FakeCIDNumber)
            Case "CID"
                Dim p As String() = argument.Split("|"c)
                RaiseEvent EVCid(p(0), If(p.Length > 1, p(1), ""))
            Case "DTMF"
                For Each c As Char In argument
                    RaiseEvent EVDtmf(c.ToString)
                Next
            Case "HANGUP"
                StopRecordToFile()
                mOffHook = False
                RaiseEvent EVHangUp()
            Case "OFFHOOK"
                mHandsetOffHook = True
                RaiseEvent EVOffHook()
            Case "ONHOOK"
                mHandsetOffHook = False
                RaiseEvent EVOnHook()
            Case "SILENCE"
                StopRecordToFile()
                RaiseEvent EVSilence()
            Case "DIALTONE"
                RaiseEvent EVDialTone()
            Case "REORDER", "BUSY"
                RaiseEvent EVReorderTone()
            Case "MAXLEN"
                StopRecordToFile()
                RaiseEvent EVMaxLength()
            Case "SAY"
                Dim rule As Integer = 0
                Dim phrase As String = argument
                Dim bar As Integer = argument.IndexOf("|"c)
                If bar > 0 AndAlso Integer.TryParse(argument.Substring(0, bar), rule) Then phrase = argument.Substring(bar + 1)
                Dim known As Boolean
                SyncLock mRules
                    known = mRecognitionOn AndAlso (rule = 0 OrElse mRules.Contains(rule))
                End SyncLock
                If known Then
                    RaiseEvent EVRecognition(New PhoneRecoResult(phrase, rule))
                Else
                    RaiseEvent EVFalseRecognition(New PhoneRecoResult(phrase, rule))
                    reply = "OK NOMATCH"
                End If
            Case "NOMATCH"
                RaiseEvent EVFalseRecognition(New PhoneRecoResult(argument, 0))
            Case "LOG"
                RaiseEvent EVLog("PhoneDevice", argument)
            Case "AUDIO"
                If argument <> "" AndAlso Not File.Exists(argument) Then
                    reply = "ERR no such file " & argument
                Else
                    mCallerAudio = argument
                End If
            Case "DIALRESULT"
                mNextDialResult = argument
            Case "TIMESCALE"
                Integer.TryParse(argument, mTimeScale)
            Case "STATUS"
                reply = "STATUS offhook=" & mOffHook.ToString & " handset=" & mHandsetOffHook.ToString & _
                        " playing=" & IsPlayingWav.ToString & " speaking=" & IsSpeaking.ToString & _
                        " recording=" & IsRecording.ToString & " recognition=" & mRecognitionOn.ToString & _
                        " grammar=" & mGrammarFile
            Case Else
                reply = Nothing
        End Select
    End Sub

End Class
