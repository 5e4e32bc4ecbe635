Imports System.Threading
Imports System.Text
Imports HomeSeerAPI

Partial Public Class hspLine

#Region "Status Variables"
    ' These Variables are related to the status of this PhoneApp.

    Public gSpeakerApp As String              ' The full PATH of the application to play *.WAV files
    ''' <summary>
    ''' This value is used unless the line is given a name.
    ''' </summary>
    Public gLineName As String = "Default Line"   ' the name of this line, if it is defined in the file
    Public gLineNumber As Integer = 1      ' This is the actual telephone line number
    Public gModemName As String ' name of this modem 
    Public gPhoneSWInstalled As Boolean = False ' Is the Phone Software installed on this device?
    Public gNumRings As Integer = 4             ' number of rings expected per call before timeout
    Public gNoResetCID As Boolean
    ''' <summary>
    ''' Spoken when an external call is answered, ahead of the recording beep.
    ''' </summary>
    Public gExtTTSPrompt As String = "please leave a message at the beep"  ' the phrase with which to answer a call
    Public gMultAnnounce As Integer = 1        ' Multiple Announce of Caller-ID
    Public gNoMatchDump As Integer             ' For caller-ID -- if no match mount it just as SPECIAL and just annouce it, else ask for name to add to list
    Public gSPWithMessage As Integer           ' Caller ID with Message
    Public gAnnUnknownCaller As Integer = 1    ' Announce unknown callers (or just use CID)
    Public gPopupUnknownCaller As Integer = 1  ' PopUp unkown callers instead of announcing them
    Public gCIDAnnounceProceed As String = "you have a call from"
    ''' <summary>
    ''' A file name only, with no folder part.
    ''' </summary>
    Public gAnswerScript As String = "external_single.txt"  ' Script to execute when an external call is answered (if answer mode <>  answer mode Answer Script is not used
    Public gAutoAddCallers As Integer          'Should unknown callers be auto-added to the director with a name of caller????
    Public gAutoAddAnnounce As Integer   'Should unknown callers be announced as new callers being added???
    Public gAnswerModeExternal As answer_mode_values = answer_mode_values.ANSWER_MODE_RINGS
    Public gAnswerInternalAsExternal As Integer   ' should internal calls be answered as External Calls??? 0 = no; 1 = yes
    Public gHangUpTimer As Integer             ' How long to wait after the other part hangs up the line before control is handed back to the answer Script?
    Public gIgnoreCallerID As Integer          ' Ignore all caller-ID for a particular line
    Public gHandsetOffHook As Boolean
    Public gAnswerInternalEnabled As Integer = 1          ' If an internal phone calls, should the system answer it???  No: Only External calls handled; Yes: answers the call
    Public gInternalScript As String = "internal.txt"    '  Script to execute when an internal call is answered
    Public gTTSPrompt As String = "yes sire"               '  string given as the reply to a command (either internally or externally) before the script executes
    Public gFeatHSCommands As Integer = 1           ' Feature available to both internal and external calls
    Public gFeatAutodial As Integer = 1             ' Feature available to both internal and external calls
    Public gFeatDTMFControl As Integer = 1          ' Feature available only to internal calls
    Public gIntExitCommand As String = "good bye"  ' Voice Command given to exit an internal control session
    Public gIntExitAck As String = "good bye"       ' Phrase stated by system to exit
    Public gYesPhrase As String = "+yes ?please" ' Commands considered as an affirmative answer
    Public gNoPhrase As String = "+no ?thank ?you" ' Commands considered as a negative answer
    Public gMsgCommand As String = "messages"               ' Command used to play messages inside or outside
    Public gHelpVRCommand As String = "+help"               ' Command used to list available commands
    Public gCommandKey As String = "#"
    Public gPlayVRTone As Integer = 1 ' Should a "beep" sound be played inside session when entering a VR command
    Public gPlayVRToneError As Integer = 1 ' Should a "beep" sound be played after an invalid VR command
    Public gEchoVRCommands As Integer = 1 ' Should recognized internal VR commands be spoken afterwards
    Public gPrefixAll As String ' Prefix to strip from all internal commands
    Public gPrefixLD As String ' Prefix to strip from internal commands when making calls or accessing call accesories
    Public gLogOutgoingCalls As Integer  ' Flag to generate log entries when an outgoing call is made and ended
    Public gVoice As String = "Microsoft Mary"  ' Speech Voice used by TTS
    Public gVoiceSpeed As Integer = 10  ' Speaking speed of TTS
    Public gVoiceVolume As Integer = 38   ' Speaking volume of TTS;  0/100
    Public gRaiseVolume As Integer = 6    ' Flag to increase the volume of external call speech
    Public gEnableVolumeBoost As Integer   'Flag to enable a temporary gain in the outgoing audio when a call is talking
    Public gModemPlayVolume As Integer = 128 ' Volume of WAV files (max = 65535)
    Public gModemRecordGain As Integer = 250 ' Recording Gain
    Public gSilenceThreshold As Integer = 10 ' Threshold value [0-255 is OK] to determine how "silent" the silence period is
    Public gRecordMP3 As Integer = 1         ' Create an MP3 file for all recorded phone messages
    Public gSoftSilenceDetection As Integer ' Use software to find out when silence begins
    Public gMuteAllRings As Integer  ' Mute all Rings when dialing out
    Public gMuteRings As Integer   ' Mute only the first 5 rings
    Public gFullDuplex As Integer  ' Play everything at full duplex
    Public gAnswerOffHook As Integer  ' Answer the telephone if it goes off hook (not DTMF)
    Public gSilenceLen As Integer = 10   ' Amount of silence to record
    Public gPowerExternal As Integer = 1 ' Turn on power to call while external
    Public gRingStopTime As Integer = 8000  ' Duration of the Inter-ring spacing (for pulse dialing)

    Public gDetailedLogging As Boolean = True
    Public gIVRDebug As Integer = 0
    Public gScriptHasControl As Boolean  ' Is the script in control of the line or is it executing on its own?
    Public gModemType As hspenum_modemtypes   ' What Type of Modem are we working on?????
    Public WithEvents modem_hiphone As hiphone   ' This is for direct communication with the phone
    Public WithEvents modem_hspci As hspci    ' This is a class to handle both the hardware and the Driver Communication to the hardware.
    ''' <summary>
    ''' This is an instance field, not Shared, so each hspLine object keeps its own value.
    ''' </summary>
    Public gLineStatus As line_status_values   ' GLOBAL LOCKING VARIABLE - only one line can be active at a time
    Public LineThread_TID As Integer
    Public MessageWaitingLightSet As Boolean ' one MWI Light URL has been sent for each line
    Public MessageWaitingLightStatus As Boolean ' one MWI Light "all clear" URL has been sent for this line
    Private mmode_for_dequeue As VR_Mode_for_Dequeue ' Used by ProcessPhoneCommand to figure out what to do with the next queued event
    Public gFakeCIDEnable As Boolean
    Public gFakeCIDName As String
    Public gFakeCIDNumber As String
    Public gSimCallActive As Boolean ' Is the call currently active?
    Public ThreadTimer As Thread ' Thread to use the timer with to wait for timeouts
    Private mbFullyInitialized As Boolean
    Private mbModemHasBeenInitialized As Boolean
    Private mbModemCreated As Boolean  ' has the modem already been created, just need to initialize it?
    Private mPhoneCmd_prev_source As PhoneApp ' used to record the last source of the call
    Private mLast_started_ring_or_call As DateTime ' used to log when a call has timed out
    Private mbIncomingPhoneCall_MultipleWaitingDetected As Boolean ' Used when a second call arrives on this modem
    Public gInternalCall As Boolean
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so string operations on it work before the
    ''' first assignment.
    ''' </summary>
    Private msCallerIDTimeStamp As String = ""
    Private miCallerIDLineNumber As Integer
    Private objMailbox As clsMailbox
    Public gInRings As Integer
    Private mRecordEnable As Boolean
    Private mbNeedsCallerIDProcessed As Boolean
    Private mbProcessingCallerID As Boolean
    Private mbCallEstablished As Boolean
    Private mbWeInitiatedHangup As Boolean
    Private miDTMFDegDetectionEnabled As Integer
    Public DTMFBuffer As String
    Public DTMFCount As Integer
    Private mCurrentDirectoryPrimaryDigits As String = ""
    Public gDialiedDTMFCondition As Boolean
    Private mEchoVRCommand As Boolean
    Public gCIDInfo As New cidtype
    Public gCallerIDAvailable As Boolean
    Public gAnyMessageHasBeenLeft As Boolean
    Private mbCallInProgress As Boolean
    Private msPhoneNumberLooking4CallerID As String = ""
    Private miDialedLen As Integer
    Private m_contact As clsContact
    Private m_contact_from_looking4 As clsContact
    Private objVoiceMailbox As clsMailbox
    Private mbcheckvoicemail As Boolean
    Private mbLookupCallerID As Boolean
    Private miNumCIDHits As Integer
    Private miNumCIDMisses As Integer
    Private m_VRstruct() As String
    Private msVRFileName As String
    Private miNumVRCommands As Integer
    Public gInternalVRLoaded As Boolean
    Public gExternalVRLoaded As Boolean
    Private mbNeedsDisconnect As Boolean
    Private msVoice_Drivers As String = ""
    Private msTriggering_Command As String = ""
    Private mstrData As String = ""
    ''' <summary>
    ''' A fresh StringBuilder is created for each line object, so lines never share one.
    ''' </summary>
    Private mStr_Length As New System.Text.StringBuilder
    Private mbDialOutEchoDetected As Boolean
    ''' <summary>
    ''' Dim at class level makes this field Private.
    ''' </summary>
    Dim miTranDepth As Integer
    Dim mbDialModeTone As Boolean
    Private mbUnknownCallerIsColorDefined As Boolean
    Private mbUnknownCallerIsNameDefined As Boolean
    Private miTemp As Integer
    Private mRingTimer As New LineTimer
    ''' <summary>
    ''' Not created here, unlike mRingTimer, so it stays Nothing until it is assigned elsewhere.
    ''' </summary>
    Private mCallTimer As LineTimer
    Private Const TIMER_DEFAULT_TIMEOUT As Integer = 10000
    Private mDTMFTimer As New LineTimer
    ''' <summary>
    ''' Left as Nothing at construction. Only Q_VR is created in the constructor.
    ''' </summary>
    Private mQ_ControlQ As Queue
    Private qGeneralQueue As New Queue
    Private mSilenceTimer As New LineTimer
    Private mVRTimer As New LineTimer
    ''' <summary>
    ''' Not created here, so it stays Nothing until it is assigned elsewhere.
    ''' </summary>
    Private mHangupTimer As LineTimer
    Public gTimeoutTimer As Integer
    Private mRingCount As Integer
    Private mdtTimeBegin As DateTime
    Private miTimeSpeed As Integer
    Private mTimeOut As Integer
    Private miNumberOfRings As Integer
    Private mbCheckDTMFKey As Boolean
    Private miPreSoundLen As Integer
    Private miPreDialSndLen As Integer
    Public gVRPhrase As String
    ''' <summary>
    ''' These three history fields start as empty strings, not Nothing.
    ''' </summary>
    Private msCID_Hist_Name As String = ""
    Private msCID_Hist_Number As String = ""
    Private msCID_Hist_Time As String = ""
    Private mbShowCIDHitorMiss As Boolean
    Private miVRCounter As Integer
    Private cmdFinalizeCommand As Boolean
    Private Const miPower_Off_For_RingFrequency As Short = 32
    ''' <summary>
    ''' The VB bound is the upper index, so this array holds 33 slots, 0 through 32.
    ''' </summary>
    Private mpch(32) As Object
    Private miphase As Integer
    Private collAnnounceFileNames As Collection
    Private miControlSessionDepth As Integer
    Private miCustomCommandKey As Integer
    Private miRunningThreadsOnline As Integer
    Public gHSEventsUpdated As Boolean
    Private msWave_Duration_Output As String = ""
    Private msWave_Request_File As String
    Private mRawCallerIDTimestamp As String
    Private gLastLoggedMsg As clsMessageFile
    Private mbTempMwiVariable As Boolean
    ''' <summary>
    ''' Both fields start empty, so they compare as equal until one of them is assigned.
    ''' </summary>
    Private msCurrent_Cid_Info As String = ""
    Private msLast_Cid_Info As String = ""
    ''' <summary>
    ''' A plain Queue with no synchronized wrapper, unlike Q_VR.
    ''' </summary>
    Private mQ_commands As New Queue
    Private ThreadQueue As Thread
    ''' <summary>
    ''' Starts unsignaled. A ManualResetEvent stays signaled after Set until Reset is called, so
    ''' every wait on it passes in the meantime.
    ''' </summary>
    Private Q_Message_Waiting As New ManualResetEvent(False)
    Private Q_VR As Queue
    Private Q_VR_Source As New Queue
    ''' <summary>
    ''' A plain Queue with no synchronized wrapper, unlike Q_VR.
    ''' </summary>
    Private mComboQ As New Queue

#End Region

#Region "Class Instantiation and Destruction"

    Public Sub New()
        ' Q_VR is a synchronized wrapper around Q_VR_Source, so both names reach the same items.
        ' Only access through Q_VR takes the wrapper's lock; direct use of Q_VR_Source does not.
        Q_VR = Queue.Synchronized(Q_VR_Source)
        ' The recognition thread starts inside the constructor, so ThreadProcessQueue can run
        ' before any caller has set this line's fields.
        InitLineObjects()
        ThreadQueue = New Thread(AddressOf ThreadProcessQueue)
        ' The name is built once, while gLineNumber still holds its default of 1. Setting
        ' gLineNumber later does not rename the thread. The "ffff" part adds ten-thousandths of a
        ' second, so instances created close together still get different names.
        ThreadQueue.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Recognition Line " & Me.gLineNumber.ToString
        ThreadQueue.Start()
    End Sub
#End Region

#Region "Set Parameters for Instantiated Class after creation"

    ''' <summary>
    ''' This stores into miNumberOfRings only. gNumRings is a separate field and is left unchanged.
    ''' </summary>
    Private Sub SetNumRings(ByVal iRings As Integer)
        miNumberOfRings = iRings
    End Sub

#End Region

End Class
