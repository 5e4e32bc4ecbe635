''' <summary>
''' Outcome of a spoken or typed command, kept in SpeechResponse.ResponseType and turned into the
''' reply text by clsSpeech. Zero (NO_RESULT) means no handler has set it yet.
''' </summary>
Public Enum eResponseType
    NO_RESULT = 0
    DEVICE_TRIGGER_SUCCESS = 1
    EVENT_TRIGGER_SUCCESS = 2
    PHRASE_TRIGGER_SUCCESS = 3
    EVENT_CANCELLED_SUCCESS = 4
    EVENTS_NOT_FOUND = 5
    DEVICES_NOT_FOUND = 6
    COMMAND_NOT_FOUND = 7
    NO_COMMAND_IN_PHRASE = 8
    EVENT_NOT_FOUND = 9
    DEVICE_NOT_FOUND = 10
    MULTIPLE_DEVICE_NAMES = 11
    MULTIPLE_EVENT_NAMES = 12
    MULTIPLE_CANCELLED_DEVICE_NAMES = 13
    NO_USER_FOR_REMINDER = 14
    CANCELLED_EVENT_NOT_FOUND = 15
    CANCELLED_DEVICE_NOT_FOUND = 16
    NO_LOCATION_FOUND = 17
    CUSTOM = 18
    [ERROR] = 19
End Enum

''' <summary>
''' How a notify_item is delivered: by e-mail (m_to, m_from, m_subject, m_body, include_file) or by
''' phone (number, mb_number).
''' </summary>
Public Enum notify_types
    notify_email = 1
    notify_phone = 2
End Enum

''' <summary>
''' The parts of a TimeSpan (not totals) that the web templates show in the trigger time pickers
''' (functions.trigger_device_timespan, trigger_recurring_timespan, trigger_timer_timespan).
''' </summary>
Public Class timespanvalues
    Public days As Integer
    Public hours As Integer
    Public minutes As Integer
    Public seconds As Integer
End Class

''' <summary>
''' One received e-mail, handed to the event engine by the mail checker (Trigger.HandlePOP) and
''' matched by the e-mail triggers.
''' </summary>
Public Class eMailEntry
    Public FromAddress As String = ""
    Public ToAddress As String = ""
    Public Subject As String = ""
    Public Body As String = ""
    Public Received As Date
End Class

''' <summary>
''' One log entry: kept in memory by clsLogging, shown by the log pages and written to the log
''' database. LogLength is the entry's size in characters (time, type and text) that the memory log
''' counts against its limit; LogId is the database ID of an entry read back from it.
''' </summary>
Public Class LogEntry
    Public LogTime As Date
    Public LogType As String = ""
    Public LogText As String = ""
    Public LogFrom As String = ""
    Public LogStyleColor As String = ""
    Public LogPriority As Integer
    Public LogErrorCode As Integer
    Public LogLength As Integer
    Public LogId As Integer
End Class
