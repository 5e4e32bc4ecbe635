' Stand-in for the SAPI 5 speech COM type library (SpeechLib): the enums its callers use,
' with the library's values.

<Flags>
Public Enum SpeechVoiceSpeakFlags
    SVSFDefault = 0
    SVSFlagsAsync = 1
    SVSFPurgeBeforeSpeak = 2
    SVSFIsXML = 8
End Enum

Public Enum SpeechStreamFileMode
    SSFMCreateForWrite = 3
End Enum

Public Enum SpeechLoadOption
    SLOStatic = 0
    SLODynamic = 1
End Enum

Public Enum SpeechRuleState
    SGDSInactive = 0
    SGDSActive = 1
End Enum

<Flags>
Public Enum SpeechRecoEvents
    SRERecognition = 16
    SREFalseRecognition = 512
End Enum

Public Enum SpeechRecognitionType
    SRTStandard = 0
End Enum

Public Enum SpeechRecognizerState
    SRSInactive = 0
    SRSActive = 1
    SRSInactiveWithPurge = 3
End Enum
