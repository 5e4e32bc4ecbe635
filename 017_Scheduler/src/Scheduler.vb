Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Runtime.InteropServices

Module Global_Vars2
    Friend Const gLogSize As Integer = 100000

    Friend Const MAX_CONNECTIONS As Integer = 400
    Friend Const MAX_MESS_PAGE As Integer = 20
    ''' <summary>
    ''' This is the classic Windows path length limit, counting the terminating NUL.
    ''' </summary>
    Friend Const MAX_PATH As Integer = 260

    Friend Const WEB_LOGIN_TIMEOUT As Integer = 10

    Friend Const HTML_StartBold As String = "<b>"
    Friend Const HTML_EndBold As String = "</b>"
    Friend Const HTML_StartItalic As String = "<i>"
    Friend Const HTML_EndItalic As String = "</i>"
    Friend Const HTML_StartHead2 As String = "<h2>" ' added these three sets for clarity and speed
    Friend Const HTML_EndHead2 As String = "</h2>"
    Friend Const HTML_StartHead3 As String = "<h3>"
    Friend Const HTML_EndHead3 As String = "</h3>"
    Friend Const HTML_StartHead4 As String = "<h4>"
    Friend Const HTML_EndHead4 As String = "</h4>"
    Friend Const HTML_StartTitle As String = "<title>"
    Friend Const HTML_EndTitle As String = "</title>" & vbNewLine
    Friend Const HTML_EndFont As String = "</font>"
    Friend Const HTML_StartHead As String = "<head>" & vbNewLine
    Friend Const HTML_EndHead As String = "</head>" & vbNewLine
    Friend Const HTML_StartPage As String = "<html>" & vbNewLine
    Friend Const HTML_EndPage As String = "</html>" & vbNewLine
    Friend Const HTML_StartBody As String = "<body>" & vbNewLine
    Friend Const HTML_EndBody As String = "</body>" & vbNewLine
    Friend Const HTML_EndForm As String = "</form>" & vbNewLine
    Friend Const HTML_NewLine As String = "<br>" & vbNewLine
    Friend Const HTML_StartPara As String = "<p>"
    Friend Const HTML_EndPara As String = "</p>" & vbNewLine
    Friend Const HTML_Line As String = "<hr noshade>"
    Friend Const HTML_EndTable As String = "</table>" & vbNewLine
    Friend Const HTML_EndTableAlign As String = "</table></div>" & vbNewLine
    Friend Const HTML_EndRow As String = "</tr>" & vbNewLine
    Friend Const HTML_EndCell As String = "</td>"

    Friend Const COLOR_WHITE As String = "#FFFFFF"
    Friend Const COLOR_JALVONIA As String = "#0080C0"
    Friend Const COLOR_RED As String = "#FF0000"
    Friend Const COLOR_BLACK As String = "#000000"
    Friend Const COLOR_NAVY As String = "#000080"
    Friend Const COLOR_LT_BLUE As String = "#D9F2FF"
    Friend Const COLOR_LT_GRAY As String = "#E1E1E1"
    Friend Const COLOR_LT_PINK As String = "#FFB6C1"  ' 255, 182, 193
    Friend Const COLOR_ORANGE As String = "#D58000"
    Friend Const COLOR_GREEN As String = "#008000"
    Friend Const COLOR_PURPLE As String = "#4B088A"

    Friend gScriptNetEngines() As ScriptNetItems
    Friend gScriptNetEnginesLock As New Object

    Friend Const DEFAULT_DEVICE As Integer = 100

    Friend Const SELECT_ALL_LOCATIONS As String = "All"
    Friend Const ALL_GROUPS_NAME As String = "All Groups"
    Friend Const ALL_TYPES_NAME As String = "All Types"

    Friend Const UNGROUPED_NAME As String = "Not Grouped"


    Friend Const UNTYPED_NAME As String = "Not Typed"

    Friend Const SELECT_DEVICE_REFERENCE As String = "(Device Reference)"

    'Debug Constants
    Friend Const DEBUG_SCRIPTS As Integer = 1
    ''' <summary>
    ''' Every debug flag from DEBUG_SCRIPTS (1) up is a distinct power of two, so several can be
    ''' held together in gDebug with Or and tested with And. A new flag must take the next free bit,
    ''' 8192.
    ''' </summary>
    Friend Const DEBUG_EVENTS As Integer = 2
    Friend Const DEBUG_CONDITIONS As Integer = 4
    Friend Const DEBUG_STATUS_CHANGE As Integer = 8
    Friend Const DEBUG_TRACE As Integer = 16
    Friend Const DEBUG_API As Integer = 32
    Friend Const DEBUG_THREADPOOL As Integer = 64
    Friend Const DEBUG_PI_CALLS As Integer = 128
    Friend Const DEBUG_DATABASE As Integer = 256
    Friend Const DEBUG_SERVER As Integer = 512
    Friend Const DEBUG_VR As Integer = 1024
    Friend Const DEBUG_JSON As Integer = 2048
    Friend Const DEBUG_EMAIL As Integer = 4096

    'User Rights
    Friend Const USER_GUEST As Integer = 1
    ''' <summary>
    ''' The user rights are also separate bits that can be combined, e.g. USER_ADMIN Or USER_LOCAL =
    ''' 6.
    ''' </summary>
    Friend Const USER_ADMIN As Integer = 2
    Friend Const USER_LOCAL As Integer = 4
    Friend Const USER_NORMAL As Integer = 8 '8 = on the website

    ' Safety limit for events to be queued at once
    Friend Const MAX_EVENTS_TO_QUEUE As Integer = 5000
    Friend Const SPEAKER_INTERFACE_VERSION As Integer = 10

    Friend Const DYNDNS_SERVER As String = "dnsupdate.example"
    Friend Const DYNDNS_UPDATE_INTERVAl As Integer = 10000
    Friend DYNDNSUPNPServerContacted As Boolean
    Friend DYNDNSUPNPLastError As String
    Friend DYDNSConfigError As Boolean

    Friend gStatusImageSize As String
    Friend gStatusImageSizeWidth As Integer
    Friend gStatusImageSizeHeight As Integer
    Friend gclsComPorts As clsComPorts

    Friend gStartShutdown As Boolean

    Friend EXEVersion As String
    ''' <summary>
    ''' hh is the 12-hour clock with no AM/PM marker, and ffff is ten-thousandths of a second.
    ''' 14:05:09.1234 prints as 02:05:09:1234, so a morning stamp and an afternoon stamp look alike.
    ''' </summary>
    Friend Const TIME_STAMP As String = "hh:mm:ss:ffff"

    Friend ReadOnly en_US As New System.Globalization.CultureInfo("en-US")
    Friend Class Reminder_People
        Friend Label As String
        Friend Type As Reminder_Type
        Friend Dest_Info As String
        Friend Phone_Line As Integer
        Public Sub New()
            Label = ""
            Type = Nothing
            Dest_Info = ""
            Phone_Line = -1
        End Sub
    End Class

    Friend Class ScriptNetItems
        Friend sc_name As String
        Friend se As clsRunVBNetScript
        Friend sec As clsRunScriptCSharp  ' C# engine
        Friend th As System.Threading.Thread
        Friend valid As Boolean
    End Class

    Friend gInConfigSave As Boolean ' To prevent a device change/event trigger from querying for the same device during a Config Save
    Friend gSettingsRestored As Boolean
    Friend gLegacyVR As clsVR
    Friend scnum As Integer

    Friend DBVersion_from_DB As Integer

    Friend gAdvancedEventEdit As Boolean
    Friend RM As HSResCode = Nothing

    Friend gLogThread As System.Threading.Thread

    Friend gHSPI As clsHSPI
    Friend gHSMedia As clsHSMedia
    Friend gPISC_Ref As SC_Main

    Friend DBLoaded As Boolean = False

    Friend gSpeech As clsSpeech

    Friend gEventThreadsLock As New Object
    Friend gEventThreads As New SortedList
    Friend SaveItemThread As System.Threading.Thread
    Friend gExePath As String = ""
    Friend myhs As New MYHS_Client

    Friend gPOPMail As clsPOPMail


    Friend gLogTempData As String
    Friend gSendEmail As SendMail

    Friend intMax As Integer
    Friend gBindIP As System.Net.IPAddress
    Friend gFTPError As String
    Friend Const MAX_SCRIPTS As Integer = 40
    ' Friend gDebug As Integer ' declared in Global_Vars.vb (most callers read it as Global_Vars.gDebug)
    ' Friend hsiface As hsapplication ' declared in Global_Vars.vb (most callers read it as Global_Vars.hsiface)

    Friend gSettingsINI As CiniFile
    ''' <summary>
    ''' An object the core holds until shutdown (ShutDownApp releases it); nothing sets it.
    ''' </summary>
    Friend cp As Object
    Friend gCategories As New clsCategoryManager

    ''' <summary>
    ''' These ports are variables rather than constants, so they can be changed at runtime. The
    ''' defaults are three consecutive ports from 10400.
    ''' </summary>
    Friend PLUGINAPI_PORT As Integer = 10400
    Friend SPEECH_PORT_DEFAULT As Integer = 10401
    Friend CLIENT_PORT_DEFAULT As Integer = 10402

    Friend gEventTriggerEvalQueue As New Concurrent.ConcurrentQueue(Of Classes.clsEventTriggerEval_BASE)
    Friend gEventTriggerEvalPriorityQueue As New Concurrent.ConcurrentQueue(Of Classes.clsEventTriggerEval_BASE)
    Friend gScrActiveLock As New Object
    ''' <summary>
    ''' An upper bound of 40 gives 41 slots, 0 to 40, one more than MAX_SCRIPTS.
    ''' </summary>
    Friend gScrActive(40) As String
    Friend gSpeakProxyCol As New SortedList

    Friend gStartupLog As Boolean = False
    ''' <summary>
    ''' This starts unsignalled, so waiters block until Set. After Set it stays signalled for every
    ''' later wait until Reset.
    ''' </summary>
    Friend gWaitAppStartingComplete As New System.Threading.ManualResetEvent(False)

    Friend gLastEventTriggered As String = ""
    Friend gLastEventTriggeredFull As String = ""
    ''' <summary>
    ''' Holds Date.MinValue until an event time is recorded.
    ''' </summary>
    Friend gLastEventTriggeredTime As Date = Date.MinValue
    Friend gPRELastEventTriggered As String = ""
    Friend gPRELastEventTriggeredTime As Date = Date.MinValue

    Friend HE2 As HSCompWebTable
    Friend CBObjList As New SortedList

    Friend ThreadCheckThread As System.Threading.Thread
    Friend CallBackProcThread As System.Threading.Thread
    Friend StatusChangeCBScriptThread As System.Threading.Thread

    Friend Structure StatusChangeItem
        Dim script As String
        Dim func As String
    End Structure
    Friend ASPHostsCache As ASPHost.ASPRuntimeHost


    Friend glastiplogin As String ' As String
    Friend gLastPage As String
    Friend gLcnt As Integer

    Friend gThisHostName As String

    Friend HTTPServerSSLThread As System.Threading.Thread
    Friend HTTPServerThread As System.Threading.Thread
    Friend UPNPThread As System.Threading.Thread


    Friend gTempEV As Classes.EventClass ' global variable to store EV info in that is passed to ThreadPool
    Friend gev As Classes.EventClass    ' global variable to get a handle on a specific event object
    Friend gdv As Classes.DeviceClass    ' global variable to get a handle on a specific device

    Friend gRemoteTimeout As Integer = 60 ' how long to send a bad pin during a Remote Access attempt before rejecting

    Friend Const DBVersion As Integer = 20130227 ' increment this number every time we change the format of the DB
    Friend HSDB As JsonDatabase
    Friend HSDBLog As AlvoTra.LogDatabase
    Friend HSDBEnergy As AlvoTra.EnergyDatabase
    <Serializable()> Friend Class SaveDBItem
        Friend Do_What As Classes.DBDoWhat
        Friend With_This As Object
        Friend ref As Integer
        Friend DBName As String = ""
        Friend CancelIgnore As Boolean = False  'Ignore all Queue cancelations
    End Class

    Friend Class hsSortedList
        Inherits SortedList
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Duplicate keys are dropped silently and the first value is kept, where the base
        ''' SortedList.Add would throw ArgumentException. A Nothing key still throws, from
        ''' ContainsKey.
        ''' </summary>
        Public Overrides Sub Add(key As Object, value As Object)
            If Not MyBase.ContainsKey(key) Then
                MyBase.Add(key, value)
            End If
        End Sub
    End Class

    Friend HST_Server As HSPI_HSTOUCH.HSTServer
    Friend gSpeakProxy As Boolean
    Friend gLastCPCAPI As HomeSeerAPI.CAPI.CAPIControl = Nothing
    Friend gLastCPTimeSpan As New TimeSpan(0)
    Friend gDVRef As Classes.DeviceClass = Nothing

    Friend gLastEmailReceived As String = ""

    ''' <summary>
    ''' A /24 mask is the default until another value is assigned.
    ''' </summary>
    Friend gHostSubnetMask As String = "255.255.255.0"
    ' Added Public Sets for these, to be used for rendering and to prevent inSync interim view of scratch values
    Friend gCatchingUp As Boolean
    Friend gStartingUp As Boolean

    Friend gcolNoLog As New Hashtable

    Friend GlobalSysVariables_Sync As SortedList

    Friend GlobalSysVariables As SortedList
    Friend gCookiePairs() As Pair
    Friend gLastScriptPath As String
    Friend gIEAppPath As String
    Friend gLastCPDisplayString As String
    Friend gLastCPMessage As String
    Friend gLastCPHost As String
    Friend gLastCPScript As String
    Friend gLastLoggedInUser As String
    Friend gCurrentUserObj As Users
    Friend gGuestUser As Users
    Friend gLastLoggedInRemoteIP As String
    Friend gHTTPServerRunning As Boolean

    Friend gSelectedGroup As String
    Friend gSelectedGroupWeb As String
    Friend gSelectedLocation2WebPrevPrev As String
    Friend gSelectedLocationWebPrevPrev As String
    Friend gSelectedLocation2WebPrev As String
    Friend gSelectedLocationWebPrev As String

    Friend gAdapterInfo As AdapterInfo
    Friend gHostIP As String
    Friend gHostAdapterIndex As Integer

    Friend CRYPTO_PW As String = "CRYPTO_PASSWORD_PLACEHOLDER"

    Friend gInShutDown As Boolean

    Friend gLogSystem As clsLogging

    Friend gStopFileLogging As Integer

    Friend gSunrise As String
    Friend gSunset As String
    Friend gSunriseDt As Date
    Friend gSunsetDt As Date
    Friend gTimeZone As String
    Friend gDaylightSavings As Boolean

    Friend gSolarNoon As Date  ' this is now only calculated once a day (at midnight) extra instances now use existing global Xnoon
    Friend gBrowserExec As String


    Friend TechAddress As Hashtable
    Friend TechAddress_Real As Hashtable
    Friend gAutomationEnginePaused As Boolean

    Friend gMailTrigger As Integer

    Friend Const TEMP_NO_ACTION As Integer = -99
    Friend Const TEMP_OFF As Integer = 0
    Friend Const TEMP_HEAT As Integer = 1
    Friend Const TEMP_COOL As Integer = 2
    Friend Const TEMP_AUTO As Integer = 3
    Friend Const TEMP_AUX As Integer = 4
    Friend Const TEMP_MODE_NONE As Integer = 5
    Friend Const TEMP_FAN_ON As Integer = 0
    Friend Const TEMP_FAN_AUTO As Integer = 1
    Friend Const TEMP_FAN_NONE As Integer = 2

    ' Constants for type 12 virtual triggers (voice commands)
    ' 90000 Is Reserved for 'Default Command' for this Controller and is followed by the individual controllers
    '       status virtual device settings.  Sub Type's 1-9 should be ON, OFF, etc.    99 should be a dim. 10-12 should be ON 2, OFF 2 etc.
    ' 90011 - 90030 Are followed by various sub types for 'In X Minutes' and 'For X minutes' commands
    ' 91000 - 91999 Are Reminders xxx = day of year (max 365), minute of day
    ' 92001 - 92999 Are for Events that take effect later Sub type = Event ID
    ' IDs 9990010 - 99999 are reserved for overrides/aliases and Speech Recognition Commands
    ' 94000 - 94999 are reserved for system commands.  Root to navigate around the PBX


    Friend Const DV_VC_BASE As Integer = 90000           ' base range
    Friend Const DV_VC_ON_OFF As Integer = 90000           ' base range
    Friend Const DV_VC_DIM As Integer = 90001           ' base range

    ' These are real time dynamic rules
    Friend Const DV_VC_IN_1 As Integer = 90011           ' base + IN_1
    Friend Const DV_VC_IN_2 As Integer = 90012           ' base + 2
    Friend Const DV_VC_IN_3 As Integer = 90013           ' base + 3

    Friend Const DV_VC_FOR_1 As Integer = 90021           ' base + for_1
    Friend Const DV_VC_FOR_2 As Integer = 90022           ' base + 2
    Friend Const DV_VC_FOR_3 As Integer = 90023           ' base + 3

    ' The next three are follow the command structure of ASSIT rules
    Friend Const DV_VC_DOW_1 As Integer = 90031           ' base + 31
    Friend Const DV_VC_DOW_2 As Integer = 90032           ' base + 2
    Friend Const DV_VC_DOW_3 As Integer = 90033           ' base + 3

    Friend Const DV_VC_CAL_1 As Integer = 90041           ' base + 41
    Friend Const DV_VC_CAL_2 As Integer = 90042           ' base + 2
    Friend Const DV_VC_CAL_3 As Integer = 90043           ' base + 3

    Friend Const DV_VC_ALL_1 As Integer = 90051           ' test everything if first condition met
    Friend Const DV_VC_ALL_1B As Integer = 90052           ' test if first condition in excute list
    Friend Const DV_VC_ALL_2 As Integer = 90053           ' test everything if second condition met
    Friend Const DV_VC_ALL_2B As Integer = 90054           ' test if second condition in excute list
    Friend Const DV_VC_ALL_12 As Integer = 90055           ' if both test triggers occur
    Friend Const DV_VC_ALL_12B As Integer = 90056           ' if both test triggers occur and they are in the execute list
    Friend Const DV_VC_ALL_21 As Integer = 90057           ' condition 2 must occur first
    Friend Const DV_VC_ALL_21B As Integer = 90058           ' condition 2 must occur first and they are in teh execute list


    Friend Const DV_VC_STAT_1 As Integer = 90061           ' get status of this device in seconds since value changed
    Friend Const DV_VC_STAT_2 As Integer = 90062           ' get last status value of device
    Friend Const DV_VC_STAT_3 As Integer = 90063           ' get current device value


    Friend Const VC_REMINDER_1 As Integer = 91000           ' base range
    Friend Const VC_REMINDER_2 As Integer = 91001           ' base range
    Friend Const VC_REMINDER_3 As Integer = 91002           ' base range
    Friend Const VC_REMINDER_4 As Integer = 91003           ' base range

    Friend Const VC_EVENT_1 As Integer = 92001           ' base range
    Friend Const VC_EVENT_2 As Integer = 92002           ' base range
    Friend Const VC_EVENT_3 As Integer = 92003           ' base range
    Friend Const VC_EVENT_4 As Integer = 92004           ' base range
    Friend Const VC_EVENT_5 As Integer = 92005           ' base range

    Friend Const VC_CANCEL_DV_1 As Integer = 93001           ' base range
    Friend Const VC_CANCEL_EV_1 As Integer = 93011           ' base range
    Friend Const VC_CANCEL_EV_2 As Integer = 93012           ' base range

    Friend Const VC_BASE As Integer = 99999           ' base range
    Friend Const VC_EXIT As Integer = 94000           ' base range
    Friend Const VC_YES As Integer = 94001           ' base range
    Friend Const VC_NO As Integer = 94002           ' base range
    Friend Const VC_ATTENTION As Integer = 94003           ' base range
    Friend Const VC_ATTENTION_plus As Integer = 94004           ' base range

    ''' <summary>
    ''' Codes from 100003 upward lie above the 90000-99999 band described above.
    ''' </summary>
    Friend Const VC_MESSAGES As Integer = 100003           ' base range
    Friend Const VC_HELP As Integer = 100004           ' base range
    ''' <summary>
    ''' This range holds 900 codes, 100100 to 100999 inclusive.
    ''' </summary>
    Friend Const VC_LEAVE_MESSAGE_START As Integer = 100100           ' base range
    Friend Const VC_LEAVE_MESSAGE_END As Integer = 100999           ' base range

    Friend Const VC_DIAL_START As Integer = 200000           ' base range
    Friend Const VC_DIAL_START2 As Integer = 201000           ' base range
    Friend Const VC_DIAL_START_B As Integer = 202000           ' base range
    Friend Const VC_DIAL_START_B2 As Integer = 203000           ' base range
    Friend Const VC_DIAL_START_C As Integer = 204000           ' base range
    Friend Const VC_DIAL_START_C2 As Integer = 205000           ' base range
    Friend Const VC_DIAL_END As Integer = 300000           ' base range

    ''' <summary>
    ''' These two codes lie inside the 200000-300000 dial range, so a range test from VC_DIAL_START
    ''' to VC_DIAL_END also matches them.
    ''' </summary>
    Friend Const VC_DIALRAW_START As Integer = 209990           ' base range
    Friend Const VC_DIALRAW_END As Integer = 209991           ' base range

    ''' <summary>
    ''' Each of the mailbox and script ranges holds 1000 codes, both ends inclusive.
    ''' </summary>
    Friend Const VC_MAILBOXES_START As Integer = 301000           ' base range
    Friend Const VC_MAILBOXES_END As Integer = 301999           ' base range

    Friend Const VC_FROM_SCRIPT As Integer = 401000           ' base range
    Friend Const VC_FROM_SCRIPT_END As Integer = 401999           ' base range

    ' Multi-Command Speech Event Triggering Codes are given a range of 10,000 codes stored one greater
    ' than the last code in the range (i.e. 410000 to 419999) serve as the last spoken codes that complete a trigger
    Friend Const VC_MULTI_EVENTS As Integer = 410000
    Friend Const VC_MULTI_EVENTS_END As Integer = 419999

    ''' <summary>
    ''' &amp;H100000 is already inside &amp;H1F0000, so the combined value is &amp;H1F0FFF
    ''' (2035711).
    ''' </summary>
    Friend Const PROCESS_ALL_ACCESS As Integer = &H1F0000 Or &H100000 Or &HFFF

    Private _UI_Sync_Table As Byte() = New Byte(99) {}
    Private _UI_Sync_Row As Byte() = New Byte(99) {}
    Private _UI_Sync_Column As Byte() = New Byte(15) {}

    ''' <summary>
    ''' Returns three strings of 100, 100 and 16 characters. Only when the square root of ptr is
    ''' exactly 5943 are they built from the three byte arrays. Any other argument, including a
    ''' negative one whose root is NaN, gets random characters of the same lengths, so a wrong
    ''' argument can't be told from the result by length.
    ''' </summary>
    Friend Function _UI_Sync_Array(ByVal ptr As Double) As String()
        Dim table As String()
        Dim root As Double
        Try
            root = Math.Sqrt(ptr)
        Catch ex As Exception
            root = 0
        End Try
        ' An exact floating-point comparison: only an argument whose root is exactly 5943 matches,
        ' and nothing close to it does.
        If root = 5943 Then
            Dim parts As String() = {"", "", ""}
            For i As Integer = 0 To 99
                ' Chr turns each byte into one character, so the array sizes fix the string
                ' lengths at 100, 100 and 16.
                parts(0) &= Convert.ToChar(Chr(_UI_Sync_Table(i)), en_US)
                parts(1) &= Convert.ToChar(Chr(_UI_Sync_Row(i)), en_US)
            Next
            For i As Integer = 0 To 15
                parts(2) &= Convert.ToChar(Chr(_UI_Sync_Column(i)), en_US)
            Next
            table = parts
        Else
            Dim partIndex As Integer = 0
            Dim count As Integer = 0
            Dim noise As String() = {"", "", ""}
            ' The seed is the time of day rounded to whole seconds (0 to 86400). Calls within the
            ' same rounded second therefore return identical noise.
            Dim rnd As New Random(Convert.ToInt32(Now.TimeOfDay.TotalSeconds))
            ' This builds 216 characters in all. Counts 0-99 fill part 0, 100-199 fill part 1 and
            ' 200-215 fill part 2, the same 100/100/16 split as the table branch. Random.Next
            ' excludes its upper bound, so character codes run from 1 to 126.
            For count = 0 To 215
                noise(partIndex) &= Chr(rnd.Next(1, 127))
                If count = 99 Then
                    partIndex += 1
                End If
                If count = 199 Then
                    partIndex += 1
                End If
            Next
            table = noise
        End If
        Return table
    End Function
    Public Structure _evitem
        Dim ev As Classes.EventClass
        Dim msg As String
    End Structure

    Friend Enum cFixSubnetEnums As Integer
        cSubNet_const = 0
        cNetworkPrefix_const = 1
    End Enum

    Friend gReminders As New SortedList
    Friend gRegConfLinks As New SortedList
    Friend gHelpLinks As New SortedList

    Friend gSessions As New SortedList

    Friend EventManager As New Classes.clsEventManager
    Friend gSelectors As New clsSelector

    Friend gJUIHTMLFeaturePages As New ConcurrentDictionary(Of String, List(Of String))


    Friend gJUISettingsPages As New ConcurrentDictionary(Of String, Dictionary(Of String, String))
    Friend gJUIFeaturePages As New ConcurrentDictionary(Of String, Dictionary(Of String, String))

    Friend gJUIDevicePages As New ConcurrentDictionary(Of String, JUIDevicePageDesc)


    Friend Class JUIDevicePageDesc
        Public id As String = ""
        Public pageID As String = ""
        Public pageName As String = ""
    End Class

    Friend WebUserInformation As New clsWebUserInformation
    Friend Class clsWebUserInformation
        Private usersByName As New SortedList
        ''' <summary>
        ''' The lookup key is trimmed and lower-cased, so " Bob" and "bob" share one entry. A name
        ''' that is Nothing, empty or all blanks returns Nothing and creates no entry. Any other
        ''' name gets an entry created on its first request, so Nothing is never returned for it.
        ''' </summary>
        Friend Function Data(UserName As String) As clsWebUserData
            If String.IsNullOrEmpty(UserName) Then Return Nothing
            If String.IsNullOrEmpty(UserName.Trim) Then Return Nothing
            If usersByName Is Nothing Then usersByName = New SortedList
            Dim d As clsWebUserData = Nothing
            If usersByName.ContainsKey(UserName.Trim.ToLower) = False Then
                ' The untrimmed name is passed here; the constructor trims and lower-cases it
                ' itself.
                d = New clsWebUserData(UserName)
                usersByName.Add(UserName.Trim.ToLower, d)
            Else
                d = DirectCast(usersByName(UserName.Trim.ToLower), clsWebUserData)
            End If
            Return d
        End Function
        Friend Class clsWebUserData
            Private mvarUser As String = ""
            Friend ActionModeAdvanced As Boolean = False
            Friend Sub New(UserName As String)
                ' A blank name throws here, which is why Data filters blank names out before
                ' constructing.
                If String.IsNullOrEmpty(UserName) Then Throw New Exception("Username must be provided when initializing this class.")
                If String.IsNullOrEmpty(UserName.Trim) Then Throw New Exception("Username must be provided when initializing this class.")
                mvarUser = UserName.Trim.ToLower
            End Sub
        End Class
    End Class

End Module


Module GMT_Time
    <StructLayout(LayoutKind.Sequential)> Private Structure SYSTEMTIME
        <VBFixedArray(2), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Dim wYear As Byte()
        <VBFixedArray(2), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Dim wMonth As Byte()
        <VBFixedArray(2), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Dim wDayOfWeek As Byte()
        <VBFixedArray(2), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Dim wDay As Byte()
        <VBFixedArray(2), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Dim wHour As Byte()
        <VBFixedArray(2), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Dim wMinute As Byte()
        <VBFixedArray(2), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Dim wSecond As Byte()
        <VBFixedArray(2), MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Dim wMilliseconds As Byte()

        Sub Initialize()
            ReDim wYear(2)
            ReDim wMonth(2)
            ReDim wDayOfWeek(2)
            ReDim wDay(2)
            ReDim wHour(2)
            ReDim wMinute(2)
            ReDim wSecond(2)
            ReDim wMilliseconds(2)
        End Sub
    End Structure
    <StructLayout(LayoutKind.Sequential)> Private Structure TIME_ZONE_INFORMATION
        ''' <summary>
        ''' Bias is in minutes, with UTC = local time + bias.
        ''' </summary>
        Dim bias As Integer
        <VBFixedArray(64), MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Dim StandardName As Byte()
        Dim StandardDate As SYSTEMTIME
        Dim StandardBias As Integer
        <VBFixedArray(64), MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Dim DaylightName As Byte() 'As String '[ 64 ];
        Dim DaylightDate As SYSTEMTIME
        Dim DaylightBias As Integer

        Sub Initialize()
            ReDim StandardName(64)
            StandardDate.Initialize()
            ReDim DaylightName(64)
            DaylightDate.Initialize()
        End Sub
    End Structure
    Private Const TIME_ZONE_ID_UNKNOWN As Int16 = 0

    Private Const TIME_ZONE_ID_STANDARD As Int16 = 1
    Private Const TIME_ZONE_ID_INVALID As Integer = -1
    Private Const TIME_ZONE_ID_DAYLIGHT As Int16 = 2

    Private Declare Function GetTimeZoneInformation Lib "kernel32" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer
    Public Function GetGMTTime(ByRef add_day As Boolean) As String
        Dim tempDate As Date
        Dim ReturnVal As Integer
        Dim tz As TIME_ZONE_INFORMATION = New TIME_ZONE_INFORMATION
        tz.Initialize()
        Dim tzname As String
        ' find position in DaylightName 
        Dim loc As Integer
        ' A return of 2 means daylight time is in effect and selects DaylightName. The values 0, 1
        ' and -1 all fall through to StandardName.
        ReturnVal = GetTimeZoneInformation(tz)
        If ReturnVal = TIME_ZONE_ID_DAYLIGHT Then
            ' The name buffers are decoded as UTF-16 over their full byte length, padding
            ' included.
            tzname = System.Text.Encoding.Unicode.GetString(tz.DaylightName, 0, tz.DaylightName.Length)
        Else
            tzname = System.Text.Encoding.Unicode.GetString(tz.StandardName, 0, tz.StandardName.Length)
        End If
        ' find position in StandardName
        loc = InStr(tzname, Chr(0))
        If loc > 0 Then
            tzname = Left(tzname, loc - 1)
        End If
        tempDate = Date.Now
        tempDate = tempDate.AddDays(1)
        ' One day is added to local time first, then the Win32 bias plus the daylight or standard
        ' bias in effect. For example, bias 300 (UTC-5) with daylight bias -60 shifts the time by
        ' 240 minutes, so 10:00 local today formats as 14:00:00 tomorrow, labelled GMT.
        Dim GMTDateTime As Date = tempDate.AddMinutes(tz.bias + If(ReturnVal = TIME_ZONE_ID_DAYLIGHT, tz.DaylightBias, tz.StandardBias))
        GetGMTTime = GMTDateTime.ToString("ddd, dd-MMM-yyyy HH:mm:ss ") & "GMT"

    End Function
    Public Function GetGMTTime2() As String
        ' Unlike GetGMTTime, this is the current moment in UTC, with no day added and no hour
        ' taken off.
        Dim strGMTdt As Date = Now.ToUniversalTime
        GetGMTTime2 = strGMTdt.ToString("ddd, dd-MMM-yyyy HH:mm:ss ") & "GMT"
    End Function
    Public Function CurrentTimeZone() As Integer
        Dim tz As System.TimeZone = System.TimeZone.CurrentTimeZone
        Dim ts As New TimeSpan
        ' The offset is in minutes, positive east of UTC, and includes daylight saving at the
        ' current moment. UTC-5 gives -300 in winter and -240 in summer, the opposite sign to the
        ' Win32 bias.
        ts = tz.GetUtcOffset(Now)
        CurrentTimeZone = Convert.ToInt32(ts.TotalMinutes)
    End Function
    Public Function CurrentDST() As Integer
        Dim tz As System.TimeZone = System.TimeZone.CurrentTimeZone
        ' Returns 1 or 0 rather than a Boolean, judged for the current moment only.
        If tz.IsDaylightSavingTime(Now) Then
            CurrentDST = 1
        Else
            CurrentDST = 0
        End If
    End Function
End Module

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class StateObject
    Public returnErrorCode As String = ""
    Public htmlpage As String = ""
    Public Link As String = ""
    Public MYHSClientID As Integer
    Public workSocket As System.Net.Sockets.Socket = Nothing  ' either the plain socket and the TCPCLIENT or the SSLStream are valid
    Public _tcpclientssl As System.Net.Sockets.TcpClient = Nothing
    Public _SSLStream As System.Net.Security.SslStream
    Public _IsSSL As Boolean
    Public _BytesBuffered As Integer
    ''' <summary>
    ''' A VB array bound is the upper index, so this buffer holds 8193 bytes.
    ''' </summary>
    Public buffer(8192) As Byte
    Public bytesRead As Integer
    Public index As Integer
    Public disconnect As Integer
    Public remoteip As String = ""
    Public content_type As String = ""
    Public redirect As String = ""
    Public end_processing As Boolean         ' if true, stop processing
    Public hdrs As New Collection
    Public post_data As New System.Text.StringBuilder
    Public post_array() As Byte = {}
    Public post_array_length As Integer
    Public post_len As Integer
    Public boundary As String = ""
    Public tPair() As Pair
    Public lPairs As Integer
    Public DevBookmark As Integer ' remembers index for query strings
    Public EvBookmark As Integer ' remembers index for query strings
    Public UserName As String = ""
    ''' <summary>
    ''' -1 has every bit set, so any And test against the USER_ flags is nonzero until real rights
    ''' are assigned.
    ''' </summary>
    Public UserRights As Integer = -1
    Public PreIndex As Integer = -1 ' used to hold the current continuous join pointer if the user wants to see all devices

    Public TotalBytes As Integer  ' used to determine what is left over during asynchronous processing
    Public file_index As Integer
    Public Shared file_index_counter As Integer
    ''' <summary>
    ''' Each new connection takes the next number from the shared counter. It then deletes any
    ''' leftover "temp\post&lt;n&gt;" file under gExePath with that number, so data from an earlier
    ''' run isn't read back as this request's post body. Any exception from the counter or the
    ''' delete is swallowed, and construction continues.
    ''' </summary>
    Public Sub New()
        Try
            file_index_counter += 1
            file_index = file_index_counter
            If IO.File.Exists(FixPath(Global_Vars2.gExePath & "\temp\post" & file_index.ToString)) Then IO.File.Delete(FixPath(Global_Vars2.gExePath & "\temp\post" & file_index.ToString))
        Catch ex As Exception
        End Try
    End Sub
End Class
