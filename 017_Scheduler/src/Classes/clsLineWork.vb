Imports Scheduler.Classes.Model.Devices

Namespace Classes
    ''' <summary>
    ''' Settings for one phone line, held as public fields with defaults. Many Integer fields act as
    ''' 0/1 Disabled/Enabled switches rather than Booleans, so any nonzero test and an equals-1 test
    ''' can disagree on other values.
    ''' </summary>
    Public Class clsLineWork
        Public gSpeakerApp As String

        Public gDetailedLogging As Boolean = True    'If true then we need to log EVERYthing that's going on.

        Public gLineName As String = "Default Line"
        Public gLineNumber As Integer = 1
        Public gModemName As String
        Public gPhoneSWInstalled As Boolean = False
        ''' <summary>
        ''' With the default ANSWER_MODE_RINGS, this is the ring count before answering.
        ''' </summary>
        Public gNumRings As Integer = 4
        Public gNoResetCID As Boolean
        Public gModemType As hspenum_modemtypes
        Public gExtTTSPrompt As String = "please leave a message at the beep"
        Public gMultAnnounce As Integer = 1
        Public gNoMatchDump As Integer
        Public gSPWithMessage As Integer
        Public gAnnUnknownCaller As Integer = 1
        Public gPopupUnknownCaller As Integer = 1
        Public gCIDAnnounceProceed As String = "you have a call from" 'lets tests know if you have a CallerID ann proceed

        Public gAnswerScript As String = "external_single.txt" 'name of script run when you answer the phone
        Public gAnswerModeExternal As answer_mode_values = answer_mode_values.ANSWER_MODE_RINGS

        ''' <summary>
        ''' Values start at 1, so an unset field of this type holds 0, which matches no mode.
        ''' </summary>
        Public Enum answer_mode_values
            ANSWER_MODE_RINGS = 1       'only answer after so many rings CHECK VOICE RESPONSE
            ANSWER_MODE_CID_ONLY = 2    'once phone is detected that is in the internal callerid list, we answer the call.  Use number of rings to give chance to hangup before anwering CHECK VOICE RESPONSE
            ANSWER_MODE_INTERNAL = 3    'only answer if answered from an internal phone w/proper dtmf string (start with *)
            ANSWER_MODE_DISABLED = 4    'of course is disabled -- always configured internally.
        End Enum

        Public gAutoAddCallers As Integer                 ' if set, users added to list as unknown.
        Public gAutoAddAnnounce As Integer

        Public gAnswerInternalAsExternal As Integer   'Disabled/Enabled
        Public gIVRDebug As Integer                       'Disabled/Enabled

        Public gHangUpTimer As Integer

        Public gIgnoreCallerID As Integer                 '"Ignore CallerID data sent (for recording Message)")

        Public gAnswerInternalEnabled As Integer = 1  'Disabled/Enabled
        Public gInternalScript As String = "internal.txt"             'name of script to run when internally answered
        Public gTTSPrompt As String = "yes sire"

        Public gFeatHSCommands As Integer = 1         'Disabled/Enabled
        Public gFeatAutodial As Integer = 1           'Disabled/Enabled
        Public gFeatDTMFControl As Integer = 1        'Disabled/Enabled
        Public gIntExitCommand As String = "good bye"  'Text
        Public gYesPhrase As String = "+yes ?please"         'Text
        Public gNoPhrase As String = "+no ?thank ?you"          'Text
        Public gIntExitAck As String = "good bye"        'Text
        Public gMsgCommand As String = "messages"           'Text
        Public gHelpVRCommand As String = "+help"         'Text
        Public gCommandKey As String = "#"

        Public gPlayVRTone As Integer = 1             'Disabled/Enabled
        Public gPlayVRToneError As Integer = 1   'Disabled/Enabled
        Public gEchoVRCommands As Integer = 1    'Disabled/Enabled

        ''' <summary>
        ''' No default; both prefixes start as Nothing rather than "".
        ''' </summary>
        Public gPrefixAll As String 'Prefix to dial before all phone numbers
        Public gPrefixLD As String 'Prefix that is used for LD calls

        Public gLogOutgoingCalls As Integer

        Public gVoice As String = "Microsoft Mary"
        Public gRaiseVolume As Integer = 6
        Public gEnableVolumeBoost As Integer
        Public gVoiceVolume As Integer = 80
        Public gVoiceSpeed As Integer
        ''' <summary>
        ''' The record gain and play volume use their own scales, unlike gVoiceVolume.
        ''' </summary>
        Public gModemPlayVolume As Integer = 128
        Public gModemRecordGain As Integer = 250   'Volume for modem record

        Public gSilenceThreshold As Integer = 10
        Public gRecordMP3 As Integer = 1
        Public gSoftSilenceDetection As Integer

        Public gMuteAllRings As Integer
        Public gMuteRings As Integer = 1
        Public gFullDuplex As Integer
        Public gAnswerOffHook As Integer
        Public gSilenceDetection As Integer
        Public gSilenceLen As Integer = 7
        Public gPowerExternal As Integer = 1

    End Class


End Namespace
