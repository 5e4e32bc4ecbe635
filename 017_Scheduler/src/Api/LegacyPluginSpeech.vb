' RemoteHost (VRChanged) is the core's speaker host record; it is looked up here first and then
' in the core's own namespace.
Imports Scheduler

Namespace Global.HomeSeerAPI

    ''' <summary>
    ''' What a Speak call sends to the speaker clients: text to speak, a sound file to play or a
    ''' message to show. The two names of each kind are the same value.
    ''' </summary>
    <Serializable()>
    Public Enum speak_type_values
        SPEAK_TYPE_TTS = 1
        SPEAK_TYPE_WAV = 2
        SPEAK_TYPE_MESSAGE = 3
        type_speech = SPEAK_TYPE_TTS
        type_wave = SPEAK_TYPE_WAV
        type_message = SPEAK_TYPE_MESSAGE
    End Enum

    ''' <summary>
    ''' The media player operations of a speaker client (IFromSpeaker.MEDIAFunction /
    ''' ISpeechAPI.MEDIAFunction). The names the core uses and the names the speaker client
    ''' handles stand for the same operation and have the same value.
    ''' </summary>
    <Serializable()>
    Public Enum media_operation_values
        MEDIAOP_GETVOLUME = 1
        MEDIAOP_SETVOLUME = 2
        MEDIAOP_ISPLAYING = 3
        MEDIAOP_MUTE = 4
        MEDIAOP_UNMUTE = 5
        MEDIAOP_PAUSE = 6
        MEDIAOP_PAUSE_TOGGLE = 7
        MEDIAOP_STOP = 8
        MEDIAOP_GETFILENAME = 9
        MEDIAOP_SETFILENAME = 10
        TURN_OFF = 11
        WINDOW_CLOSE = 12
        Check = 13

        GET_VOLUME = MEDIAOP_GETVOLUME
        SET_VOLUME = MEDIAOP_SETVOLUME
        MEDIA_OP_ISPLAYING = MEDIAOP_ISPLAYING
        media_isplaying = MEDIAOP_ISPLAYING
        MEDIA_OP_PAUSE = MEDIAOP_PAUSE
        MEDIA_OP_UNPAUSE = MEDIAOP_PAUSE_TOGGLE
        UNPAUSE = MEDIAOP_PAUSE_TOGGLE
        MEDIA_OP_STOP = MEDIAOP_STOP
    End Enum

    ''' <summary>
    ''' The speech service of the core (clsREMSpeech, on the speech port). Speaker clients log in
    ''' (Connect/ConnectLocal), fetch sound files, report speaking/playing done and pass
    ''' recognised phrases; the core's own calls address a speaker by "host:instance".
    ''' </summary>
    Public Interface ISpeechAPI

        Function Connect(ByVal hostname As String, ByVal instance As String, ByVal ipaddr As String, ByVal user As String, ByVal pw As String) As String
        Function ConnectLocal(ByVal hostname As String, ByVal instance As String, ByVal ipaddr As String, ByVal user As String, ByVal pw As String, ByVal hostapi As IFromSpeaker) As String
        Function CreateGrammar(ByVal host As String, ByVal instance As String, ByVal AttentionWord As String, ByVal YesWord As String, ByVal NoWord As String, ByVal IgnoreWord As String) As String
        Sub DisconnectLocal(ByVal client_id As Long)
        Function GetAttentionMenu(ByVal host As String, ByVal instance As String) As String
        Function GetCommandMenu(ByVal host As String, ByVal instance As String) As String
        Function GetFileDate(ByVal fname As String) As Date
        Function GetFilePart(ByVal fname As String, ByVal start As System.Int32, ByVal fsize As System.Int32) As String
        Function GetHostsList(ByVal host_instance As String) As Collection
        Function GetListenMode(ByVal host_instance As String) As Integer
        Function GetListenStatus(ByVal host_instance As String) As Boolean
        Function GetMuteStatus(ByVal host_instance As String) As Boolean
        Function GetPauseStatus(ByVal host_instance As String) As Integer
        Function GetTestNumber() As Integer
        Function GetVoiceName(ByVal host_instance As String) As String
        Function GetVolume(ByVal host_instance As String) As Integer
        Function IsHostConnected(ByVal host As String, ByVal instance As String) As Boolean
        Function IsSpeaking(ByVal host As String) As Boolean
        Function MEDIAFunction(ByVal operation As media_operation_values, ByVal p As String, ByVal host_instance As String) As String
        Sub MEDIAPlay(ByVal filename As String, ByVal host_instance As String)
        Sub MuteAudio(ByVal host_instance As String)
        Sub PauseAudio(ByVal host_instance As String)
        Function Recognize(ByVal raw_phrase As String, ByVal parsed_phrase As String, ByVal id As Integer, ByVal host As String, ByVal instance As String) As String
        Function RecognizeRaw(ByVal phrase As String, ByVal host As String, ByVal instance As String) As String
        Sub Reset_mDoIt(ByVal host As String, ByVal instance As String)
        Sub SetAttentionPhrases(ByVal attstr As String, ByVal attackstr As String, ByVal ignorestr As String, ByVal ignoreackstr As String, ByVal host As String, ByVal instance As String)
        Sub SetLastVR(ByVal raw_phrase As String, ByVal parsed_phrase As String, ByVal id As Integer, ByVal host As String, ByVal instance As String)
        Function SetListenMode(ByVal mode As Integer, ByVal host_instance As String) As Integer
        Sub SetSpeaker(ByVal speaker_name As String, ByVal host_instance As String)
        Function SetSpeakingSpeed(ByVal speed As Integer, ByVal host_instance As String) As Integer
        Function SetVoice(ByVal voice As String, ByVal host_instance As String) As Integer
        Sub SetVolume(ByVal vol As Integer, ByVal host_instance As String)
        Sub SetVRState(ByVal state As String, ByVal host_instance As String)
        Function Speak(ByVal txt As String, ByVal wait As Boolean, ByVal host_Specified As String, ByVal mtype As speak_type_values, ByVal showballoon As Boolean, Optional ByVal fsize As Integer = 0) As speak_error_values
        Sub SpeakDone(ByVal host As String, ByVal instance As String)
        Sub SpeakFromClient(ByVal txt As String, ByVal host As String)
        Sub StartListening(ByVal host_instance As String)
        Sub StopListening(ByVal host_instance As String)
        Sub StopSpeaking(ByVal host_instance As String)
        Sub UnMuteAudio(ByVal host_instance As String)
        Sub UnPauseAudio(ByVal host_instance As String)
        Function version() As Integer
        Sub VRChanged(ByVal rh As RemoteHost)
        Sub WaveDone(ByVal host As String, ByVal instance As String)

    End Interface

    ''' <summary>
    ''' The callback interface of a speaker client (the speaker program, a touch client), through
    ''' which the speech service makes it speak, play, show messages and listen.
    ''' </summary>
    Public Interface IFromSpeaker

        Sub AudioPlayDone()
        Function Disconnect() As Boolean
        Function GetListenMode() As Integer
        Function GetListenStatus() As Boolean
        Function GetMuteStatus() As Boolean
        Function GetPauseStatus() As Short
        Function GetVoiceName() As String
        Function GetVolume() As Integer
        Function Init(ByVal instance As String) As Boolean
        Function IsBusy() As Boolean
        Function MEDIAFunction(ByVal operation As media_operation_values, ByVal p As String) As String
        Function MEDIAPlay(ByVal filename As String, ByVal fsize As Integer) As Integer
        Sub MuteAudio()
        Sub PauseAudio()
        Sub PlayWaveFile(ByVal fname As String, ByVal fsize As Integer)
        Function Recognize(ByVal phrase As String, ByVal instance As String) As Object
        Function SendMessage(ByVal message As String, ByVal ShowBalloon As Boolean) As Integer
        Function SetListenMode(ByVal mode As Integer) As Integer
        Sub SetSpeaker(ByVal speaker_name As String)
        Function SetSpeakingSpeed(ByVal speed As Integer) As Integer
        Function SetVoice(ByVal voice As String) As Short
        Sub SetVolume(ByVal vol As Integer)
        Sub SetVRState(ByVal state As String)
        Sub SpeakText(ByVal message As String, ByVal wait As Boolean)
        Sub SpeakToFile(ByVal txt As String, ByVal fname As String, Optional ByVal voice As String = "")
        Sub StartListen()
        Sub StopListen()
        Sub StopSpeaking()
        Sub UnMuteAudio()
        Sub UnPauseAudio()
        Sub UpdateStatusLine(ByVal txt As String)
        Sub VRChanged()
        Sub WriteLog(ByVal txt As String)

    End Interface

End Namespace
