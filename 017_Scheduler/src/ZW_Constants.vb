''' <summary>
''' Collects the byte values this program uses to build and read serial frames for a Z-Wave
''' controller: frame and message type bytes, function ids, callback and status codes, command class
''' and command ids, device classes and bit masks. Most members are plain constants or enums.
''' Several enums give one number more than one name, so code that compares values matches any alias
''' of that number. A few members hold logic. ValidNode and InvalidNode bound node ids to 1 through
''' 232, and Get_Climate_Control_Setback_State turns a setback byte into display text.
''' ZW_CLASS_METER_SUPPORTED decodes a meter supported report once its Populate setter is given the
''' frame bytes, then answers per-scale queries, and ZWSensor_PrecisionScaleSize packs and unpacks
''' the precision, scale and size byte.
''' </summary>
Public Module ZW_Constants
    'from SerialAPI.h
    '/* Definitions for valid frame types (byteFrameType) */
    Public Const SOF As Byte = &H1
    ''' <summary>
    ''' Along with SOF, these are the frame type bytes. SOF opens a data frame that carries a length
    ''' and payload, while ACK, NAK and CAN arrive as single bytes. A reader therefore checks the
    ''' first byte against these four before it expects any more bytes.
    ''' </summary>
    Public Const ACK As Byte = &H6
    Public Const NAK As Byte = &H15
    Public Const CAN As Byte = &H18
    '/* Definitions for valid message types (byteMessageType) */
    Public Const REQUEST As Byte = &H0
    ''' <summary>
    ''' Message type byte inside a data frame: REQUEST is 0 and RESPONSE is 1, so the two are told
    ''' apart by this one byte alone.
    ''' </summary>
    Public Const RESPONSE As Byte = &H1

    ''' <summary>
    ''' These two values are distinct single bits (&amp;H20 and &amp;H40), so each can be tested or
    ''' combined with And and Or on one byte without touching the other.
    ''' </summary>
    Public Const ZW_NODEINFO_FREQ_LISTENING_MODE_250ms As Byte = &H20
    Public Const ZW_NODEINFO_FREQ_LISTENING_MODE_1000ms As Byte = &H40

    '/****************************************************************************/
    '/*                   GET_INIT_DATA CAPABILITIES                             */
    '/****************************************************************************/
    Public Const GET_INIT_DATA_FLAG_SLAVE_API As Byte = &H1
    ''' <summary>
    ''' Capability bits of the init data reply, each tested with And against the capabilities byte.
    ''' For example, a byte of &amp;H0A has TIMER_SUPPORT (&amp;H2) and IS_SUC (&amp;H8) set and
    ''' SLAVE_API (&amp;H1) clear.
    ''' </summary>
    Public Const GET_INIT_DATA_FLAG_TIMER_SUPPORT As Byte = &H2
    Public Const GET_INIT_DATA_FLAG_CONTROLLER_STATUS As Byte = &H4
    ''' <summary>
    ''' SECONDARY_CTRL uses the same bit as CONTROLLER_STATUS, so for any given byte a test on
    ''' either name gives the same answer.
    ''' </summary>
    Public Const GET_INIT_DATA_FLAG_SECONDARY_CTRL As Byte = &H4
    Public Const GET_INIT_DATA_FLAG_IS_SUC As Byte = &H8

    ''' <summary>
    ''' On and off level bytes. They equal BASIC_ON and BASIC_OFF in ZW_CLASS_BASIC, so the two can
    ''' be used in place of each other.
    ''' </summary>
    Public Const SWITCHED_ON As Byte = &HFF
    Public Const SWITCHED_OFF As Byte = &H0

#Region "Validation Routines"
    ''' <summary>
    ''' Accepts node ids 1 through 232 inclusive. Zero and negative ids fail the first test and 233
    ''' and up fail the second, so 1 and 232 both return True.
    ''' </summary>
    Public Function ValidNode(ByVal NodeID As Integer) As Boolean
        If NodeID < 1 Then Return False
        If NodeID > 232 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Exact negation of ValidNode over the same bounds, so for any id exactly one of the two
    ''' returns True. For example, 0 and 233 give True here and 5 gives False. If the bounds change,
    ''' both functions need the same edit or they will disagree.
    ''' </summary>
    Public Function InvalidNode(ByVal NodeID As Integer) As Boolean
        If NodeID < 1 Then Return True
        If NodeID > 232 Then Return True
        Return False
    End Function
#End Region


    ''' <summary>
    ''' Values run 0, 1, 2 in declaration order. The later names are aliases, so a value of 1
    ''' matches both ExtASCII and Numeric, and 2 matches both UTF16 and Unicode.
    ''' </summary>
    Public Enum ZW_Char_Presentation
        ASCII
        ExtASCII
        UTF16
        Numeric = ExtASCII : Unicode = UTF16 ' the names the node-naming report reads (clsZwave.DeviceSettings)
    End Enum

#Region "Z-Wave Display Usages"
    ''' <summary>
    ''' Pairs a schedule state with setback text. Fields declared with Dim inside a Structure are
    ''' Public, so callers read and write both directly.
    ''' </summary>
    <Serializable()> _
    Public Structure ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        Dim State As ZW_CLASS_CLIMATE_CONTROL_SCHEDULE_State
        Dim Setback As String
    End Structure
    ''' <summary>
    ''' Maps one setback byte to text. 0 is off, 1 to 120 are positive tenths of a degree, and 121
    ''' and 122 are the two named modes. 123 to 127 are reserved or unused, and 128 to 255 are
    ''' negative tenths read as a signed byte.
    ''' </summary>
    Public Function Get_Climate_Control_Setback_State(ByVal State As Byte) As String
        ' The byte is copied into a signed Short for the arithmetic below, while the Select still
        ' tests the original byte.
        Dim value As Short = State
        Select Case State
            Case 0
                Return "Setback Off"
            Case 1 To 120
                ' Division by 10 gives a Double, so State 5 yields "Setback 0.5 Degrees" and 120
                ' yields "Setback 12 Degrees". ToString follows the current culture, so the
                ' decimal separator can differ by locale.
                Return "Setback " & (value / 10).ToString & " Degrees"
            Case 121
                Return "Frost Protection"
            Case 122
                Return "Energy Saving Mode"
            Case 123 To 126
                Return "Reserved State Value"
            Case 127
                Return "Unused State Value"
            Case 128 To 255
                ' Two's complement reading of the byte. State 250 gives 250 - 256 = -6, then -0.6,
                ' so the text is "Setback -0.6 Degrees". State 128 gives -12.8, the lowest setback
                ' this branch can produce.
                Return "Setback " & ((value - 256) / 10).ToString & " Degrees"
            Case Else
                Return "Unknown - Error"
        End Select
    End Function

#End Region

#Region "Z-Wave Constants"
#Region "SDK"
    <Serializable()> _
    Public Enum Replicate_Mode_Values
        LEARN_MODE_OFF = 0                       '/* Default value used if learn mode not set before */
        LEARN_MODE_ON = 1
    End Enum

    ''' <summary>
    ''' The three exclude modes are 0, 1 and 2, and INCLUDE_ALL is &amp;HFF. They are compared as
    ''' whole values, not as bits.
    ''' </summary>
    <Serializable()> _
    Public Enum ALL_SWITCH_MODES

        '/*The following modes is listed for controlling devices through command classes.   */
        EXCLUDE_FROM_OFF = &H0
        EXCLUDE_FROM_ON = &H1
        EXCLUDE_FROM_ALL = &H2
        INCLUDE_ALL = &HFF
    End Enum

    ''' <summary>
    ''' Result codes for a return route step. Values 1 to 5 cover route outcomes, &amp;H8 and
    ''' &amp;H9 cover request and controller errors, and &amp;H63 marks an unknown result. Unlike
    ''' RNNU_ARR_Returns, this enum has no member for 6 or 7.
    ''' </summary>
    <Serializable()> _
    Public Enum ARR_Returns
        Successful = &H1
        ARR_Error = &H2
        ARR_NoRoute = &H3           '/*"Assign Route" triggered--This module SHOULD NOT report this as an error. Upper modules should.*/
        ARR_Not_Done = &H4
        ARR_Not_Applicable = &H5
        Invalid_Environment = &H8
        Controller_No_Function = &H9
        Unknown = &H63
    End Enum

    ''' <summary>
    ''' Combined result of a neighbor update followed by a return route step, where each base name
    ''' states both halves. For example, &amp;H2 means the update succeeded but the route step
    ''' failed, and &amp;H4 means the update never started. Every number from 1 to 9 is used, plus
    ''' &amp;H63.
    ''' </summary>
    <Serializable()> _
    Public Enum RNNU_ARR_Returns
        Successful = &H1
        RNNU_Success_ARR_Error = &H2
        RNNU_Success_ARR_NoRoute = &H3          '/*"Assign Route" triggered--This module SHOULD NOT report this as an error.    Upper modules should. */
        RNNU_Success_ARR_Not_Applicable = &H5

        '/* Error: The following two situations exist, but tracking them is NOT in this version of this webserver.*/
        '/* A START was successful, Routing updates were performed so the webserver triggers a STOP but a WRONG response is sent back*/
        '/*  An ERROR in the Routing portion of this module does NOT report an error back to the webserver.*/
        RNNU_NoStart_ARR_Not_Done = &H4
        RNNU_Error_ARR_Not_Done = &H6
        RNNU_Success_ARR_Not_Done = &H7

        '/*This error is caused by an INVALID REQUEST to the Active Z-Wave Libraray */
        Invalid_Environment = &H8
        Controller_No_Function = &H9
        Unknown = &H63
        ' The names the optimize callers read for the same outcomes (clsZwave.Health/ControllerAudit/QueuedNetwork/OptimizeAll, Web_UI_Devices.DevicePost):
        GoodResult = Successful : Optimization_Completed_Successfully = Successful : OptimizedSUCRT = Successful : Completed_OK = Successful : COMMAND_COMPLETE_UPDATE_DONE = Successful
        AddReturnRoute_Error = RNNU_Success_ARR_Error : ZW_SUC_EXEC_FAILED_ADD_ROUTE_FAILURE = RNNU_Success_ARR_Error : OptimizedFailed = RNNU_Success_ARR_Error : Completed_NoACK = RNNU_Success_ARR_Error : COMMAND_COMPLETE_CONTROLLER_CHANGE = RNNU_Success_ARR_Error
        No_Return_Route = RNNU_Success_ARR_NoRoute : ZW_SUC_EXEC_SUCCEEDED_ADD_ROUTE_NO_ROUTE_AVAIL = RNNU_Success_ARR_NoRoute : OptimizedNoRt = RNNU_Success_ARR_NoRoute : Completed_NoROUTE = RNNU_Success_ARR_NoRoute : COMMAND_COMPLETE_NO_INFO = RNNU_Success_ARR_NoRoute
        RNNU_Fail = RNNU_NoStart_ARR_Not_Done : NONZERO_LVL_STR_12_NODE_UNREACHABLE_OR_STARTZERO = RNNU_NoStart_ARR_Not_Done : NoresponseToOptimize = RNNU_NoStart_ARR_Not_Done
        AddReturnRoute_Not_Applicable = RNNU_Success_ARR_Not_Applicable : ZW_SUC_EXEC_SUCCEEDED_ADD_ROUTE_NA = RNNU_Success_ARR_Not_Applicable : AlreadyOptimized = RNNU_Success_ARR_Not_Applicable : Completed_RegularUsed = RNNU_Success_ARR_Not_Applicable : COMMAND_COMPLETE_SUC_ID_FAILED = RNNU_Success_ARR_Not_Applicable
        AddReturnRoute_Fail = RNNU_Error_ARR_Not_Done : NONZERO_LVL_STR_11_ERR_ZOBJ_NULL_OR_PT_NODE_ID_INVALID_ = RNNU_Error_ARR_Not_Done : EROptimizeFailed = RNNU_Error_ARR_Not_Done
        Skip_ARR = RNNU_Success_ARR_Not_Done : Optimization_Completed_Add_Return_Route_Not_Done = RNNU_Success_ARR_Not_Done : OptimizedNotAttempted = RNNU_Success_ARR_Not_Done : NWUP_Completed = RNNU_Success_ARR_Not_Done : COMMAND_COMPLETE_NOT_IDLE = RNNU_Success_ARR_Not_Done
        ''' <summary>
        ''' The error codes get aliases too. For example, CantOptimizeaController, ARR_Aborted and
        ''' Controller_No_Function are all &amp;H9, so a check against any one of them accepts the
        ''' others.
        ''' </summary>
        EnvironmentError = Invalid_Environment : ARR_Aborted = Controller_No_Function : Controller_Optimization_Not_Done = Controller_No_Function : CantOptimizeaController = Controller_No_Function
    End Enum

    ''' <summary>
    ''' Function id byte of a serial frame, which selects the command. A reply to a request carries
    ''' the same id, so readers dispatch incoming frames on this value.
    ''' </summary>
    <Serializable()> _
    Public Enum FUNC_ID
        FUNC_ID_SERIAL_API_GET_INIT_DATA = &H2
        FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION = &H3
        FUNC_ID_APPLICATION_COMMAND_HANDLER = &H4
        FUNC_ID_ZW_GET_CONTROLLER_CAPABILITIES = &H5
        FUNC_ID_SERIAL_API_SET_TIMEOUTS = &H6
        FUNC_ID_SERIAL_API_GET_CAPABILITIES = &H7
        FUNC_ID_SERIAL_API_SOFT_RESET = &H8
        FUNC_ID_ZW_SET_RF_RECEIVE_MODE = &H10
        FUNC_ID_ZW_SET_SLEEP_MODE = &H11
        FUNC_ID_ZW_SEND_NODE_INFORMATION = &H12
        FUNC_ID_ZW_SEND_DATA = &H13
        FUNC_ID_ZW_SEND_DATA_MULTI = &H14
        FUNC_ID_ZW_GET_VERSION = &H15
        FUNC_ID_ZW_SEND_DATA_ABORT = &H16
        FUNC_ID_ZW_RF_POWER_LEVEL_SET = &H17
        FUNC_ID_ZW_SEND_DATA_META = &H18
        FUNC_ID_ZW_RESERVED_SD = &H19
        FUNC_ID_ZW_RESERVED_SDM = &H1A
        FUNC_ID_ZW_RESERVED_SRI = &H1B
        FUNC_ID_ZW_GET_RANDOM = &H1C
        FUNC_ID_MEMORY_GET_ID = &H20
        FUNC_ID_MEMORY_GET_BYTE = &H21
        FUNC_ID_MEMORY_PUT_BYTE = &H22
        FUNC_ID_MEMORY_GET_BUFFER = &H23
        FUNC_ID_MEMORY_PUT_BUFFER = &H24
        FUNC_ID_SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET = &H25
        FUNC_ID_CLOCK_SET = &H30
        FUNC_ID_CLOCK_GET = &H31
        FUNC_ID_CLOCK_CMP = &H32
        FUNC_ID_RTC_TIMER_CREATE = &H33
        FUNC_ID_RTC_TIMER_READ = &H34
        FUNC_ID_RTC_TIMER_DELETE = &H35
        FUNC_ID_RTC_TIMER_CALL = &H36
        FUNC_ID_ZW_SET_LEARN_NODE_STATE = &H40
        FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO = &H41
        FUNC_ID_ZW_SET_DEFAULT = &H42
        FUNC_ID_ZW_NEW_CONTROLLER = &H43
        FUNC_ID_ZW_REPLICATION_COMMAND_COMPLETE = &H44
        FUNC_ID_ZW_REPLICATION_SEND_DATA = &H45
        FUNC_ID_ZW_ASSIGN_RETURN_ROUTE = &H46
        FUNC_ID_ZW_DELETE_RETURN_ROUTE = &H47
        FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE = &H48
        FUNC_ID_ZW_APPLICATION_UPDATE = &H49
        ''' <summary>
        ''' APPLICATION_UPDATE and APPLICATION_CONTROLLER_UPDATE share &amp;H49, so either name
        ''' matches the same incoming frame.
        ''' </summary>
        FUNC_ID_ZW_APPLICATION_CONTROLLER_UPDATE = &H49
        FUNC_ID_ZW_ADD_NODE_TO_NETWORK = &H4A
        FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK = &H4B
        FUNC_ID_ZW_CREATE_NEW_PRIMARY = &H4C
        FUNC_ID_ZW_CONTROLLER_CHANGE = &H4D
        FUNC_ID_ZW_RESERVED_FN = &H4E
        FUNC_ID_ZW_RESERVED_AR = &H4F
        FUNC_ID_ZW_REQUEST_NODE_INFO = &H60
        FUNC_ID_ZW_REMOVE_FAILED_NODE_ID = &H61
        FUNC_ID_ZW_IS_FAILED_NODE_ID = &H62
        FUNC_ID_ZW_REPLACE_FAILED_NODE = &H63
        FUNC_ID_ZW_SET_LEARN_MODE = &H50
        FUNC_ID_ZW_ASSIGN_SUC_RETURN_ROUTE = &H51
        FUNC_ID_ZW_ENABLE_SUC = &H52
        FUNC_ID_ZW_REQUEST_NETWORK_UPDATE = &H53
        FUNC_ID_ZW_SET_SUC_NODE_ID = &H54
        FUNC_ID_ZW_DELETE_SUC_RETURN_ROUTE = &H55
        FUNC_ID_ZW_GET_SUC_NODE_ID = &H56
        FUNC_ID_ZW_SEND_SUC_ID = &H57
        FUNC_ID_ZW_RESERVED_ASR = &H58
        FUNC_ID_ZW_REDISCOVERY_NEEDED = &H59
        FUNC_ID_TIMER_START = &H70
        FUNC_ID_TIMER_RESTART = &H71
        FUNC_ID_TIMER_CANCEL = &H72
        FUNC_ID_TIMER_CALL = &H73
        FUNC_ID_GET_ROUTING_TABLE_LINE = &H80
        FUNC_ID_GET_TX_COUNTER = &H81
        FUNC_ID_RESET_TX_COUNTER = &H82
        FUNC_ID_STORE_NODEINFO = &H83
        FUNC_ID_STORE_HOMEID = &H84
        FUNC_ID_LOCK_ROUTE_RESPONSE = &H90
        FUNC_ID_SERIAL_API_APPL_SLAVE_NODE_INFORMATION = &HA0
        FUNC_ID_APPLICATION_SLAVE_COMMAND_HANDLER = &HA1
        FUNC_ID_ZW_SEND_SLAVE_NODE_INFORMATION = &HA2
        FUNC_ID_ZW_SEND_SLAVE_DATA = &HA3
        FUNC_ID_ZW_SET_SLAVE_LEARN_MODE = &HA4
        FUNC_ID_ZW_GET_VIRTUAL_NODES = &HA5
        FUNC_ID_ZW_IS_VIRTUAL_NODE = &HA6
        FUNC_ID_ZW_RESERVED_SSD = &HA7
        FUNC_ID_PWR_SETSTOPMODE = &HB0
        FUNC_ID_PWR_CLK_PD = &HB1
        FUNC_ID_PWR_CLK_PUP = &HB2
        FUNC_ID_PWR_SELECT_CLK = &HB3
        FUNC_ID_ZW_SET_WUT_TIMEOUT = &HB4
        FUNC_ID_ZW_IS_WUT_KICKED = &HB5
        FUNC_ID_ZW_WATCHDOG_ENABLE = &HB6
        FUNC_ID_ZW_WATCHDOG_DISABLE = &HB7
        FUNC_ID_ZW_WATCHDOG_KICK = &HB8
        FUNC_ID_ZW_SET_EXT_INT_LEVEL = &HB9
        FUNC_ID_ZW_RF_POWER_LEVEL_GET = &HBA
        FUNC_ID_ZW_GET_NEIGHBOR_COUNT = &HBB
        FUNC_ID_ZW_ARE_NODES_NEIGHBOURS = &HBC
        FUNC_ID_ZW_TYPE_LIBRARY = &HBD
        FUNC_ID_ZW_SEND_TEST_FRAME = &HBE
        FUNC_ID_ZW_GET_PROTOCOL_STATUS = &HBF
        FUNC_ID_ZW_SET_PROMISCUOUS_MODE = &HD0
        ''' <summary>
        ''' &amp;HF0 through &amp;HFE are fifteen consecutive proprietary ids. &amp;HFF, the last
        ''' byte value, is kept for an unknown function.
        ''' </summary>
        FUNC_ID_PROPRIETARY_0 = &HF0
        FUNC_ID_PROPRIETARY_1 = &HF1
        FUNC_ID_PROPRIETARY_2 = &HF2
        FUNC_ID_PROPRIETARY_3 = &HF3
        FUNC_ID_PROPRIETARY_4 = &HF4
        FUNC_ID_PROPRIETARY_5 = &HF5
        FUNC_ID_PROPRIETARY_6 = &HF6
        FUNC_ID_PROPRIETARY_7 = &HF7
        FUNC_ID_PROPRIETARY_8 = &HF8
        FUNC_ID_PROPRIETARY_9 = &HF9
        FUNC_ID_PROPRIETARY_A = &HFA
        FUNC_ID_PROPRIETARY_B = &HFB
        FUNC_ID_PROPRIETARY_C = &HFC
        FUNC_ID_PROPRIETARY_D = &HFD
        FUNC_ID_PROPRIETARY_E = &HFE
        FUNC_ID_UNKNOWN = &HFF
    End Enum

    ''' <summary>
    ''' Numbered 1 through 8 with no member for zero, so a default Integer value of 0 matches no
    ''' name here.
    ''' </summary>
    Public Enum ZW_Controller_Types
        ZW_LIB_CONTROLLER_STATIC = 1
        ZW_LIB_CONTROLLER = 2
        ZW_LIB_SLAVE_ENHANCED = 3
        ZW_LIB_SLAVE = 4
        ZW_LIB_INSTALLER = 5
        ZW_LIB_SLAVE_ROUTING = 6
        ZW_LIB_CONTROLLER_BRIDGE = 7
        ZW_LIB_DUT = 8
    End Enum


    '/****************************************************************************/
    '/*                  SERIAL API COMMAND STATES                               */
    '/****************************************************************************/

    Public Enum CB_SetLearnMode
        ''' <summary>
        ''' LEARN_MODE_DELETED uses the high bit (&amp;H80), apart from the small status numbers 1,
        ''' 6 and 7, so it cannot be mistaken for one of them.
        ''' </summary>
        LEARN_MODE_STARTED = &H1
        LEARN_MODE_DONE = &H6
        LEARN_MODE_FAILED = &H7
        LEARN_MODE_DELETED = &H80
    End Enum


    '/****************************************************************************/
    '/*                  MODE DEFINES                                            */
    '/****************************************************************************/
    Public Enum MD_GetRoutingInfo

        ''' <summary>
        ''' Option bits for reading a routing table line. They are single bits 1, 2 and 4 and
        ''' combine with Or; for example, REMOVE_BAD Or REMOVE_9600 gives 5.
        ''' </summary>
        GET_ROUTING_INFO_REMOVE_BAD = &H1
        GET_ROUTING_INFO_REMOVE_NON_REPS = &H2
        GET_ROUTING_INFO_REMOVE_9600 = &H4

    End Enum

    Public Enum RT_GetNeighborCount
        ''' <summary>
        ''' Error values returned in place of a count. Node ids stop at 232, so a real neighbor
        ''' count stays below these two codes, and a reader can test for them before using the byte
        ''' as a count.
        ''' </summary>
        NEIGHBORS_ID_INVALID = &HFE
        NEIGHBORS_COUNT_FAILED = &HFF
    End Enum

    ''' <summary>
    ''' Two groups of result codes: 1 to 5 as plain numbers, and the ZW_ names as 0 plus the single
    ''' bits &amp;H2 to &amp;H20. The groups overlap at 2 and 4, so the meaning of a returned number
    ''' depends on which group the caller decodes it against.
    ''' </summary>
    Public Enum RT_RemoveFailedNode
        NOT_PRIMARY_CONTROLLER = &H1
        NO_CALLBACK_FUNCTION = &H2
        FAILED_NODE_NOT_FOUND = &H3
        FAILED_NODE_REMOVE_PROCESS_BUSY = &H4
        FAILED_NODE_REMOVE_FAIL = &H5

        ''' <summary>
        ''' REMOVE_STARTED is 0 and has no bit set, so a bit test with And can never find it; it has
        ''' to be matched with =.
        ''' </summary>
        ZW_FAILED_NODE_REMOVE_STARTED = &H0
        ZW_NOT_PRIMARY_CONTROLLER = &H2
        ZW_NO_CALLBACK_FUNCTION = &H4
        ZW_FAILED_NODE_NOT_FOUND = &H8
        ZW_FAILED_NODE_REMOVE_PROCESS_BUSY = &H10
        ZW_FAILED_NODE_REMOVE_FAIL = &H20
    End Enum

    '/****************************************************************************/
    '/*                  PROTOCOL STATES                                         */
    '/****************************************************************************/

    Public Enum MD_AddNodeToNetwork

        ''' <summary>
        ''' Mode numbers 1 to 6 that go in the low nibble of the add-node mode byte, leaving the
        ''' higher bits for options.
        ''' </summary>
        ADD_NODE_ANY = &H1
        ADD_NODE_CONTROLLER = &H2
        ADD_NODE_SLAVE = &H3
        ADD_NODE_EXISTING = &H4
        ADD_NODE_STOP = &H5
        '/* This is used in Work Flow I-A as a value in a struct.*/
        ADD_NODE_STOP_FAILED = &H6

        '/*These are used in Work Flow for the moment*/
        ADD_NODE_MODE_MASK = &HF
        ''' <summary>
        ''' The mode byte is a mode Or'd with options. For example, ADD_NODE_ANY Or
        ''' ADD_NODE_OPTION_HIGH_POWER is &amp;H81, and &amp;H81 And ADD_NODE_MODE_MASK gives back
        ''' 1, the mode alone.
        ''' </summary>
        ADD_NODE_OPTION_HIGH_POWER = &H80

    End Enum

    ''' <summary>
    ''' Holds the same numbers as the mode part of MD_AddNodeToNetwork, without the mask and option
    ''' members. A mode byte masked with &amp;HF therefore converts to this enum directly.
    ''' </summary>
    <Serializable()> _
    Public Enum new_node_values
        '/*These are used in Work Flow for the moment*/
        ADD_NODE_ANY = &H1
        ADD_NODE_CONTROLLER = &H2
        ADD_NODE_SLAVE = &H3
        ADD_NODE_EXISTING = &H4
        ADD_NODE_STOP = &H5
        '/* This is used in Work Flow I-A as a value in a struct.*/
        ADD_NODE_STOP_FAILED = &H6
    End Enum

    ''' <summary>
    ''' Add-node progress states 0 to 8. Compared with CB_AddNodeToNetwork, this set adds STARTING
    ''' (0) and ABORTED (8) and names state 3 ADDING_NODE rather than ADDING_SLAVE. The states both
    ''' enums share have the same numbers.
    ''' </summary>
    <Serializable()> _
    Public Enum new_node_status_values
        ADD_NODE_STATUS_STARTING = &H0
        ADD_NODE_STATUS_LEARN_READY = &H1
        ADD_NODE_STATUS_NODE_FOUND = &H2
        ADD_NODE_STATUS_ADDING_NODE = &H3
        ADD_NODE_STATUS_ADDING_CONTROLLER = &H4
        ADD_NODE_STATUS_PROTOCOL_DONE = &H5
        ADD_NODE_STATUS_DONE = &H6
        ADD_NODE_STATUS_FAILED = &H7
        ADD_NODE_STATUS_ABORTED = &H8     '/*Used to denote Failed(YES) or Failed(No)*/
    End Enum

    ''' <summary>
    ''' Remove-node progress states 0 to 8, matching new_node_status_values number for number.
    ''' CB_RemoveNodeFromNetwork lacks 0, 5 and 8.
    ''' </summary>
    <Serializable()> _
    Public Enum remove_node_status_values
        REMOVE_NODE_STATUS_STARTING = &H0
        REMOVE_NODE_STATUS_LEARN_READY = &H1
        REMOVE_NODE_STATUS_NODE_FOUND = &H2
        REMOVE_NODE_STATUS_REMOVING_SLAVE = &H3
        REMOVE_NODE_STATUS_REMOVING_CONTROLLER = &H4
        REMOVE_NODE_STATUS_PROTOCOL_DONE = &H5
        REMOVE_NODE_STATUS_DONE = &H6                    '/*This is the step where Removed should happen*/
        REMOVE_NODE_STATUS_FAILED = &H7
        REMOVE_NODE_STATUS_ABORTED = &H8  '/*Used for Failed(YES) or Failed(NO)*/
    End Enum

    ''' <summary>
    ''' Remove modes. There is no 4 here, and STOP keeps 5, the same value it has among the add
    ''' modes.
    ''' </summary>
    Public Enum MD_RemoveNodeFromNetwork

        REMOVE_NODE_ANY = &H1
        REMOVE_NODE_CONTROLLER = &H2
        REMOVE_NODE_SLAVE = &H3
        REMOVE_NODE_STOP = &H5

    End Enum

    Public Enum CB_AddNodeToNetwork
        ADD_NODE_STATUS_LEARN_READY = &H1
        ADD_NODE_STATUS_NODE_FOUND = &H2
        ADD_NODE_STATUS_ADDING_SLAVE = &H3
        ADD_NODE_STATUS_ADDING_CONTROLLER = &H4
        ADD_NODE_STATUS_PROTOCOL_DONE = &H5
        ADD_NODE_STATUS_DONE = &H6
        ADD_NODE_STATUS_FAILED = &H7
    End Enum

    Public Enum CB_RemoveNodeFromNetwork
        REMOVE_NODE_STATUS_LEARN_READY = &H1
        REMOVE_NODE_STATUS_NODE_FOUND = &H2
        REMOVE_NODE_STATUS_REMOVING_SLAVE = &H3
        REMOVE_NODE_STATUS_REMOVING_CONTROLLER = &H4
        REMOVE_NODE_STATUS_DONE = &H6
        REMOVE_NODE_STATUS_FAILED = &H7
    End Enum

    ''' <summary>
    ''' START is 2 and the two stops are 5 and 6, the same numbers as ADD_NODE_CONTROLLER,
    ''' ADD_NODE_STOP and ADD_NODE_STOP_FAILED.
    ''' </summary>
    Public Enum MD_ControllerChange
        CONTROLLER_CHANGE_START = &H2
        CONTROLLER_CHANGE_STOP = &H5
        CONTROLLER_CHANGE_STOP_FAILED = &H6
    End Enum

    ''' <summary>
    ''' Uses the same three numbers as MD_ControllerChange, so the two enums convert into each other
    ''' value for value.
    ''' </summary>
    Public Enum MD_CreateNewPrimary
        CREATE_PRIMARY_START = &H2
        CREATE_PRIMARY_STOP = &H5
        CREATE_PRIMARY_STOP_FAILED = &H6
    End Enum

    ''' <summary>
    ''' A choice between two values, 0 and 1, and not a bit mask.
    ''' </summary>
    Public Enum MD_SUC
        ZW_SUC_FUNC_BASIC_SUC = 0
        ZW_SUC_FUNC_NODEID_SERVER = 1
    End Enum

    ''' <summary>
    ''' Single-bit flags tested with And against the capabilities byte. For example, &amp;H18 has
    ''' IS_REAL_PRIMARY and IS_SUC set and CONTROLLER_IS_SECONDARY clear.
    ''' </summary>
    Public Enum MD_GetControllerCapabilities
        CONTROLLER_IS_SECONDARY = &H1
        CONTROLLER_ON_OTHER_NETWORK = &H2
        CONTROLLER_NODEID_SERVER_PRESENT = &H4
        CONTROLLER_IS_REAL_PRIMARY = &H8
        CONTROLLER_IS_SUC = &H10
    End Enum

    ''' <summary>
    ''' Result numbers 0 to 6, compared with = rather than as bits. DONE is 0, so an unset value
    ''' reads as done.
    ''' </summary>
    Public Enum CB_RequestNetworkUpdate
        ZW_SUC_UPDATE_DONE = 0
        ZW_SUC_UPDATE_ABORT = 1
        ZW_SUC_UPDATE_WAIT = 2
        ZW_SUC_UPDATE_DISABLED = 3
        ZW_SUC_UPDATE_OVERFLOW = 4
        ZW_SUC_SET_SUCCEEDED = 5 '/* This is NOT shown in the ZW Command Reference */
        ZW_SUC_SET_FAILED = 6    '/* This is NOT shown in the ZW Command Reference */
    End Enum

    ''' <summary>
    ''' Three consecutive status values, &amp;H21 to &amp;H23, each matched with = against the
    ''' status byte.
    ''' </summary>
    Public Enum CB_Request_Node_Neighbor_Update
        REQUEST_NEIGHBOR_UPDATE_STARTED = &H21
        REQUEST_NEIGHBOR_UPDATE_DONE = &H22
        REQUEST_NEIGHBOR_UPDATE_FAILED = &H23
    End Enum

    ''' <summary>
    ''' Update state values, listed from high to low. &amp;H84, &amp;H82 and &amp;H81 share the high
    ''' bit with ROUTING_PENDING (&amp;H80), so a bit test for &amp;H80 would also match them; these
    ''' states are told apart with =.
    ''' </summary>
    Public Enum ST_ApplicationControllerUpdate

        UPDATE_STATE_NODE_INFO_RECEIVED = &H84
        UPDATE_STATE_NODE_INFO_REQ_DONE = &H82
        UPDATE_STATE_NODE_INFO_REQ_FAILED = &H81
        UPDATE_STATE_ROUTING_PENDING = &H80
        UPDATE_STATE_NEW_ID_ASSIGNED = &H40
        UPDATE_STATE_DELETE_DONE = &H20
        UPDATE_STATE_SUC_ID = &H10
    End Enum

    ''' <summary>
    ''' Callback results 0 to 5, compared with =. They are a separate numbering from the
    ''' RT_RemoveFailedNode return codes, even where the names look alike.
    ''' </summary>
    Public Enum CB_RemoveFailedNode
        ZW_NODE_OK = &H0
        ZW_FAILED_NODE_REMOVED = &H1
        ZW_FAILED_NODE_NOT_REMOVED = &H2
        ZW_FAILED_NODE_REPLACE = &H3
        ZW_FAILED_NODE_REPLACE_DONE = &H4
        ZW_FAILED_NODE_REPLACE_FAILED = &H5
    End Enum

    ''' <summary>
    ''' Controller states 1 to 8 with no member for zero.
    ''' </summary>
    <Serializable()> _
    Public Enum new_controller_values
        NEW_CTRL_STATE_SEND = 1
        NEW_CTRL_STATE_RECEIVE = 2
        NEW_CTRL_STATE_STOP_OK = 3
        NEW_CTRL_STATE_STOP_FAIL = 4
        NEW_CTRL_STATE_ABORT = 5
        NEW_CTRL_STATE_CHANGE = 6
        NEW_CTRL_STATE_DELETE = 7
        NEW_CTRL_STATE_MAKE_NEW = 8
    End Enum

    '/****************************************************************************/
    '/*                       TRANSMIT RETURN CODES                              */
    '/****************************************************************************/
    <Serializable()> _
    Public Enum ZW_TRANSMIT_STATUS
        ''' <summary>
        ''' 0 is the only success code, and 1 to 9 report failures. Codes 5 to 9 name the hop where
        ''' routing failed, so a failure at hop n reports status 5 + n.
        ''' </summary>
        TRANSMIT_COMPLETE_OK = 0
        TRANSMIT_COMPLETE_NO_ACK = 1
        TRANSMIT_COMPLETE_FAIL = 2
        TRANSMIT_ROUTING_NOT_IDLE = 3
        TRANSMIT_COMPLETE_NOROUTE = 4
        TRANSMIT_COMPLETE_HOP_0_FAIL = 5
        TRANSMIT_COMPLETE_HOP_1_FAIL = 6
        TRANSMIT_COMPLETE_HOP_2_FAIL = 7
        TRANSMIT_COMPLETE_HOP_3_FAIL = 8
        TRANSMIT_COMPLETE_HOP_4_FAIL = 9
    End Enum
#End Region

#Region "Z-Wave Functional"

    ''' <summary>
    ''' Command ids 4 to 6 plus SIZE_MASK, which is not a command. SIZE_MASK keeps the low three
    ''' bits of a size byte; for example, &amp;H82 And &amp;H7 gives 2.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_CONFIGURATION          'http://www.pepper1.net/zwavedb/commandclass/112
        CONFIGURATION_SET = &H4
        CONFIGURATION_GET = &H5
        CONFIGURATION_REPORT = &H6
        CONFIGURATION_SIZE_MASK = &H7
    End Enum

    ''' <summary>
    ''' Command ids 4 to &amp;HA, one per name with no aliases, so each value maps back to a single
    ''' name.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_WAKE_UP                         'http://www.pepper1.net/zwavedb/commandclass/132
        WAKE_UP_INTERVAL_SET = &H4
        WAKE_UP_INTERVAL_GET = &H5
        WAKE_UP_INTERVAL_REPORT = &H6
        WAKE_UP_NOTIFICATION = &H7
        WAKE_UP_NO_MORE_INFORMATION = &H8
        WAKE_UP_CAPABILITIES_GET = &H9
        WAKE_UP_CAPABILITIES_REPORT = &HA
    End Enum


    ''' <summary>
    ''' Command class ids. Several pairs share one value, such as ASSOCIATION and ASSOCIATION_V2 at
    ''' &amp;H85, so the version suffix does not change the id sent in a frame.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_Command_Classes_OLD
        COMMAND_CLASS_NO_OPERATION = &H0
        COMMAND_CLASS_ASSOCIATION_COMMAND_CONFIGURATION = &H9B
        COMMAND_CLASS_ASSOCIATION = &H85
        COMMAND_CLASS_ASSOCIATION_V2 = &H85
        COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION = &H8E
        COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2 = &H8E
        COMMAND_CLASS_VERSION = &H86
        COMMAND_CLASS_INDICATOR = &H87
        COMMAND_CLASS_PROPRIETARY = &H88
        COMMAND_CLASS_LANGUAGE = &H89
        COMMAND_CLASS_TIME = &H8A
        COMMAND_CLASS_TIME_V2 = &H8A
        COMMAND_CLASS_TIME_PARAMETERS = &H8B
        COMMAND_CLASS_GEOGRAPHIC_LOCATION = &H8C
        COMMAND_CLASS_GROUPING_NAME = &H7B
        COMMAND_CLASS_CONTROLLER_REPLICATION = &H21
        COMMAND_CLASS_MANUFACTURER_PROPRIETARY = &H91
        COMMAND_CLASS_MANUFACTURER_SPECIFIC = &H72
        COMMAND_CLASS_NODE_NAMING = &H77
        COMMAND_CLASS_POWERLEVEL = &H73
        COMMAND_CLASS_PROTECTION = &H75
        COMMAND_CLASS_PROTECTION_V2 = &H75
        COMMAND_CLASS_SCREEN_ATTRIBUTES = &H93
        COMMAND_CLASS_SCREEN_ATTRIBUTES_V2 = &H93
        COMMAND_CLASS_SCREEN_MD = &H92
        COMMAND_CLASS_SCREEN_MD_V2 = &H92
        COMMAND_CLASS_SECURITY = &H98
        COMMAND_CLASS_SIMPLE_AV_CONTROL = &H94
        COMMAND_CLASS_AV_CONTENT_DIRECTORY_MD = &H95
        COMMAND_CLASS_AV_RENDERER_STATUS = &H96
        COMMAND_CLASS_AV_CONTENT_SEARCH_MD = &H97
        COMMAND_CLASS_AV_TAGGING_MD = &H99
        COMMAND_CLASS_MULTI_CMD = &H8F
        COMMAND_CLASS_ENERGY_PRODUCTION = &H90
        COMMAND_CLASS_MARK = &HEF
        COMMAND_CLASS_BASIC_TARIFF_INFO = &H36
        COMMAND_CLASS_BASIC_WINDOW_COVERING = &H50
        COMMAND_CLASS_CHIMNEY_FAN = &H2A
        COMMAND_CLASS_CONFIGURATION = &H70
        COMMAND_CLASS_CONFIGURATION_V2 = &H70
        COMMAND_CLASS_WAKE_UP = &H84
        COMMAND_CLASS_WAKE_UP_V2 = &H84

        'CONTROLLER
        COMMAND_CLASS_SWITCH_ALL = &H27
        COMMAND_CLASS_SWITCH_TOGGLE_BINARY = &H28
        COMMAND_CLASS_SWITCH_TOGGLE_MULTILEVEL = &H29
        COMMAND_CLASS_FIRMWARE_UPDATE_MD = &H7A
        COMMAND_CLASS_FIRMWARE_UPDATE_MD_V2 = &H7A
        COMMAND_CLASS_REMOTE_ASSOCIATION_ACTIVATE = &H7C
        COMMAND_CLASS_REMOTE_ASSOCIATION = &H7D
        COMMAND_CLASS_HAIL = &H82
        COMMAND_CLASS_BASIC = &H20
        COMMAND_CLASS_APPLICATION_STATUS = &H22

        'ACTUATOR 
        COMMAND_CLASS_SWITCH_BINARY = &H25
        COMMAND_CLASS_SWITCH_MULTILEVEL = &H26
        COMMAND_CLASS_SWITCH_MULTILEVEL_V2 = &H26
        COMMAND_CLASS_SCENE_ACTIVATION = &H2B
        COMMAND_CLASS_SCENE_ACTUATOR_CONF = &H2C
        COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE = &H46
        COMMAND_CLASS_THERMOSTAT_HEATING = &H38
        COMMAND_CLASS_THERMOSTAT_MODE = &H40
        COMMAND_CLASS_THERMOSTAT_MODE_V2 = &H40
        COMMAND_CLASS_THERMOSTAT_OPERATING_STATE = &H42
        COMMAND_CLASS_THERMOSTAT_FAN_STATE = &H45
        COMMAND_CLASS_THERMOSTAT_FAN_MODE = &H44
        COMMAND_CLASS_THERMOSTAT_SETPOINT = &H43
        COMMAND_CLASS_THERMOSTAT_SETPOINT_V2 = &H43
        COMMAND_CLASS_THERMOSTAT_SETBACK = &H47
        COMMAND_CLASS_SCENE_CONTROLLER_CONF = &H2D

        'SENSOR
        COMMAND_CLASS_DOOR_LOCK = &H62
        COMMAND_CLASS_LOCK = &H76
        COMMAND_CLASS_USER_CODE = &H63
        COMMAND_CLASS_MTP_WINDOW_COVERING = &H51

        COMMAND_CLASS_CLOCK = &H81
        COMMAND_CLASS_BATTERY = &H80
        COMMAND_CLASS_METER = &H32
        COMMAND_CLASS_METER_PULSE = &H35

        COMMAND_CLASS_SENSOR_BINARY = &H30
        COMMAND_CLASS_SENSOR_MULTILEVEL = &H31
        COMMAND_CLASS_SENSOR_MULTILEVEL_V2 = &H31
        COMMAND_CLASS_SENSOR_MULTILEVEL_V3 = &H31
        COMMAND_CLASS_SENSOR_CONFIGURATION = &H9E

        COMMAND_CLASS_SENSOR_ALARM = &H9C
        COMMAND_CLASS_ALARM = &H71

        COMMAND_CLASS_ZIP_ADV_CLIENT = &H34                     '/*  may be deprecated */
        COMMAND_CLASS_ZIP_ADV_SERVER = &H33                     '/*  may be deprecated */
        COMMAND_CLASS_ZIP_ADV_SERVICES = &H2F                   '/*  may be deprecated */
        COMMAND_CLASS_ZIP_CLIENT = &H2E                         '/*  may be deprecated */
        COMMAND_CLASS_ZIP_SERVER = &H24                         '/*  may be deprecated */
        COMMAND_CLASS_ZIP_SERVICES = &H23                       '/*  may be deprecated */

        COMMAND_CLASS_IP_CONFIGURATION = &H9A

        ''' <summary>
        ''' MULTI_CHANNEL_V2 and MULTI_INSTANCE share &amp;H60, so a frame carrying that class byte
        ''' matches both names.
        ''' </summary>
        COMMAND_CLASS_MULTI_CHANNEL_V2 = &H60
        COMMAND_CLASS_MULTI_INSTANCE = &H60

        COMMAND_CLASS_NON_INTEROPERABLE = &HF0
        ''' <summary>
        ''' UNKNOWN is &amp;HFFF, above any one-byte value, so it can never equal a class byte read
        ''' from a frame.
        ''' </summary>
        COMMAND_CLASS_UNKNOWN = &HFFF

        COMMAND_CLASS_SILENCE_ALARM = &H9D
    End Enum

#End Region

#Region "SDK Based"
    ''' <summary>
    ''' Generic device class byte. The specific class numbers in ZW_SPECIFIC_DEVICE_CLASS only gain
    ''' a single meaning when paired with one of these.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_GENERIC_DEVICE_CLASS
        'CONTROLLER
        GENERIC_TYPE_GENERIC_CONTROLLER = &H1
        GENERIC_TYPE_STATIC_CONTROLLER = &H2

        'DISPLAY
        GENERIC_TYPE_AV_CONTROL_POINT = &H3
        GENERIC_TYPE_DISPLAY = &H4

        'CLIMATE
        GENERIC_TYPE_THERMOSTAT = &H8

        'WINDOW COVERING
        GENERIC_TYPE_WINDOW_COVERING = &H9

        'ACTUATOR
        GENERIC_TYPE_REPEATER_SLAVE = &HF
        GENERIC_TYPE_SWITCH_BINARY = &H10
        GENERIC_TYPE_SWITCH_MULTILEVEL = &H11
        GENERIC_TYPE_REMOTE_SWITCH = &H12
        GENERIC_TYPE_SWITCH_TOGGLE = &H13
        GENERIC_TYPE_ZIP_GATEWAY = &H14
        GENERIC_TYPE_ZIP_NODE = &H15

        'SENSOR
        GENERIC_TYPE_SENSOR_BINARY = &H20
        GENERIC_TYPE_SENSOR_MULTILEVEL = &H21
        GENERIC_TYPE_METER_PULSE = &H30
        GENERIC_TYPE_METER = &H31
        GENERIC_TYPE_ENTRY_CONTROL = &H40
        GENERIC_TYPE_SEMI_INTEROPERABLE = &H50
        GENERIC_TYPE_SENSOR_ALARM = &HA1            'ZENSOR

        '/* application generic node type
        GENERIC_TYPE_NON_INTEROPERABLE = &HFF
        ''' <summary>
        ''' SPECIFIC_TYPE_NOT_USED is 0 here as in ZW_SPECIFIC_DEVICE_CLASS. Every real generic
        ''' class starts at 1, so it clashes with none of them.
        ''' </summary>
        GENERIC_TYPE_SPECIFIC_TYPE_NOT_USED = &H0       'SPECIFIC_TYPE_NOT_USED is "unused" specific device option

        GENERIC_TYPE_SWITCH_REMOTE = GENERIC_TYPE_REMOTE_SWITCH ' the name clsZwave.SimpleAV reads
    End Enum


    ''' <summary>
    ''' Generic device classes available to applications on the network might be:
    ''' Portable: Connecting nodes to the network should follow the node
    ''' understanding and be classified as portable devices if directly battery
    ''' operated and as routing devices if directly AC operated. Repeaters may also
    ''' be used in nodes that otherwise qualifies as portable devices.
    '''  
    ''' Routing: All AC powered devices and devices that are likely to be non-mobile should use a routing
    ''' slave device class. This will allow a node to act as a repeater in the frequency agility
    ''' protocol without the node being repeater capable, thus reducing the need for repeater units.
    ''' An example of a routing slave application would be a wall mounted rain sensor. Routing
    ''' slaves should never hold any write flash/E2 operations during normal operation since this
    ''' may confuse its frequency agility routing capabilities. It’s strongly recommended to add a
    ''' generic controller type to any routing slave device to be able to handle return routes to SUC
    ''' or SIS controllers.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_SPECIFIC_DEVICE_CLASS
        'CONTROLLER
        SPECIFIC_TYPE_NOT_USED = &H0

        ''' <summary>
        ''' Specific class numbers restart at 1 within each generic class, so many names here share
        ''' a value; 1 alone is carried by more than a dozen names. Decoding a specific byte
        ''' therefore needs the generic class byte beside it, and Enum ToString on these values can
        ''' give a name from the wrong group.
        ''' </summary>
        SPECIFIC_TYPE_PORTABLE_INSTALLER_TOOL = &H3
        SPECIFIC_TYPE_PORTABLE_REMOTE_CONTROLLER = &H1
        SPECIFIC_TYPE_PORTABLE_SCENE_CONTROLLER = &H2

        SPECIFIC_TYPE_PC_CONTROLLER = &H1
        SPECIFIC_TYPE_SCENE_CONTROLLER = &H2
        SPECIFIC_TYPE_STATIC_INSTALLER_TOOL = &H3
        SPECIFIC_TYPE_SATELLITE_RECEIVER = &H4
        SPECIFIC_TYPE_SATELLITE_RECEIVER_V2 = &H11

        'DISPLAY
        SPECIFIC_TYPE_SIMPLE_DISPLAY = &H1

        'CLIMATE
        SPECIFIC_TYPE_SETBACK_SCHEDULE_THERMOSTAT = &H3
        SPECIFIC_TYPE_SETBACK_THERMOSTAT = &H5
        SPECIFIC_TYPE_SETPOINT_THERMOSTAT = &H4

        SPECIFIC_TYPE_THERMOSTAT_GENERAL = &H2
        SPECIFIC_TYPE_THERMOSTAT_GENERAL_V2 = &H6
        SPECIFIC_TYPE_THERMOSTAT_HEATING = &H1

        'WINDOW COVERING
        SPECIFIC_TYPE_SIMPLE_WINDOW_COVERING = &H1

        'ACTUATOR
        SPECIFIC_TYPE_REPEATER_SLAVE = &H1
        SPECIFIC_TYPE_POWER_SWITCH_BINARY = &H1
        SPECIFIC_TYPE_SCENE_SWITCH_BINARY = &H3 '/* wall mount scene switch */
        SPECIFIC_TYPE_MOTOR_MULTIPOSITION = &H3
        SPECIFIC_TYPE_POWER_SWITCH_MULTILEVEL = &H1 '/* non-dimmable light */
        SPECIFIC_TYPE_SCENE_SWITCH_MULTILEVEL = &H4 '/* output on/off & up/down */
        SPECIFIC_TYPE_SWITCH_REMOTE_BINARY = &H1
        SPECIFIC_TYPE_SWITCH_REMOTE_MULTILEVEL = &H2
        SPECIFIC_TYPE_SWITCH_REMOTE_TOGGLE_BINARY = &H3 '/* wall mount with toggle */
        SPECIFIC_TYPE_SWITCH_REMOTE_TOGGLE_MULTILEVEL = &H4 '/* 3-1 on-up-down */
        SPECIFIC_TYPE_SWITCH_TOGGLE_BINARY = &H1 '/* on/off device with toggle */

        SPECIFIC_TYPE_SWITCH_TOGGLE_MULTILEVEL = &H2 ' /* on-up-down device with toggle */

        SPECIFIC_TYPE_ZIP_ADV_GATEWAY = &H2
        SPECIFIC_TYPE_ZIP_GATEWAY = &H1
        SPECIFIC_TYPE_ZIP_ADV_NODE = &H2
        SPECIFIC_TYPE_ZIP_NODE = &H1

        SPECIFIC_TYPE_ROUTING_SENSOR_BINARY = &H1

        'SENSOR
        SPECIFIC_TYPE_CHIMNEY_FAN = &H2

        SPECIFIC_TYPE_ROUTING_SENSOR_MULTILEVEL = &H1
        SPECIFIC_TYPE_SIMPLE_METER = &H1
        SPECIFIC_TYPE_ADVANCED_DOOR_LOCK = &H2
        SPECIFIC_TYPE_DOOR_LOCK = &H1
        SPECIFIC_TYPE_ENERGY_PRODUCTION = &H1

        'ZENSOR
        SPECIFIC_TYPE_ADV_ZENSOR_NET_ALARM_SENSOR = &H5
        ''' <summary>
        ''' These ten alarm sensor specifics use each number from 1 to &amp;HA exactly once, so
        ''' within the alarm sensor generic class each value has one name.
        ''' </summary>
        SPECIFIC_TYPE_ADV_ZENSOR_NET_SMOKE_SENSOR = &HA
        SPECIFIC_TYPE_BASIC_ROUTING_ALARM_SENSOR = &H1 ' /* can only send alarm category code */
        SPECIFIC_TYPE_BASIC_ROUTING_SMOKE_SENSOR = &H6 '/* routing sensor only send smoke alarm */
        SPECIFIC_TYPE_BASIC_ZENSOR_NET_ALARM_SENSOR = &H3 '/* can only send alarm category code */
        SPECIFIC_TYPE_BASIC_ZENSOR_NET_SMOKE_SENSOR = &H8 '/* Zensor Net sensor only send smoke alarm */
        SPECIFIC_TYPE_ROUTING_ALARM_SENSOR = &H2 '/* generic category */
        SPECIFIC_TYPE_ROUTING_SMOKE_SENSOR = &H7 '/* routing sensor only send smoke alarm */
        SPECIFIC_TYPE_ZENSOR_NET_ALARM_SENSOR = &H4 '/* generic category */
        SPECIFIC_TYPE_ZENSOR_NET_SMOKE_SENSOR = &H9 '/* Zensor Net sensor only send smoke alarm */

    End Enum


    ''' <summary>
    ''' Basic device class values 1 to 4, with no member for zero.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_BASIC_DEVICE_CLASS
        BASIC_TYPE_CONTROLLER = &H1
        BASIC_TYPE_STATIC_CONTROLLER = &H2
        BASIC_TYPE_SLAVE = &H3
        BASIC_TYPE_ROUTING_SLAVE = &H4
    End Enum

    ''' <summary>
    ''' The only enum in this module declared As Byte, so a frame byte converts to it without
    ''' widening. &amp;H0 is reserved, and First (&amp;HFF) sits apart from the types 1 to &amp;HB.
    ''' </summary>
    <Serializable()> _
    Public Enum ALARM_REPORT_ZWAVE_ALARM_TYPE As Byte
        Reserved = &H0
        Smoke = &H1
        CO = &H2
        CO2 = &H3
        Heat = &H4
        Water = &H5
        Access_Control = &H6
        Burglar = &H7
        Power_Management = &H8
        System = &H9
        Emergency = &HA ' /* 10 decimal */
        Alarm_Clock = &HB ' /* 11 decimal */
        First = &HFF '/* 255 decimal */
    End Enum

    ''' <summary>
    ''' Mixes version numbers (1 and 2) with command ids (4 to 8). The two kinds never share a value
    ''' here.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_ALARM
        ALARM_VERSION = &H1
        ALARM_VERSION_V2 = &H2
        ALARM_GET = &H4
        ALARM_REPORT = &H5
        ALARM_SET_V2 = &H6
        ALARM_TYPE_SUPPORTED_GET_V2 = &H7
        ALARM_TYPE_SUPPORTED_REPORT_V2 = &H8
    End Enum

    ''' <summary>
    ''' Field masks for the first properties byte. For example, &amp;H83 has 3 bit-mask bytes
    ''' (&amp;H83 And &amp;H1F), the V1 alarm bit set (&amp;H80) and reserved bits 0 ((&amp;H83 And
    ''' &amp;H60) &gt;&gt; 5).
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_ALARM_SUPPORTED_REPORT_PROPERTIES
        ALARM_TYPE_SUPPORTED_REPORT_PROPERTIES1_NUMBER_OF_BIT_MASKS_MASK_V2 = &H1F
        ALARM_TYPE_SUPPORTED_REPORT_PROPERTIES1_RESERVED_MASK_V2 = &H60
        ALARM_TYPE_SUPPORTED_REPORT_PROPERTIES1_RESERVED_SHIFT_V2 = &H5
        ALARM_TYPE_SUPPORTED_REPORT_PROPERTIES1_V1_ALARM_BIT_MASK_V2 = &H80
    End Enum

    ''' <summary>
    ''' Uses the same numbers as ALARM_REPORT_ZWAVE_ALARM_TYPE for 1 to &amp;HB and &amp;HFF, but
    ''' with an Integer base, so moving between the two enums needs a cast.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_ALARM_TYPES
        ALARM_SMOKE_V2 = &H1
        ALARM_CO_V2 = &H2
        ALARM_CO2_V2 = &H3
        ALARM_HEAT_V2 = &H4
        ALARM_WATER_V2 = &H5
        ALARM_ACCESS_CONTROL_V2 = &H6
        ALARM_BURGLAR_V2 = &H7
        ALARM_POWER_MANAGEMENT_V2 = &H8
        ALARM_SYSTEM_V2 = &H9
        ALARM_EMERGENCY_V2 = &HA
        ALARM_CLOCK_V2 = &HB
        ALARM_FIRST_V2 = &HFF
    End Enum

    ''' <summary>
    ''' Holds both command ids (BUSY 1, REJECTED_REQUEST 2) and busy status values (0 to 2). The
    ''' numbers overlap, so which name applies depends on whether the byte is the command or the
    ''' status.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_APPLICATION_STATUS
        APPLICATION_BUSY = &H1
        APPLICATION_BUSY_STATUS_TRY_LATER = &H0
        APPLICATION_BUSY_STATUS_TRY_TIME = &H1
        APPLICATION_BUSY_STATUS_REQUEST_QUEUED = &H2
        APPLICATION_REJECTED_REQUEST = &H2
    End Enum

    ''' <summary>
    ''' Commands 1 to 3 plus two level values. BASIC_ON (&amp;HFF) and BASIC_OFF (0) are level
    ''' bytes, not commands.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_BASIC
        BASIC_SET = &H1
        BASIC_GET = &H2
        BASIC_REPORT = &H3
        BASIC_ON = &HFF
        BASIC_OFF = &H0
    End Enum

    Public Enum ZW_CLASS_ASSOCIATION
        ASSOCIATION_SET = &H1
        ASSOCIATION_GET = &H2
        ASSOCIATION_REPORT = &H3
        ASSOCIATION_REMOVE = &H4
        ASSOCIATION_GROUPINGS_GET = &H5
        ASSOCIATION_GROUPINGS_REPORT = &H6
    End Enum

    ' With AGI support could have > 5 association groups.
    Public Enum ZW_CLASS_MULTI_ASSOCIATION
        ''' <summary>
        ''' Same command numbers as ZW_CLASS_ASSOCIATION, plus ASSOCIATION_MARKER. The marker is 0,
        ''' so it can never equal a node id that ValidNode accepts.
        ''' </summary>
        ASSOCIATION_SET = &H1
        ASSOCIATION_GET = &H2
        ASSOCIATION_REPORT = &H3
        ASSOCIATION_REMOVE = &H4
        ASSOCIATION_GROUPINGS_GET = &H5
        ASSOCIATION_GROUPINGS_REPORT = &H6
        ASSOCIATION_MARKER = &H0
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_CONTROLLER_REPLICATION
        '/****** RECEIVE STATES ******/
        CTRL_REPLICATION_TRANSFER_GROUP = &H31                      '49 
        CTRL_REPLICATION_TRANSFER_GROUP_NAME = &H32                 '50
        CTRL_REPLICATION_TRANSFER_SCENE = &H33
        CTRL_REPLICATION_TRANSFER_SCENE_NAME = &H34
        ''' <summary>
        ''' NAME_MAX_TXT_LEN is a length limit of 12 rather than a command id. It does not collide
        ''' with the &amp;H31 to &amp;H34 commands.
        ''' </summary>
        CTRL_REPLICATION_NAME_MAX_TXT_LEN = 12
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_MANUFACTURER_SPECIFIC
        MANUFACTURER_SPECIFIC_GET = &H4
        MANUFACTURER_SPECIFIC_REPORT = &H5
    End Enum

    ''' <summary>
    ''' Command ids 1 to 3 and protection states 0 to 2 share numbers; for example, 1 is both
    ''' PROTECTION_SET and PROTECTION_CHILDPROTECT. A state byte must be read by its position in the
    ''' frame, not by a name lookup.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_PROTECTION
        PROTECTION_SET = &H1
        PROTECTION_GET = &H2
        PROTECTION_REPORT = &H3
        PROTECTION_OFF = &H0
        PROTECTION_CHILDPROTECT = &H1
        PROTECTION_NO_OPERATION = &H2
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_SCREEN_META_DATA
        ''' <summary>
        ''' SCREEN_ATTRIBUTES_VERSION and SCREEN_ATTRIBUTES_GET are both 1, so Enum ToString on 1
        ''' may show either name.
        ''' </summary>
        SCREEN_ATTRIBUTES_VERSION = 1
        SCREEN_ATTRIBUTES_GET = &H1
        SCREEN_ATTRIBUTES_REPORT = &H2
    End Enum

    Public Enum ZW_CLASS_SECURITY
        ' SECURITY_VERSION 1
        SECURITY_NONCE_GET = &H40                                    ' 0x40
        ''' <summary>
        ''' The nonce and encapsulation ids (&amp;H40, &amp;H80, &amp;H81, &amp;HC1) sit apart from
        ''' the scheme, command and key ids, which are 2 to 8.
        ''' </summary>
        SECURITY_NONCE_REPORT = &H80                                 ' 0x80
        SECURITY_SCHEME_GET = &H4                                    ' 0x04
        SECURITY_SCHEME_INHERIT = &H8                                ' 0x08
        SECURITY_SCHEME_REPORT = &H5                                 ' 0x05
        SECURITY_MESSAGE_ENCAP = &H81                                ' 0x81
        SECURITY_MESSAGE_ENCAP_NONCE_GET = &HC1                      ' 0xC1
        SECURITY_COMMANDS_SUPPORTED_GET = &H2                        ' 0x02
        SECURITY_COMMANDS_SUPPORTED_REPORT = &H3                     ' 0x03
        SECURITY_NETWORK_KEY_SET = &H6                               ' 0x06

        SECURITY_NETWORK_KEY_VERIFY = &H7                            ' 0x07
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_CLIMATE_CONTROL_SCHEDULE
        ' #define COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE_VERSION_V2   2
        SCHEDULE_CHANGED_GET = &H4                                      ' 0x04,
        ''' <summary>
        ''' Listed out of order, but the values fill 1 to 8 with no gaps or duplicates: SET 1, GET
        ''' 2, REPORT 3 and so on.
        ''' </summary>
        SCHEDULE_CHANGED_REPORT = &H5                                    ' 0x05,
        SCHEDULE_GET = &H2                                               ' 0x02,
        SCHEDULE_OVERRIDE_GET = &H7                                      ' 0x07,
        SCHEDULE_OVERRIDE_REPORT = &H8                                    ' 0x08,
        SCHEDULE_OVERRIDE_SET = &H6                                     ' 0x06,
        SCHEDULE_REPORT = &H3                                           ' 0x03,
        SCHEDULE_SET = &H1                                              ' 0x01, 
    End Enum

    ''' <summary>
    ''' Schedule states 0 to 3. This is the type of the State field in
    ''' ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_CLIMATE_CONTROL_SCHEDULE_State
        No_Setback = &H0
        Temp_Setback = &H1
        Perm_Setback = &H2
        Reserved = &H3
    End Enum
    <Serializable()> _
    Public Enum ZW_CLASS_MTP_WINDOW_COVERING
        ' # define COMMAND_CLASS_MTP_WINDOW_COVERING 81
        MOVE_TO_POSITION_SET = &H1
        MOVE_TO_POSITION_GET = &H2
        MOVE_TO_POSITION_REPORT = &H3
    End Enum
#End Region

    <Serializable()> _
    Public Enum ZW_CLASS_SWITCH_BINARY
        SWITCH_BINARY_SET = 1
        SWITCH_BINARY_GET = 2
        SWITCH_BINARY_REPORT = 3
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_SWITCH_MULTILEVEL
        'Document Number: SDS10242
        'Z-Wave Application Command Class Specification
        SWITCH_MULTILEVEL_SET = 1
        SWITCH_MULTILEVEL_GET = 2
        SWITCH_MULTILEVEL_REPORT = 3
        SWITCH_MULTILEVEL_START_LEVEL_CHANGE = 4
        SWITCH_MULTILEVEL_STOP_LEVEL_CHANGE = 5
        ''' <summary>
        ''' Bits of the start level change byte. DOWN_BIT (&amp;H40) and ROLL_OVER_BIT (&amp;H80)
        ''' are tested one at a time, and LEVEL_CHANGE_MASK keeps both; for example, &amp;HC5 And
        ''' &amp;HC0 gives &amp;HC0, with both bits set.
        ''' </summary>
        SWITCH_MULTILEVEL_ROLL_OVER_BIT = &H80                      '10000000
        SWITCH_MULTILEVEL_DOWN_BIT = &H40                           '01000000
        SWITCH_MULTILEVEL_LEVEL_CHANGE_MASK = &HC0                   '11000000
    End Enum


    <Serializable()> _
    Public Enum ZW_CLASS_LOCK
        LOCK_SET = 1
        LOCK_GET = 2
        LOCK_REPORT = 3
        ''' <summary>
        ''' LOCK_ON and LOCK_OFF are states 1 and 0. LOCK_ON equals LOCK_SET, so which name applies
        ''' depends on which byte was read.
        ''' </summary>
        LOCK_ON = &H1
        LOCK_OFF = &H0
    End Enum

    ''' <summary>
    ''' Decodes a meter supported report into a meter type, a reset flag and a 4-bit scale mask,
    ''' then answers per-scale queries through its default property. Until Populate succeeds,
    ''' Populated is False, and Reset_Supported and Meter_Type return UNKNOWN.
    ''' </summary>
    <Serializable()> _
    Public Class ZW_CLASS_METER_SUPPORTED
        ''' <summary>
        ''' Becomes True only after a full decode, and nothing sets it back. A later Populate that
        ''' fails therefore leaves the earlier results in place.
        ''' </summary>
        Private _populated As Boolean
        ''' <summary>
        ''' Two bytes, indexes 0 and 1. Byte 0 carries the meter type and the reset bit, and byte 1
        ''' carries the scale bits.
        ''' </summary>
        Private _frame2(1) As Byte
        ''' <summary>
        ''' Low four bits of byte 1, where bit n set means V2 scale number n is supported. For
        ''' example, 5 (0101) covers scales 0 and 2.
        ''' </summary>
        Private _Scale_Supported As Integer = 0
        Private _Reset_Supported As ZW_CLASS_METER_RESET_SUPPORTED = ZW_CLASS_METER_RESET_SUPPORTED.UNKNOWN
        Private _Meter_Type As ZW_CLASS_METER_TYPE = ZW_CLASS_METER_TYPE.UNKNOWN
        Public Sub New()
            _populated = False
        End Sub
        Public ReadOnly Property Populated() As Boolean
            Get
                Return _populated
            End Get
        End Property
        ''' <summary>
        ''' Write-only setter that performs the decode; results are read through the other
        ''' properties. A null array or an array shorter than two bytes is logged and ignored,
        ''' leaving the object as it was.
        ''' </summary>
        Public WriteOnly Property Populate() As Byte()
            Set(ByVal value As Byte())
                If value Is Nothing Then
                    fDEBUG_ZW("METER SUPPORTED class populate was passed an empty array.")
                    Exit Property
                End If
                If value.Length < 2 Then
                    fDEBUG_ZW("METER SUPPORTED class populate was passed an invalid length (" & value.Length.ToString & ") array.")
                    Exit Property
                End If
                Try
                    ' A two-byte array is copied in whole. Longer
                    ' arrays have bytes 2 and 3 copied in, so a three-byte array makes Array.Copy
                    ' throw; the Catch logs it and no field below is touched.
                    If value.Length = 2 Then
                        ' A two-byte array is taken as the type byte and the scale byte alone.
                        Array.Copy(value, 0, _frame2, 0, 2)
                    Else
                        'This is likely component of Version 3 frame
                        Array.Copy(value, 2, _frame2, 0, 2)
                    End If
                    ' The low five bits give the meter type. For example, &H81 gives 1 (ELECTRIC),
                    ' while &H05 gives 5, which is not defined.
                    _Meter_Type = _frame2(0) And &H1F '000 11111 ' to 5-bits
                    ' Any type outside 0 to 3 fails IsDefined and is stored as UNKNOWN, so
                    ' Scale_Supported later answers NOT_SUPPORTED for every scale.
                    If Not System.Enum.IsDefined(GetType(ZW_CLASS_METER_TYPE), _Meter_Type) Then
                        _Meter_Type = ZW_CLASS_METER_TYPE.UNKNOWN
                    End If

                    ' The top bit of byte 0 marks reset support: &H81 gives YES and &H01 gives NO.
                    If (_frame2(0) And &H80) <> 0 Then '10000000
                        _Reset_Supported = ZW_CLASS_METER_RESET_SUPPORTED.YES
                    Else
                        _Reset_Supported = ZW_CLASS_METER_RESET_SUPPORTED.NO
                    End If
                    ' Only the low nibble of byte 1 is kept, so &HF5 and &H05 give the same scale
                    ' mask.
                    _Scale_Supported = _frame2(1) And &HF '00001111 ' to 4-bits
                    ' Set last, so an exception anywhere above leaves Populated as it was.
                    _populated = True
                Catch ex As Exception
                    ' Errors go both to the monitor log and to debug output, and the exception is
                    ' not passed on to the caller.
                    WriteMon("Z-Wave Error", "Exception populating METER SUPPORTED class: " & ex.Message, "")
                    fDEBUG_ZW("Exception populating METER SUPPORTED class: " & ex.Message)
                End Try
            End Set
        End Property

        Public ReadOnly Property Reset_Supported() As ZW_CLASS_METER_RESET_SUPPORTED
            Get
                ' The gate on _populated makes a never-populated object answer UNKNOWN, whatever
                ' the field holds.
                If Not _populated Then Return ZW_CLASS_METER_RESET_SUPPORTED.UNKNOWN
                Return _Reset_Supported
            End Get
        End Property
        Public ReadOnly Property Meter_Type() As ZW_CLASS_METER_TYPE
            Get
                If Not _populated Then Return ZW_CLASS_METER_TYPE.UNKNOWN
                Return _Meter_Type
            End Get
        End Property
        ''' <summary>
        ''' Default property, so meter(scale) tests bit (1 &lt;&lt; scale number) of the scale mask
        ''' for the decoded meter type. Undefined scale numbers, and meters whose type is UNKNOWN
        ''' (including an object never populated), give NOT_SUPPORTED.
        ''' </summary>
        Default Public ReadOnly Property Scale_Supported(ByVal Scale As ZW_CLASS_METER_V2_SCALE) As ZW_CLASS_METER_SCALE_SUPPORTED_VALUES
            Get
                ' Scale numbers 0 to 3 and &HF are defined. &HF (UNKNOWN) passes this check but
                ' matches no Case below, so it still ends as NOT_SUPPORTED; a value such as 7
                ' stops here.
                If Not System.Enum.IsDefined(GetType(ZW_CLASS_METER_V2_SCALE), Scale) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                Select Case _Meter_Type
                    ' Worked case: after Populate with {&H81, &H05}, kWh (bit &H1) gives
                    ' ACCUMULATED and W (bit &H4) gives INSTANT, while kVAh and Pulse give
                    ' NOT_SUPPORTED. An Integer used as an If condition is True when nonzero.
                    Case ZW_CLASS_METER_TYPE.ELECTRIC
                        Select Case Scale
                            Case ZW_CLASS_METER_V2_SCALE.ELECTRIC_kVAh
                                If (_Scale_Supported And &H2) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Else Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case ZW_CLASS_METER_V2_SCALE.ELECTRIC_kWh
                                If (_Scale_Supported And &H1) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Else Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case ZW_CLASS_METER_V2_SCALE.ELECTRIC_Pulse
                                If (_Scale_Supported And &H8) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Else Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case ZW_CLASS_METER_V2_SCALE.ELECTRIC_W
                                If (_Scale_Supported And &H4) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.INSTANT Else Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case Else
                                Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                        End Select
                    ' Gas and water reuse the ELECTRIC_ names because scale numbers are shared;
                    ' for example, ELECTRIC_kVAh equals GAS_cuF (1). Gas has no case for number 2
                    ' (GAS_Reserved), so that scale is NOT_SUPPORTED even when bit &H4 is set.
                    Case ZW_CLASS_METER_TYPE.GAS
                        Select Case Scale
                            Case ZW_CLASS_METER_V2_SCALE.ELECTRIC_kVAh
                                If (_Scale_Supported And &H2) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Else Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case ZW_CLASS_METER_V2_SCALE.ELECTRIC_kWh
                                If (_Scale_Supported And &H1) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Else Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case ZW_CLASS_METER_V2_SCALE.ELECTRIC_Pulse
                                If (_Scale_Supported And &H8) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Else Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case Else
                                Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                        End Select
                    ' Water checks all four bits, including number 2 (WATER_USGal), against the
                    ' same mask positions as electric.
                    Case ZW_CLASS_METER_TYPE.WATER
                        Select Case Scale
                            Case ZW_CLASS_METER_V2_SCALE.ELECTRIC_kVAh
                                If (_Scale_Supported And &H2) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Else Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case ZW_CLASS_METER_V2_SCALE.ELECTRIC_kWh
                                If (_Scale_Supported And &H1) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Else Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case ZW_CLASS_METER_V2_SCALE.ELECTRIC_Pulse
                                If (_Scale_Supported And &H8) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Else Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case ZW_CLASS_METER_V2_SCALE.ELECTRIC_W
                                If (_Scale_Supported And &H4) Then Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Else Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                            Case Else
                                Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                        End Select
                    Case Else
                        Return ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
                End Select
            End Get
        End Property
    End Class
    ''' <summary>
    ''' UNKNOWN is 9, outside the 0 and 1 that a decode produces, so it cannot be confused with a
    ''' decoded answer.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_METER_RESET_SUPPORTED
        YES = 1
        NO = 0
        UNKNOWN = 9
    End Enum
    <Serializable()> _
    Public Enum ZW_CLASS_METER_TYPE
        ELECTRIC = &H1
        GAS = &H2
        WATER = &H3
        UNKNOWN = 0 ' /* Used in Meter SUPPORTED REPORT. */
        ELECTRIC_METER = ELECTRIC : GAS_METER = GAS : WATER_METER = WATER ' the names clsZwave.NodeLevel/SetNewLevel and ZWave_Devices.CommandClasses read
    End Enum
    ''' <summary>
    ''' Bit masks for the scale nibble. Each mask is 1 shifted by the matching V2 scale number; for
    ''' example, ELECTRIC_W is scale 2 and mask &amp;H4. The names that share a mask share its
    ''' value.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_METER_SCALE_SUPPORTED
        ELECTRIC_kWh = &H1
        GAS_cuM = &H1
        WATER_cuM = &H1
        ELECTRIC_kVAh = &H2
        GAS_cuF = &H2
        WATER_cuF = &H2
        ELECTRIC_W = &H4
        GAS_Reserved = &H4
        WATER_USGal = &H4
        ELECTRIC_Pulse = &H8
        GAS_Pulse = &H8
        WATER_Pulse = &H8
    End Enum
    ''' <summary>
    ''' Scale numbers 0 to 3 whose meaning depends on the meter type. Names for the same number are
    ''' equal across meters; for example, ELECTRIC_W, GAS_Reserved and WATER_USGal are all 2.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_METER_V2_SCALE
        ELECTRIC_kWh = &H0
        ELECTRIC_kVAh = &H1
        ELECTRIC_W = &H2
        ELECTRIC_Pulse = &H3

        GAS_cuM = &H0
        GAS_cuF = &H1
        GAS_Reserved = &H2
        GAS_Pulse = &H3

        WATER_cuM = &H0
        WATER_cuF = &H1
        WATER_USGal = &H2
        WATER_Pulse = &H3

        UNKNOWN = &HF ' /* Used to note invalid Scale was requested. */
        kWh = ELECTRIC_kWh : kVAh = ELECTRIC_kVAh : Watt = ELECTRIC_W : PULSE_COUNT = ELECTRIC_Pulse ' the names ZWave_Devices.CommandClasses reads
    End Enum
    ''' <summary>
    ''' A shorter scale list whose values match ZW_CLASS_METER_V2_SCALE for each name the two share,
    ''' including UNKNOWN at &amp;HF.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_METER_SCALE
        ELECTRIC_KwH = &H0
        GAS_cuM = &H0
        WATER_cuM = &H0

        WATER_cuF = &H1

        WATER_USGal = &H2

        UNKNOWN = &HF ' /* Used to note invalid Scale was requested. */
    End Enum
    ''' <summary>
    ''' The three answers that Scale_Supported gives. NOT_SUPPORTED is 0, so a default value reads
    ''' as not supported.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_METER_SCALE_SUPPORTED_VALUES
        NOT_SUPPORTED = 0
        ACCUMULATED = 1
        INSTANT = 2
    End Enum
    <Serializable()> _
    Public Enum ZW_CLASS_METER
        ''' <summary>
        ''' Command ids listed out of order: GET 1, REPORT 2, SUPPORTED_GET 3, SUPPORTED_REPORT 4,
        ''' RESET 5.
        ''' </summary>
        METER_GET = &H1
        METER_REPORT = &H2
        METER_RESET = &H5
        METER_SUPPORTED_GET = &H3
        METER_SUPPORTED_REPORT = &H4
    End Enum
    <Serializable()> _
    Public Enum ZW_CLASS_METER_PULSE
        METER_PULSE_GET = &H4
        METER_PULSE_REPORT = &H5
    End Enum
    <Serializable()> _
    Public Enum ZW_CLASS_METER_RATES
        IMPORT_CONSUMED = &H1
        EXPORT_PRODUCED = &H2
        ''' <summary>
        ''' UNKNOWN is 0, so an unset rate reads as unknown.
        ''' </summary>
        UNKNOWN = &H0
    End Enum


    <Serializable()> _
    Public Enum ZW_CLASS_MULTI_INSTANCE
        MULTI_INSTANCE_GET = &H4
        MULTI_INSTANCE_REPORT = &H5
        MULTI_INSTANCE_CMD_ENCAP = &H6
    End Enum

    <Serializable()> _
    Public Enum ZW_DOOR_LOCK_MODE
        ''' <summary>
        ''' The mode byte is built from parts: &amp;H1 adds a timeout, &amp;H10 marks inside and
        ''' &amp;H20 outside, so &amp;H21 is outside with timeout. &amp;H00 and &amp;HFF are the
        ''' plain unlocked and locked values.
        ''' </summary>
        Door_UNLOCKED_WITH_TIMEOUT = &H1                      '0x01  /* DOOR_UNLOCKED_WITH_TIMEOUT in Mode required byte, which is followed by Outside and inside byte.  */
        Door_UNLOCKED_INSIDE = &H10
        Door_UNLOCKED_INSIDE_WITH_TIMEOUT = &H11
        Door_UNLOCKED_OUTSIDE = &H20
        Door_UNLOCKED_OUTSIDE_WITH_TIMEOUT = &H21
        Door_UNLOCKED = &H0
        Door_LOCKED = &HFF

    End Enum


    <Serializable()> _
    Public Enum ZW_CLASS_USER_CODE
        USER_CODE_SET = &H1
        USER_CODE_GET = &H2
        USER_CODE_REPORT = &H3
        USER_CODE_USERS_NUMBER_GET = &H4
        USER_CODE_USERS_NUMBER_REPORT = &H5

    End Enum

    ''' <summary>
    ''' Status of a user code slot: 0 to 2, plus &amp;HFF for a slot that is not available.
    ''' </summary>
    <Serializable()> _
    Public Enum USER_CODE_ID_STATUS
        AVAILABLE = &H0
        OCCUPIED = &H1
        RESERVED_ADMIN = &H2
        STATUS_NOT_AVAILABLE = &HFF

    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_SENSOR_ALARM
        SENSOR_ALARM_GET = &H1
        SENSOR_ALARM_REPORT = &H2
        SENSOR_ALARM_SUPPORTED_GET = &H3
        SENSOR_ALARM_SUPPORTED_REPORT = &H4
    End Enum

    ''' <summary>
    ''' Each mask is 1 shifted left by the matching value in ZW_CLASS_SENSOR_ALARM_TYPES; for
    ''' example, HEAT_ALARM 4 gives &amp;H10. NO_ALARM and ALL_ALARMS are the empty and full bytes.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_SENSOR_ALARM_MASKS
        NO_ALARM = &H0
        ALL_ALARMS = &HFF
        MASK_GENERAL_PURPOSE_ALARM = &H1
        MASK_SMOKE_ALARM = &H2
        MASK_CO_ALARM = &H4
        MASK_CO2_ALARM = &H8
        MASK_HEAT_ALARM = &H10
        MASK_WATER_LEAK_ALARM = &H20
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_SENSOR_ALARM_MODE
        DISABLE_ALL_ALARMS = 0
        DISABLE_IN_ALARM = 1
        DISABLE_BY_BITMASK = 2
        DISABLE_BY_BITMASK_IN_ALARM = 3
    End Enum

    ''' <summary>
    ''' Types 0 to 5 map to the masks above by the shift rule. RETURN_FIRST_ALARM_SUPPORTED
    ''' (&amp;HFF) has no mask counterpart.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_SENSOR_ALARM_TYPES
        GENERAL_PURPOSE_ALARM = &H0
        SMOKE_ALARM = &H1
        CO_ALARM = &H2
        CO2_ALARM = &H3
        HEAT_ALARM = &H4
        WATER_LEAK_ALARM = &H5
        RETURN_FIRST_ALARM_SUPPORTED = &HFF
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_SENSOR_BINARY
        'Document Number: SDS10243
        'Z-Wave Application Command Class Specification
        SENSOR_BINARY_GET = 2
        SENSOR_BINARY_REPORT = 3
    End Enum

    ''' <summary>
    ''' VERSION and SET are both 1, and the key attribute values 0 to 2 overlap the command ids.
    ''' Each value is read from its own byte.
    ''' </summary>
    <Serializable()> _
    Public Enum ZW_CLASS_SIMPLE_AV_CONTROL
        SIMPLE_AV_CONTROL_VERSION = 1
        SIMPLE_AV_CONTROL_SET = 1
        SIMPLE_AV_CONTROL_GET = 2
        SIMPLE_AV_CONTROL_REPORT = 3
        SIMPLE_AV_CONTROL_SUPPORTED_GET = 4
        SIMPLE_AV_CONTROL_SUPPORTED_REPORT = 5

        ' The Key Attributes
        AV_KEY_DOWN = &H0
        AV_KEY_UP = &H1
        AV_KEEP_ALIVE = &H2
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_SWITCH_ALL

        'Document Number: SDS10244
        'Z-Wave Application Command Class Specification
        SWITCH_ALL_SET = 1
        ''' <summary>
        ''' Commands 1 to 5. ALL_ON_PROTECT_OFF and ALL_ON_PROTECT_ON are settings, and
        ''' ALL_ON_PROTECT_ON (0) equals no command here.
        ''' </summary>
        SWITCH_ALL_GET = 2
        SWITCH_ALL_REPORT = 3

        'The Switch All On/Off Values
        SWITCH_ALL_ON = &H4
        SWITCH_ALL_OFF = &H5

        'ALL ON protection state
        ALL_ON_PROTECT_OFF = &HFF                           '/* All devices supporting ALL ON action would immediately respond to SWITCH_ALL_ON command */
        ALL_ON_PROTECT_ON = &H0                             '/* No ALL ON action */
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_MULTI_CHANNEL
        ''' <summary>
        ''' All values are command ids from 7 to 13, written in decimal except END_POINT_FIND and
        ''' its report (&amp;HB and &amp;HC, which are 11 and 12).
        ''' </summary>
        CAPABILITY_GET = 9
        CAPABILITY_REPORT = 10
        CMD_ENCAP = 13
        END_POINT_FIND = &HB '11
        END_POINT_FIND_REPORT = &HC
        END_POINT_GET = 7
        END_POINT_REPORT = 8
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_SENSOR_MULTILEVEL
        '/* Unique to Command Class.
        'Document Number: SDS10244
        'Z-Wave Application Command Class Specification.
        SENSOR_MULTILEVEL_SUPPORTED_GET_SENSOR = 1
        SENSOR_MULTILEVEL_SUPPORTED_SENSOR_REPORT = 2

        SENSOR_MULTILEVEL_SUPPORTED_GET_SCALE = 3
        SENSOR_MULTILEVEL_SUPPORTED_SCALE_REPORT = 6

        SENSOR_MULTILEVEL_GET = 4
        SENSOR_MULTILEVEL_REPORT = 5

        ''' <summary>
        ''' Layout of the size, scale and precision byte: And with the mask, then shift right by the
        ''' shift value. For example, &amp;H22 (001 00 010) gives precision 1, scale 0 and size 2;
        ''' size needs no shift because it already sits in the low bits.
        ''' </summary>
        SENSOR_MULTILEVEL_PRECISION_MASK = &HE0 '11100000
        SENSOR_MULTILEVEL_SCALE_MASK = &H18 '00011000
        SENSOR_MULTILEVEL_SIZE_MASK = &H7 '00000111

        SENSOR_MULTILEVEL_PRECISION_SHIFT = &H5
        SENSOR_MULTILEVEL_SCALE_SHIFT = &H3
        '/* Sensor Types
        SENSOR_TYPE_TEMPERATURE_SCALE_C = &H0
        ''' <summary>
        ''' SCALE_C (0) and SCALE_F (1) are scale numbers, while TEMPERATURE (1) is a sensor type.
        ''' SCALE_F and TEMPERATURE share 1 but are read from different bytes.
        ''' </summary>
        SENSOR_TYPE_TEMPERATURE_SCALE_F = &H1
        SENSOR_TYPE_TEMPERATURE = &H1
    End Enum
    ''' <summary>
    ''' Sensor type numbers 1 to &amp;H1F, one per name, apart from the Temperature alias of
    ''' Air_Temperature.
    ''' </summary>
    Public Enum ZW_Multilevel_Sensor_Type
        Air_Temperature = &H1                      '/* Numerous Scale 0 = Celsius, 1 = Fahrenheit */
        General_Purpose = &H2
        Luminance = &H3
        Power = &H4
        Relative_Humidity = &H5
        Velocity = &H6
        Direction = &H7
        Atmospheric_Pressure = &H8
        Barometric_Pressure = &H9
        Solar_Radiation = &HA
        Dew_Point = &HB
        Rain_Rate = &HC
        Tide_Level = &HD
        Weight = &HE
        Voltage = &HF
        Current = &H10                     '/* 16 decimal */
        CO2_Level = &H11
        Air_Flow = &H12
        Tank_Capacity = &H13
        Distance = &H14
        Angle_Position = &H15
        Rotation = &H16
        Water_Temperature = &H17
        Soil_Temperature = &H18
        Seismic_Intensity = &H19
        Seismic_Magnitude = &H1A
        Ultraviolet = &H1B
        Electrical_Resistivity = &H1C
        Electrical_Conductivity = &H1D
        Loudness = &H1E
        Moisture = &H1F
        Temperature = Air_Temperature ' the name clsZwave.SupportedReports/SensorMeter read
    End Enum


    <Serializable()> _
    Public Enum ZW_CLASS_BATTERY
        BATTERY_GET = &H2
        BATTERY_REPORT = &H3
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_CLOCK

        CLOCK_SET = &H4
        CLOCK_GET = &H5
        CLOCK_REPORT = &H6

        'Mask for the day of the week
        CLOCK_WEEKDAY_MASK = &HE0                           '/* 3-bits / defined in ZW_basis_api.h:61 - 11100000 */
        ''' <summary>
        ''' Together with WEEKDAY_MASK and HOUR_MASK, this splits one byte. For example, &amp;H6F
        ''' gives weekday (&amp;H6F And &amp;HE0) &gt;&gt; 5 = 3 and hour &amp;H6F And &amp;H1F =
        ''' 15.
        ''' </summary>
        CLOCK_WEEKDAY_SHIFT = &H5
        CLOCK_HOUR_MASK = &H1F                              '/* 5-bits / defined in ZW_basis_api.h:59 - 00011111 */

    End Enum


    ''' <summary>
    ''' 0 is normal power and each step lowers output by one more dB, up to 10, the minimum. Values
    ''' outside 0 to 10 have no name.
    ''' </summary>
    Public Enum ZW_Powerlevel
        normalPower = 0
        minus1dB = 1
        minus2dB = 2
        minus3dB = 3
        minus4dB = 4
        minus5dB = 5
        minus6dB = 6
        minus7dB = 7
        minus8dB = 8
        minus9dB = 9
        minPower = 10
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_POWERLEVEL
        POWERLEVEL_SET = &H1
        POWERLEVEL_GET = &H2
        POWERLEVEL_REPORT = &H3
        POWERLEVEL_TEST_NODE_SET = &H4
        POWERLEVEL_TEST_NODE_GET = &H5
        POWERLEVEL_TEST_NODE_REPORT = &H6

        ''' <summary>
        ''' Test results 0 to 2 share numbers with the command ids. ZW_TEST_NOT_A_NODEID is 0 like
        ''' ZW_TEST_FAILED, and 0 is also an id that ValidNode rejects.
        ''' </summary>
        ZW_TEST_FAILED = &H0
        ZW_TEST_SUCCES = &H1
        ZW_TEST_INPROGRESS = &H2
        ZW_TEST_NOT_A_NODEID = &H0  'Was in the Test Application.
    End Enum

    <Serializable()> _
    Public Enum ZW_CLASS_WINDOW_COVERING
        '/*MTP = Move to Position */
        BASIC_WINDOW_COVERING_START_LEVEL_CHANGE = &H1
        ''' <summary>
        ''' BASIC_WINDOW_COVERING_START_LEVEL_CHANGE and MOVE_TO_POSITION_WINDOW_COVERING_SET are
        ''' both 1, so the value alone does not say which of the two is meant.
        ''' </summary>
        MOVE_TO_POSITION_WINDOW_COVERING_SET = &H1
        MOVE_TO_POSITION_WINDOW_COVERING_GET = &H2
        MOVE_TO_POSITION_WINDOW_COVERING_REPORT = &H3
    End Enum

    ''' <summary>
    ''' Holds the three fields of a size byte and converts both ways: Decode splits a byte into the
    ''' fields and SetpointConfigByte packs them back. Neither property changes HasBeenSet.
    ''' </summary>
    <Serializable()> _
    Public Class ZWSensor_PrecisionScaleSize
        Inherits MarshalByRefObject
        Public Precision As Byte '3-bits
        Public Scale As Byte '2-bits
        Public Size As Byte '3-bits
        Public HasBeenSet As Boolean = False
        ''' <summary>
        ''' Worked example: Precision 2, Scale 1 and Size 2 give 2 &lt;&lt; 5 = &amp;H40, (1 And 3)
        ''' &lt;&lt; 3 = &amp;H08 and 2 And 7 = 2, which sum to &amp;H4A. Decode(&amp;H4A) returns
        ''' the same three fields.
        ''' </summary>
        Public ReadOnly Property SetpointConfigByte() As Byte
            Get
                Dim outputByte As Byte
                ' A shift on a Byte drops bits pushed past bit 7, so only the low three bits of
                ' Precision survive; Precision 9 packs the same as 1.
                outputByte = Precision << 5 'Will bump the 3-bits to the leftmost position: 00000111 becomes 11100000
                ' Scale is masked to two bits before the shift, so Scale 5 packs the same as 1.
                Dim ScaleByte As Byte = CByte((Scale And (3)) << 3) '00000011 = 3 (but stays next to scale), then shift left 3 Becomes 00011000
                outputByte = outputByte Or ScaleByte
                ScaleByte = Size And (7) '00000111 = 7 - Isolates lower 3 bits
                outputByte = outputByte Or ScaleByte
                Return outputByte
            End Get
        End Property
        ''' <summary>
        ''' Overwrites all three fields from one byte, using the same masks as the precision, scale
        ''' and size members of ZW_CLASS_SENSOR_MULTILEVEL.
        ''' </summary>
        Public WriteOnly Property Decode() As Byte
            Set(ByVal value As Byte)
                Size = value And 7 '00000111 = 7 - Isolates lower 3-bits
                Scale = (value And 24) >> 3     '00011000 = 24 - Isolates 4th & 3rd bit, then shift right 3 Bumps a lower scale from bit-3 to bit-0 (00011000 -> 00000011)
                Precision = (value And 224) >> 5    '11100000 = 224 - Isolates 8th, 7th, & 6th bit, then shift right 5 Bumps Leftmost Bits all the way to the right.
            End Set
        End Property
    End Class

#End Region

End Module
