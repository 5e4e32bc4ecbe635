' SPEAK_SPEAK_OK and goodspeak alias 1, SPEAK_SPEAK_FAILED aliases 3, and nospeechserver is 4.
Namespace Global.HomeSeerAPI
Public Enum speak_error_values
    SPEAK_NO_ERROR = 1
    SPEAK_NO_CLIENTS = 2
    SPEAK_ERROR_SENDING = 3
    SPEAK_SPEAK_OK = SPEAK_NO_ERROR
    goodspeak = SPEAK_NO_ERROR
    SPEAK_SPEAK_FAILED = SPEAK_ERROR_SENDING
    nospeechserver = 4
End Enum
End Namespace
