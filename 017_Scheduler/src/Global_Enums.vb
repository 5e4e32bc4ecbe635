' Holds the scheduler's shared numeric vocabulary: a condition-type bound, bit-flag enums,
' sequential-layout structures, and enums for device commands, conditions, events, database saves,
' phone actions and Z-Wave requests. Every enum member is an integer, either written out or
' counted up from the member before it, so renumbering one changes the meaning of any integer
' already stored or exchanged under that name. Several enums give a second name to an existing
' value, so both spellings compare equal. The flag enums dvMISC, HSDAY and HSEvent use one bit per
' member, so values combine with Or and are tested with And. Blocks under #If False are not
' compiled.
Imports System.Web.HttpUtility

Public Module Global_Enums

    ''' <summary>
    ''' Equals TYPE_DAY_OF_WEEK, the highest CONDITION_TYPE value, so the condition types run from 0
    ''' to 9 and a loop up to this bound covers all ten; a new condition type needs this raised with
    ''' it.
    ''' </summary>
    Public Const LAST_CONDITION_TYPE As Integer = 9

    <Serializable()> _
    Public Enum dvMISC

        PRESET_DIM = &H1        '0x00000001

        EXTENDED_DIM = &H2 ' 0x00000002

        SMART_LINC = &H4

        NO_LOG = &H8 '0x00000008

        STATUS_ONLY = &H10 '0x00000010

        HIDDEN = &H20 '0x00000020

        THERMOSTAT = &H40 '0x00000040

        INCLUDE_POWERFAIL = &H80 '0x00000080

        SHOW_VALUES = &H100 '0x00000100

        AUTO_VOICE_COMMAND = &H200 '0x00000200

        VOICE_COMMAND_CONFIRM = &H400 '0x00000400

        COMPOSE = &H800

        ZWAVE = &H1000

        DIRECT_DIM = &H2000 '0x00002000

        SETSTATUS_NOTIFY = &H4000 '0x00004000

        ''' <summary>
        ''' Without a suffix &amp;H8000 is an Integer literal, so this is 32768 and not a negative
        ''' Short.
        ''' </summary>
        SETVALUE_NOTIFY = &H8000 '0x00008000

        ON_OFF_ONLY = &H10000 '0x00010000

        NO_STATUS_TRIGGER = &H20000
        ZWAVE_CHILD = &H40000

        MISC_UNUSED_02 = &H80000
        MISC_UNUSED_03 = &H100000
        MISC_UNUSED_04 = &H200000
        MISC_UNUSED_05 = &H400000
        MISC_UNUSED_06 = &H800000
        ''' <summary>
        ''' Shares &amp;H100000 with MISC_UNUSED_03, and MISC_UNUSED_08 to _10 share their values
        ''' with _04 to _06, so an And test on one name also matches its twin and ToString may
        ''' return either name.
        ''' </summary>
        MISC_ZWAVE_MULTI_CHANNEL = &H100000
        MISC_UNUSED_08 = &H200000
        MISC_UNUSED_09 = &H400000
        MISC_UNUSED_10 = &H800000

        MISC_UNUSED_11 = &H1000000
        MISC_UNUSED_12 = &H2000000
        MISC_UNUSED_13 = &H4000000
        MISC_UNUSED_14 = &H8000000

        MISC_UNUSED_15 = &H10000000
        MISC_UNUSED_16 = &H20000000
        MISC_UNUSED_17 = &H40000000

    End Enum

#If False Then ' Out of the build: Classes.EventItem (built with its constructor in Trigger.vb) and Global_Vars2.SaveDBItem (Scheduler.vb, the save queue's item) are the copies in use.
    Public Class EventItem
        Public evref As Integer
        Public msg As String = ""
        Public t_time As Date
        Public host As String = ""
        Public voice_command As String = ""
        Public force_retrigger As Boolean
        Public event_name As String = ""

    End Class


    Public Class SaveDBItem
        Public SaveWhat As DBSaveWhat
        Public SaveThis As Object
        Public IsImportExport As Boolean
        Public ref As Integer
        Public DBName As String
        Public CancelIgnore As Boolean = False
    End Class
#End If

    ''' <summary>
    ''' Sequential layout keeps fields in their declared order when the structure is marshalled to
    ''' unmanaged code, so reordering fields changes the layout that code reads.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure CONTROL_PARMS
        Dim width As Integer
        Dim NoNewLine As Boolean
        Dim Visible As Boolean
        Dim caption As String
        Dim Multiline As Integer
        Dim password As Boolean
        Dim Sorted As Boolean
        Dim ListIndex As Integer
        Dim OnChange As Boolean
        Dim ExpandColumns As Integer
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Integer
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure VS_FIXEDFILEINFO
        Dim dwSignature As Int32
        Dim dwStrucVersion As Int32
        Dim dwFileVersionMSl As Int16
        Dim dwFileVersionMSh As Int16
        Dim dwFileVersionLSl As Int16
        Dim dwFileVersionLSh As Int16
        Dim dwProductVersionMSl As Int16
        Dim dwProductVersionMSh As Int16
        Dim dwProductVersionLSl As Int16
        Dim dwProductVersionLSh As Int16
        Dim dwFileFlagsMask As Int32
        Dim dwFileFlags As Int32
        Dim dwFileOS As Int32
        Dim dwFileType As Int32
        Dim dwFileSubtype As Int32
        Dim dwFileDateMS As Int32
        Dim dwFileDateLS As Int32
    End Structure

#If False Then ' Out of the build: Classes.TIME_ZONE_INFORMATION is the copy in use (Global_Utils.vb).
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure TIME_ZONE_INFORMATION
        Dim bias As Integer
        ''' <summary>
        ''' VBFixedArray(63) sets bounds 0 to 63, which is 64 bytes, but in a new structure the
        ''' array stays Nothing until Initialize runs its ReDim.
        ''' </summary>
        <VBFixedArray(63)> Public StandardName() As Byte
        Dim StandardDate As SYSTEMTIME
        Dim StandardBias As Integer
        <VBFixedArray(63)> Public DaylightName() As Byte
        Dim DaylightDate As SYSTEMTIME
        Dim DaylightBias As Integer

        Public Sub Initialize()
            ReDim StandardName(63)
            ReDim DaylightName(63)
        End Sub

    End Structure
#End If

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure SYSTEMTIME
        Dim wYear As Int16
        Dim wMonth As Int16
        ''' <summary>
        ''' Win32 counts wDayOfWeek from 0 for Sunday, whereas HSDAY below gives Monday the lowest
        ''' bit.
        ''' </summary>
        Dim wDayOfWeek As Int16
        Dim wDay As Int16
        Dim wHour As Int16
        Dim wMinute As Int16
        Dim wSecond As Int16
        Dim wMilliseconds As Int16
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure pair
        Dim Name As String
        Dim Value As String
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure x10type
        Dim Status As Integer
        Dim Changed As Boolean
        Dim Value As Integer

        Dim Str As String
        Dim InUse As Boolean
        Dim Last_Change As DateTime
        Dim DevObj As Classes.DeviceClass
    End Structure


#Region "Enums"

#Region "Device"
    Public Enum DEVICE_COMMAND
        All_Units_Off
        All_Lights_On
        UOn
        UOff
        UDim
        UBright
        All_Lights_Off
        Extended_Code
        Hail_Request
        HAil_Ack
        Preset_Dim1
        Preset_Dim2
        Ex_Data_Xfer
        Status_On
        Status_Off
        Status_Request
        Dim_To_Off
        No_Cmd
        ''' <summary>
        ''' No_Cmd already counts to 17, so Stat_Unknown is a second name for it, and the members
        ''' after it continue from 18 up to Value_Decrement at 24.
        ''' </summary>
        Stat_Unknown = 17
        Any_Cmd
        Value_Set
        Value_Increment
        Set_On
        Set_Off
        Set_Any
        Value_Decrement
        ''' <summary>
        ''' Tracks the last member (24), so a loop to this bound covers every command; a new command
        ''' placed after Value_Decrement needs this moved to it.
        ''' </summary>
        z_HIGHEST_ENUM = Value_Decrement
    End Enum


    Public Enum VALUE_CHANGE
        VALUE_EQUAL
        VALUE_NOT_EQUAL
        VALUE_GREATER
        VALUE_LESS
        VALUE_ANY
        VALUE_SET_TO
        VALUE_SET_TO_ANY
        VALUE_IN_RANGE
    End Enum

    ''' <summary>
    ''' Codes start at 1 and jump to 99 for clearing, so 0 names no request.
    ''' </summary>
    Public Enum DeviceList_Request
        Get_Enumerator = 1
        Add_Device = 2
        Delete_Device = 3
        ''' <summary>
        ''' An enumerator over the devices a user may see.
        ''' </summary>
        Get_Enumerator_User = 4
        z_Clear_Device_List = 99
    End Enum
#End Region

#Region "Condition"

    Public Enum CONDITION_TYPE
        TYPE_TIME = 0
        TYPE_DEVICE = 1
        TYPE_PLUGIN = 2
        TYPE_DATE = 3
        TYPE_D_W_LEFT = 4
        TYPE_DAYS_BETWEEN = 5
        TYPE_DAY_IS = 6
        TYPE_DAY_EVEN_ODD = 7
        TYPE_MOON_IS = 8
        TYPE_DAY_OF_WEEK = 9
        ' The names the older condition pages read.
        TYPE_DAYS_LEFT = TYPE_D_W_LEFT
        TYPE_WEEKDAYS_BETWEEN = TYPE_DAYS_BETWEEN
        TYPE_SPECIALDAY = TYPE_DAY_IS
        TYPE_EVEN_ODD = TYPE_DAY_EVEN_ODD
        TYPE_MOONPHASE = TYPE_MOON_IS
    End Enum

    Public Enum COND_DEVICE
        IS_ON
        IS_OFF
        HAS_BEEN_ON
        HAS_BEEN_OFF
        X10_ON
        X10_OFF
        X10_DIM
        X10_BRIGHT
        HAS_BEEN_ON_MORE
        HAS_BEEN_OFF_MORE
        ANY_CMD
        VALUE_EQUALS
        VALUE_NOTEQUAL
        VALUE_RANGE
        VALUE_AT_LEAST
        VALUE_EXACTLY
    End Enum

    Public Enum COND_DATE
        AT
        AFTER
        BEFORE
        ''' <summary>
        ''' Each later name reuses an earlier value: AT and EQUALTO are both 0, AFTER and
        ''' a_GREATERTHAN both 1, BEFORE and b_LESSTHAN both 2.
        ''' </summary>
        EQUALTO = AT
        a_GREATERTHAN = AFTER
        b_LESSTHAN = BEFORE
    End Enum

    Public Enum COND_TIME
        BEFORE_SUNSET
        AFTER_SUNSET
        BEFORE_SUNRISE
        AFTER_SUNRISE
        BEFORE_SUNSET_OFFSET
        AFTER_SUNSET_OFFSET
        BEFORE_SUNRISE_OFFSET
        AFTER_SUNRISE_OFFSET
        AT
        BEFORE
        AFTER
        DAY
        NIGHT
    End Enum

    Public Enum CD_DAYS_BETWEEN
        ''' <summary>
        ''' Starts at 1, so a field of this type left at its default 0 matches no member.
        ''' </summary>
        WEEKDAYS_BETWEEN = 1
        WEEKEND_DAYS_BETWEEN = 2
        WEEKEND_BETWEEN = WEEKEND_DAYS_BETWEEN
    End Enum

    Public Enum CD_DAY_EVENODD_TYPE
        MONTH_EVEN = 1
        MONTH_ODD = 2
        YEAR_EVEN = 3
        YEAR_ODD = 4
    End Enum

    Public Enum CD_DAY_EvenOdd
        Even = 0
        Odd = 1
    End Enum

    Public Enum CD_DAY_IS_TYPE
        FIRST = 1
        SECOND = 2
        THIRD = 3
        FOURTH = 4
        LAST = 5
        ''' <summary>
        ''' FIFTH is 6, above LAST at 5, so sorting these values numerically does not follow the
        ''' order of weeks in a month.
        ''' </summary>
        FIFTH = 6
    End Enum

    Public Enum CD_D_W_LEFT
        DAYS_LEFT_YEAR = 1
        DAYS_LEFT_MONTH = 2
        WEEKS_LEFT = 3
        DAY_OF_YEAR_IS = 4
        DAY_OF_MONTH_IS = 5
        WEEK_OF_YEAR_IS = 6
        DAYSLEFTYEAR = DAYS_LEFT_YEAR
        DAYSLEFTMONTH = DAYS_LEFT_MONTH
        WEEKSLEFTMONTH = WEEKS_LEFT
        DAYOFYEAR = DAY_OF_YEAR_IS
        DAYOFMONTH = DAY_OF_MONTH_IS
        WEEKOFYEAR = WEEK_OF_YEAR_IS
    End Enum

    Public Enum CD_MOON
        ''' <summary>
        ''' The phases are numbered 1 to 8 in the order listed, and d_FULL and h_NEW are second
        ''' names for 4 and 8.
        ''' </summary>
        a_WANING_CRESCENT = 1
        b_LAST_QUARTER = 2
        c_WANING_GIBBOUS = 3
        d_FULL_MOON = 4
        e_WAXING_GIBBOUS = 5
        f_FIRST_QUARTER = 6
        g_WAXING_CRESCENT = 7
        h_NEW_MOON = 8
        d_FULL = d_FULL_MOON
        h_NEW = h_NEW_MOON
    End Enum

    Public Enum HSDAY
        ''' <summary>
        ''' One bit per day from Monday at 1 to Sunday at 64, so a set of days is the Or of its
        ''' bits: Weekdays is 1+2+4+8+16 = 31, Weekends 32+64 = 96, All_Days 127. System.DayOfWeek
        ''' differs, with Sunday at 0 and Monday at 1.
        ''' </summary>
        Monday = 1
        Tuesday = 2
        Wednesday = 4
        Thursday = 8
        Friday = 16
        Saturday = 32
        Sunday = 64
        All_Days = 127
        Weekends = 96
        Weekdays = 31
    End Enum


#End Region

#Region "Trigger"
#If False Then ' Out of the build: the event engine's TRIGGER_TYPE is Classes.TRIGGER_TYPE (Classes/EventEnums.vb).
    Public Enum TRIGGER_TYPE
        TYPE_TIME
        TYPE_SUNRISE
        TYPE_SUNSET
        TYPE_X10
        TYPE_CONDITION
        TYPE_POP_MAIL
        TYPE_RECURRING
        TYPE_MANUAL
        TYPE_IRMATCH
        TYPE_SECURITY
        TYPE_PHONE
        TYPE_STATUS_CHANGE
        TYPE_VALUE_CHANGE
        TYPE_PLUGIN
        TYPE_MANUAL_WCOND


    End Enum
#End If

#End Region

#Region "Events and Configuration"

    <Serializable()> _
    Public Enum HSEvent
        ''' <summary>
        ''' Powers of two, so event kinds combine into one mask; 4096 to 16384 have no member and
        ''' GENERIC takes 32768.
        ''' </summary>
        X10 = 1
        LOG = 2
        STATUS_CHANGE = 4
        AUDIO = 8
        X10_TRANSMIT = 16
        CONFIG_CHANGE = 32
        STRING_CHANGE = 64
        SPEAKER_CONNECT = 128
        CALLER_ID = 256
        ZWAVE = 512
        VALUE_CHANGE = 1024
        STATUS_ONLY_CHANGE = 2048
        GENERIC = 32768
    End Enum

#If False Then ' Out of the build: ConfigChangeType and Delete_Add_Change are Classes.ConfigChangeType and Classes.Delete_Add_Change (Classes/EventEnums.vb), the names most callers use.
    Public Enum ConfigChangeType
        change_device = 0
        change_event = 1
    End Enum

    Public Enum Delete_Add_Change
        Unknown = 0
        Add = 1
        Delete = 2
        Change = 3
    End Enum
#End If

    Public Enum DBSaveWhat
        ''' <summary>
        ''' Everything is 0, which is also the value an unset field of this type holds.
        ''' </summary>
        Everything = 0
        Devices = 1
        Events = 2
        TVTimers = 3
        DeleteEvent = 4
        DeleteDevice = 5
        DeleteEventActions = 6
        ZWScenes = 7
        DeleteZWScene = 8
    End Enum

    Public Enum EventList_Request
        ''' <summary>
        ''' No member has the value 4, so the codes jump from 3 to 5.
        ''' </summary>
        Get_Enumerator = 1
        Get_Event_By_Name = 2
        Get_Event_By_GroupAndName = 3
        Add_Event = 5
        Delete_Event_ByRef = 6
        Delete_Event_ByName = 7
        z_Clear_Event_List = 8
    End Enum

    Public Enum PH_ACTION
        RINGS_E = 1
        RINGS = 2
        RINGS_LINE = 3
        GREETING_E = 4
        GREETING = 5
        DIAL_E = 6
        DIAL = 7
        SPEAK = 8
        DIAL_LINE = 9
        RING_E = 10
        RING_MAX_TIME = 11
        RING_SPEAK = 12
        RING_ON = 13
        RING_OFF = 14
    End Enum

    Public Enum Reminder_Type
        Speaker = 1
        Phone = 2
        Email = 3
    End Enum

#End Region

#End Region

#Region "ZWave"

    Public Enum ZWave_Scene_Type
        NotAScene
        Manual
        SavedHSDevice
        Aspire
        Standalone
    End Enum

    Public Enum ZWaveActions
        ''' <summary>
        ''' The node queries and programming requests run from 1 to 13, while the two general
        ''' association requests sit apart at 101 and 102.
        ''' </summary>
        Add_HomeSeer_Association = 1
        Remove_HomeSeer_Association = 2
        Get_Node_Name = 3
        Program_Node_Name = 4
        Get_Node_Location = 5
        Program_Node_Location = 6
        Get_Classes = 7
        Get_Level = 8
        Get_Protection = 9
        Get_Indicator = 10
        Get_Alarm = 11
        Get_Association = 12
        Get_Version = 13
        Add_Association = 101
        Remove_Association = 102
    End Enum

    Public Enum ZWave_EventAction_Type
        ''' <summary>
        ''' Network-wide and node actions run from 1 to 7, with a separate block from 100 to 103.
        ''' </summary>
        ZW_All_On = 1
        ZW_All_Off = 2
        ZW_Scene_On = 3
        ZW_Scene_Off = 4
        ZW_Protection = 5
        ZW_PollNode = 6
        ZW_Reset_Meter = 7
        ZW_LED_On = 100
        ZW_LED_Off = 101
        ZW_Panic_Mode_On = 102
        ZW_Panic_Mode_Off = 103
    End Enum

    Public Enum ZWave_Neighbor_Rating
        ''' <summary>
        ''' Ordered by quality, so a numeric comparison ranks ratings, with Unknown at 0 below Poor.
        ''' </summary>
        Unknown = 0
        Poor = 1
        Acceptable = 2
        Excellent = 3
    End Enum

#End Region

End Module
