Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Class Level Structures / Classes"

    Friend Structure Get_Associations_Return
        Public GroupID As Integer
        Public MaxNodes As Integer
        Public NodeList As Integer()
    End Structure

    Public Class SetLevelData
        Public dv As Classes.DeviceClass
        Public level As Integer
        Public ScaleText As String
        Public SensorType As Integer
        Public Frame As Byte()
        Public ccType As Zensys.ZWave.CommandClasses.Types
        Public Instance As Integer
        Public commit As Boolean
        Public DeviceSetBravoBex As Boolean

        Sub New()
            ScaleText = ""
            ' The -1 values mark SensorType and Instance as not set.
            SensorType = -1
            Instance = -1
            DeviceSetBravoBex = False
        End Sub
    End Class

    Friend Class clsZWCI_Data
        Public dvParent As Classes.DeviceClass = Nothing
        Public Kids() As Classes.DeviceClass = Nothing
    End Class

#Region "Association Commands queue entries"

#Region "Cooper Thermostat Scene Objects"

    Friend Class Cooper_Therm_Obj
        Public ZWNodeID As Integer
        Public ThermID As Integer
        Public Modes As Byte()
        Public FanModes As Byte()
        Public Setpoints As Byte()
    End Class

    Friend Class Cooper_Therm_Scene
        Public ZWNodeID As Integer
        Public SceneID As Integer
        Public dvRef As Integer
        Public DeviceUIIndex As Integer
        Public SceneUIIndex As Integer
        Public ThermMode As ZwaveAPI.ZW_Therm_Modes
        Public ThermFanMode As ZwaveAPI.ZW_Therm_Fan_Modes
        Public ThermScale As Boolean
        Public ThermSetpoint As Double
        Public EV As Classes.EventClass = Nothing
    End Class

#End Region

#End Region

#Region "General Classes, enums etc"
    Public Class zwque_entry
        Public command_type As command_type_values
        Public dv As Classes.DeviceClass = Nothing  'device re: assoc and Exec commands
        Public hc As String
        Public dc As String
        Public returned_level As Integer 'level returned to caller when asked with a command type GET_NODE_LEVEL
        Public command As Integer
        Public brightness As Integer
        Public response_bytes() As Byte
        Public response_string As String
        Public response_boolean As Boolean
        Public response_integer As Integer
        ''' <summary>
        ''' A waiting caller polls this flag, so it must be set only after returned_level is filled.
        ''' </summary>
        Public completed As Boolean
        ''' <summary>
        ''' -1 marks an entry with no node assigned yet.
        ''' </summary>
        Public nodeid As Integer = -1
        Public dest_nodeid As Integer
        Public data_bytes() As Byte
        Public data_string As String
        Public data_length As Integer
        Public Func_ID As Integer = 0
        Public MoreMatch() As Byte = Nothing
        Public wait As Boolean
        Public RemoveNonRepeatingNodes As Boolean
        Public TransmitOptions As ZwaveAPI.transmit_options_values
        Public Secure As ZWSecureTrans = ZWSecureTrans.Undefined
        Public CommandStarted As Date = Nothing
        Public SecondTime As Boolean = False
    End Class

    <Serializable()> _
    Public Enum eWaitOrNot
        Wait = 1
        DoNotWait = 2
    End Enum

    Public Enum ZWSecureTrans
        Undefined = 0
        Secure = 1
        UnSecured = 2
    End Enum

    Friend Enum GetNodeLevelType
        AV_Control_Point = 0
        Battery = 1
        Door_Lock = 2
        Window_Covering = 3
        Sensor_Multilevel = 4
        Sensor_Binary = 5
        Remote_Switch = 6
        Switch_Multilevel = 7
        Switch_Binary = 8
        Entry_Control = 9
        Thermostat = 10
        Meter = 11
        Meter_Pulse = 12
        zzz_Undefined = 13
        ' The names Request_Node_Level_Real (clsZwave.NodeLevel.vb) reads:
        DoorLock = Door_Lock : EntryControl = Entry_Control : BinarySensor = Sensor_Binary : MultilevelSensor = Sensor_Multilevel : WindowCover = Window_Covering
        Switch = Switch_Binary : Basic = Remote_Switch : ScreenMD = AV_Control_Point
    End Enum

    Public Enum SimpleAVKeyCommands As Byte
        KEY_DOWN = 0
        KEY_UP = 1
        KEY_KEEP_ALIVE = 2
    End Enum

    Public Enum command_type_values
        EXEC_HC_DC = 0
        POLL_NODE = 1
        SEND_RAW_STRING = 2
        SEND_RAW_BYTES = 3
        SEND_RAW_BYTES_MULTI = 4
        START_REPLICATION_RECV = 5
        GET_NODE_LEVEL = 6
        REQUEST_NEIGHBOR_UPDATE = 7
        REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS = 8
        REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly = 9
        REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS = 10
        REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly = 11
        ADD_NODE_STOP = 12
        START_REPLICATION_SEND = 13
        SEND_PROTOCOL_RAW = 14
        GET_ROUTING_INFO = 15
        NULL_COMMAND = 16
        DELETE_RETURN_ROUTES = 17
        ADD_RETURN_ROUTES = 18
        START_REPLICATION_SEND_MAKE_PRIMARY = 19
        GET_NODEINFO = 20 'Get Node Information Data 
        GET_ASSOCIATION_GROUPINGS_LIMIT = 21
        SET_INDICATOR = 22
        GET_INDICATOR = 23
        REMOVE_FAILED_NODE = 24
        GET_CONTROLLER_INFO = 25
        ADD_NODE_TO_NETWORK = 26
        NODE_STOP = 27
        REMOVE_NODE_FROM_NETWORK = 28
        GET_MULTI_CHANNEL_ASSOCIATION_GROUPINGS_LIMIT = 29
        ' The names the queue handler (ExecThreadProc, clsZwave.ExecThread.vb) reads for the commands queued above:
        AllLevels = EXEC_HC_DC : SEND_RAW_BYTES_ZWAPI = SEND_RAW_BYTES : SEND_RAW_BYTES_BYTES = SEND_PROTOCOL_RAW : ADD_NODE_TO_NETWORK_REAL = ADD_NODE_STOP
        ASSIGN_RETURN_ROUTE = ADD_RETURN_ROUTES : DELETE_RETURN_ROUTE = DELETE_RETURN_ROUTES : GET_NODE_PROTOCOL_INFO = GET_NODEINFO : Get_AG_Max = GET_ASSOCIATION_GROUPINGS_LIMIT
        Get_Controller_Route = GET_ROUTING_INFO : Send_NULL = NULL_COMMAND : REQUEST_NEIGHBOR_UPDATE_Only = REQUEST_NEIGHBOR_UPDATE
    End Enum

#End Region

#Region "Radio Thermostat Enums and Structures"
    Friend Enum cooper_days
        Monday = 0
        Tuesday = 1
        Wednesday = 2
        Thursday = 3
        Friday = 4
        Saturday = 5
        Sunday = 6
        Everyday = 7
        WeekDay = 8
        Weekend = 9
    End Enum

    Friend Enum cooper_event_types
        OneTime = 0
        Rcurring = 1
    End Enum

#End Region

#Region "Leviton Enums"
    Friend Enum Leviton_LED_Mask
        Red_1_Top_Set = &H10 '00010000 (16)
        Red_2_Set = &H20     '00100000 (32)
        Red_3_Set = &H40     '01000000 (64)
        Red_4_Bottom_Set = &H80 '10000000 (128)

        Green_1_Top_Set = &H1    '00000001 (1)
        Green_2_Set = &H2        '00000010 (2)
        Green_3_Set = &H4        '00000100 (4)
        Green_4_Bottom_Set = &H8 '00001000 (8)

        ''' <summary>
        ''' Amber sets both the red and green bit of the same LED, e.g. 0x11 = 0x10 Or 0x01.
        ''' </summary>
        Amber_1_Top_Set = &H11 '00010001 (17)
        Amber_2_Set = &H22     '00100010 (34)
        Amber_3_Set = &H44      '01000100 (68)
        Amber_4_Bottom_Set = &H88 '10001000 (136)

        ''' <summary>
        ''' The ALL masks OR the four positions of one colour, e.g. 0xF0 = 0x10 Or 0x20 Or 0x40 Or
        ''' 0x80.
        ''' </summary>
        Red_ALL_Set = &HF0 '11110000 (240)
        Green_ALL_Set = &HF    '00001111 (15)
        Amber_ALL_Set = &HFF    '11111111 (255)
    End Enum
#End Region

#Region "Home Health types"
    Private Structure ZHealthStat
        Dim DeviceName As String
        Dim NodePresent As Boolean
        Dim RNNUSuccess As Integer
        Dim RNNUFailure As Integer
        Dim NOPSuccess As Integer
        Dim NOPFailure As Integer
        Dim Controller As Boolean
    End Structure
#End Region

#Region "Home Scan Types"

    Public Enum transfer_modes
        LAST_TRANSFER_SEND = 0
        LAST_TRANSFER_RECEIVE = 1
        LAST_TRANSFER_UNINITIALIZED = -1
    End Enum


    ''' <summary>
    ''' Holds each nodes seek state, level, etc.
    ''' </summary>
    ''' <remarks></remarks>
    Private Structure clsNodeChangeEvent
        Dim NodeID As Integer  ' Zwave nodes ID
        Dim Level_Or_Duration As Integer  ' seek level
        Dim Scene_ID As Integer
        Dim Command_Class As Zensys.ZWave.CommandClasses.Types
        Dim InterfaceNode As Integer
        Dim Payload As Byte()    ' Used for Debugging.
    End Structure

    Public Enum zwave_operation
        learning = 1
        resetting = 2
        busy = 3
    End Enum

#End Region

#Region "ZWAPI Class"
    Friend Structure ZWAPINodes
        Dim ZWAPI As ZwaveAPI
        Dim Nodes As String
        Dim colNodes As List(Of String)
    End Structure
#End Region

#Region "WakeUp Object"
    Friend Structure WakeUp_Object
        Dim NodeID As Integer
        Dim DateTime As Date
    End Structure
#End Region

#Region "Node Enumerations"
    Friend Enum enum_Get_Node_List
        By_Name = 0
        By_NodeNumber = 1
    End Enum
#End Region

#Region "Full Speed Structures"
    Public Enum ZWave_Node_Speed
        Unknown = 0
        Speed_9600 = 1
        Speed_40000 = 2
    End Enum
#End Region

#End Region

#Region "Node Type Methods"

    ''' <summary>
    ''' Checks to see if a node is a Cooper Scene Controller
    ''' It is Cooper
    ''' Mfg ID: 26
    ''' Type ID: 22349
    ''' Product ID: 0
    ''' Command Class: 0x2D (45)
    ''' List of possible devices: ZSE15 
    ''' </summary>
    ''' <param name="dv">Node (Device) number to check.</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsCooperSceneController(ByRef dv As Classes.DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        ' Matches the exact Cooper IDs, or any Mfg 26 device whose known class list includes
        ' SCENE_CONTROLLER_CONF.
        If dv.zwave_MFG_ID = 26 And dv.zwave_MFG_Prod_Type = 22349 And dv.zwave_MFG_Prod_ID = 0 Then
            Return True
        ElseIf dv.zwave_MFG_ID = 26 Then
            ' The class list is consulted only when it has been received. Until then only the
            ' exact ID match applies.
            If dv.ZWave_Classes_Present = True Then
                If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.SCENE_CONTROLLER_CONF) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Checks to see if a node is a Home Manageables Temp/Humidity sensor (Motoeye devices MfgID: 112 (0x70) or MfgId:96 (0x60) )
    ''' </summary>
    ''' <param name="dv">Node (Device) number to check.</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsHomeManageablesTempHumidity(ByRef dv As Classes.DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        ' Either manufacturer ID qualifies, with Prod Type 6 and Prod ID 1 required in both cases.
        If dv.zwave_MFG_ID = 96 Or dv.zwave_MFG_ID = 112 Then
            If dv.zwave_MFG_Prod_ID = 1 And dv.zwave_MFG_Prod_Type = 6 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Checks to see if a node is Multi Channel.
    ''' </summary>
    ''' <param name="dv">Device instance number to check.</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsMultiChannel(ByRef dv As Classes.DeviceClass) As Boolean

        ' A missing device is treated as multi-channel.
        If dv Is Nothing Then Return True

        Return dv.MISC_Check(Global_Enums.dvMISC.MISC_UNUSED_03)

    End Function

    ''' <summary>
    ''' Is the device (node) Multi Channel.
    ''' </summary>
    ''' <param name="NodeID">Node Number to check.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsMultiChannel(ByVal NodeID As Integer) As Boolean

        ' Returns True when no devices are found, when the lookup throws, or when no Z-Wave device
        ' with a valid node ID is found. Otherwise the first such device decides.
        Dim devices() As Classes.DeviceClass = Nothing
        Try
            devices = ZWave_Utils.Find_Devices_Using_ZWave_NodeID(NodeID)

        Catch ex As Exception
            devices = Nothing
        End Try

        If devices Is Nothing Then Return True
        If devices.Length < 1 Then Return True

        For Each dv In devices

            If dv Is Nothing Then Continue For

            If dv.MISC_Check(Global_Enums.dvMISC.ZWAVE) = True And ZW_Constants.ValidNode(dv.zwave_nodeid) = True Then
                Return IsMultiChannel(dv)
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Checks to see if a node is a Fortrez Valve (Water Shutoff Valve)
    ''' </summary>
    ''' <param name="dv">Node (Device) number to check.</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsFortrezZValve(ByRef dv As Classes.DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        If dv.zwave_MFG_ID = 132 Then
            If dv.zwave_MFG_Prod_Type = 531 Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Checks to see whether a node is a Fortrex Siren
    ''' </summary>
    ''' <param name="dv">An instance of DeviceClass which describes the Node we wish to test.</param>
    ''' <returns>Boolean</returns>
    Friend Shared Function IsFortrezZSiren(ByRef dv As Classes.DeviceClass) As Boolean
        If dv Is Nothing Then Return False

        If dv.zwave_MFG_ID = 132 Then
            If dv.zwave_MFG_Prod_Type = 787 Then Return True '0x0313: SEDT EZMB Outside Siren 3 Tone Z-Wave
            If dv.zwave_MFG_Prod_Type = 785 Then Return True '0x0311: SEDT OSS Outside Siren 3 Tone Z-Wave
            If dv.zwave_MFG_Prod_Type = 819 Then Return True '0x0333: SEDT JSS Outside Siren 3 Tone Z-Wave
            If dv.zwave_MFG_Prod_Type = 817 Then Return True '0x0331: SEDT JSS Inside Siren 3 Tone Z-Wave
        End If

        Return False
    End Function

    ''' <summary>
    ''' Checks to see if a node is HSM100 Hub Device (Mfg ID 30 or 12, Prod Type 02, Prod ID 01)
    ''' </summary>
    ''' <param name="dv">Node (Device) number to check.</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsHSM100(ByRef dv As Classes.DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        If dv.zwave_MFG_ID = 30 Then 'eZEX
            If dv.zwave_MFG_Prod_Type = 2 And dv.zwave_MFG_Prod_ID = 1 Then
                Return True
            End If
        End If

        ' For Mfg 12, any Prod ID above 2 also satisfies IsHSM101, so both checks return True for
        ' those devices.
        If dv.zwave_MFG_ID = 12 Then 'ELK
            If dv.zwave_MFG_Prod_Type = 2 And dv.zwave_MFG_Prod_ID > 1 Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Checks to see if a node is HSM101 Hub Device (Mfg ID 30 or 12, Prod Type 02, Prod ID 02 and above)
    ''' </summary>
    ''' <param name="dv">Node (Device) number to check.</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsHSM101(ByRef dv As Classes.DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        If dv.zwave_MFG_ID = 30 Then 'eZEX
            If dv.zwave_MFG_Prod_Type = 2 And dv.zwave_MFG_Prod_ID = 2 Then
                Return True
            End If
        End If

        If dv.zwave_MFG_ID = 12 Then 'ELK
            If dv.zwave_MFG_Prod_Type = 2 And dv.zwave_MFG_Prod_ID > 2 Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Checks to see if a Horstmann device exists, The HRT4ZW is not a primary device, but a sensor for the actual device (Thermostat), this information is used within the Get Multi Level Report, as Zensys already has a command designed for Temp reporting.
    ''' </summary>
    ''' <param name="dv">Node (device) number to check.</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsHorstmann_HRT4ZW_Transmitter(ByRef dv As Classes.DeviceClass) As Boolean
        If dv Is Nothing Then Return False
        If dv.zwave_MFG_ID = 89 Then
            If dv.zwave_MFG_Prod_Type = 1 And dv.zwave_MFG_Prod_ID = 3 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Check for ASR-ZW, The HRT4ZW is not a primary device, but a sensor for the actual device (Receiver), this information is used within the Get Multi Level Report, as Zensys already has a command designed for Temp reporting.
    ''' </summary>
    ''' <param name="dv">Node (device) number to check.</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsHorstmann_HRT4ASRZW_Receiver(ByRef dv As Classes.DeviceClass) As Boolean
        If dv Is Nothing Then Return False
        If dv.zwave_MFG_ID = 89 Then
            If dv.zwave_MFG_Prod_Type = 3 And dv.zwave_MFG_Prod_ID = 1 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Checks to see if a node is a Handheld Controller that will need a configuration set, if Scene Central Control is not enabled
    ''' </summary>
    ''' <param name="dv">Node (Device) number to check.</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsHandheldController(ByRef dv As Classes.DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        ' Only generic or static controllers that are not listeners can qualify.
        If Not dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Then
            If Not dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER Then
                Return False
            End If
        End If

        If Global_Vars.gZwave.IsListener(dv) Then
            Return False
        End If

        ' When the class list is not yet known, the device is assumed to be handheld.
        If dv.ZWave_Classes_Present = True Then
            If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.SCENE_CONTROLLER_CONF) Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Checks to see if a node is a Leviton 4 Load Wall Controller (VRCS4)
    ''' 
    ''' VR4S0 Z-Wave 4 LED output and 4 Relay remotes
    ''' VRCS4 Z-Wave 4 LED secured and 4 Relay remotes
    ''' 
    ''' Mfg ID: 29
    ''' Type ID: 1792, 2048, 2304, 3328, 4352, 4608, 4864
    ''' </summary>
    ''' <param name="dv">Node (Device) number to check.</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsLevitonWallController(ByRef dv As Classes.DeviceClass) As Boolean

        Dim ProdType As Integer
        If dv Is Nothing Then Return False

        If dv.zwave_MFG_ID = 29 Then
            ' Only the high byte of Prod Type is compared. For example, 0x0D05 masks to 0x0D00
            ' (3328).
            ProdType = dv.zwave_MFG_Prod_Type And &HFF00
            If ProdType = &H700 Or ProdType = &H800 Or ProdType = &H900 Or ProdType = &HD00 Or ProdType = &H1100 Or ProdType = &H1200 _
           Or ProdType = &H1300 Then
                Return True
            Else
                ' Other Mfg 29 devices qualify only if they report SCENE_CONTROLLER_CONF.
                If dv.ZWave_Classes_Present = True Then
                    If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.SCENE_CONTROLLER_CONF) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        Else
            Return False
        End If

    End Function
#End Region

    ''' <summary>
    ''' Converts the MfgID in Integer format to it's english name in string format.
    ''' </summary>
    ''' <param name="id">Parameter 1 : ID: Integer -> Holds the MfgID that will be looked up</param>
    ''' <returns>Name of the Manufacturer : String</returns>
    ''' <remarks></remarks>
    Public Function MfgIDToString(ByVal id As Integer) As String
        Dim result As ZWave_Company.ZW_Company.MFG = CType(id, ZWave_Company.ZW_Company.MFG) ' the maker code as 004's MFG
        Dim answer As String = ""
        answer = ZWave_Company.ZW_Company.NameShort(result)
        ' Always returns a String, "" when the short name is null or empty, never Nothing.
        If String.IsNullOrEmpty(answer) Then
            Return ""
        Else
            Return answer
        End If
    End Function

    ''' <summary>
    ''' Sends MULTI_CHANNEL_ASSOCIATION_GROUPINGS_GET and returns the group count. When there is no
    ''' usable answer it returns a per-manufacturer default instead of an error. It never resends.
    ''' </summary>
    Private Function Get_Multi_Channel_Assoc_Groupings_Limit_Real(ByRef dv As Classes.DeviceClass) As Integer

        Const debug_code As Integer = 64

        Dim Frame(1) As Byte
        Dim groupings_limit As Integer
        Dim OutBytes() As Byte = Nothing
        Dim response As String = ""
        Frame(0) = &H8E
        Frame(1) = &H5 ' MULTI_CHANNEL_ASSOCIATION_GROUPINGS_GET = 5
        Try

            ' The reply is matched on class 0x8E with command byte 0x06. A False return marks
            ' failure even if OutBytes was filled.
            If Not SendRawBytesLocal(OutBytes, dv.zwave_nodeid, Frame, Frame.Length, True, &H8E, New Byte() {&H6}, ZWSecureTrans.Undefined) Then
                groupings_limit = -1
            End If

            If OutBytes Is Nothing Then
                groupings_limit = -1
            Else
                ' A 5-byte reply that decodes to "ERROR" under Encoding.Default is the send path's
                ' failure marker, not report data.
                If OutBytes.Length = 5 And System.Text.Encoding.Default.GetString(OutBytes) = "ERROR" Then
                    groupings_limit = -1
                End If
            End If

        Catch ex As Exception
            groupings_limit = -1

            'Do not retry, some devices need to timeout before you make another call, for example a fortrez siren 
        End Try

        ' Retry here means "use a fallback value". No second request is ever sent.
        Dim Retry As Boolean = False

        Dim NbrGroups As Integer = 0

        If groupings_limit = -1 Then
            Retry = True
        End If

        If Retry = False Then
            If OutBytes.Length < 3 Then
                Retry = True
            End If

            If Retry = False Then
                ' Byte 2 of the report holds the count. For example, reply 8E 06 04 gives 4
                ' groups.
                NbrGroups = OutBytes(2)
            End If

            ' A device reporting zero groups is treated like one that did not answer.
            If Retry = False And NbrGroups = 0 Then
                Retry = True
            End If

            If Retry = False Then

                If (Global_Vars.gDebug And debug_code) = debug_code Then
                    Dim sDebug As String() = {"Device ", Global_Utils.DeviceName(dv), " number of multi-channel association groups (", NbrGroups.ToString, ") obtained without an error."}
                    Global_Utils.fDEBUG_ZW(String.Concat(sDebug))
                End If

            End If

        End If

        ' Every path stores the result in dv.zwave_max_groups as well as returning it.
        If Retry = True Then
            '0x0200: Cooper All Devices - One Group - Fix
            If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER And IsCooperSceneController(dv) = True Then
                Global_Utils.WriteMon("Warning", "Device did not respond to multi max groups request, assuming 1 group", "")
                dv.zwave_max_groups = 5 'Rating 5 Great
                Return 5
            ElseIf dv.zwave_MFG_ID = 26 Then
                Global_Utils.WriteMon("Warning", "Device did not respond to multi max groups request, assuming 1 group", "")
                dv.zwave_max_groups = 1 'Rating 5 Great
                Return 1
            ElseIf dv.zwave_MFG_ID = 59 Then
                Global_Utils.WriteMon("Warning", "Device did not respond to multi max groups request, assuming 2 groups", "")
                dv.zwave_max_groups = 2 'Rating 2 Fair
                Return 2
            ElseIf Global_Vars.gZwave.IsDanfossRETBZ(dv) Then
                Global_Utils.WriteMon("Warning", "Device did not respond to multi max groups request, assuming 1 group", "")
                dv.zwave_max_groups = 1 'Rating 1 Bad
                Return 1
            Else
                Global_Utils.WriteMon("Warning", "Device did not respond to multi max groups request, assuming 3 groups", "")
                dv.zwave_max_groups = 3 'Rating 3 Expert (uknown, only reason to have this is for usage when prior to revision 2160)
                Return 3
            End If
        Else
            dv.zwave_max_groups = NbrGroups
            Return NbrGroups
        End If

    End Function

    ''' <summary>
    ''' Returns -1 when dv is Nothing, misc bit 4096 is clear, the node ID is invalid, or an
    ''' exception occurs. Otherwise it returns whatever the queue processor left in returned_level.
    ''' </summary>
    Public Function Get_Multi_Channel_Assoc_Groupings_Limit(ByRef dv As Classes.DeviceClass) As Integer

        If dv Is Nothing Then Return -1

        If (dv.misc And dvMISC.ZWAVE) = 0 Then
            Return -1
        End If

        If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then
            Return -1
        End If

        Const debug_code As Integer = 64

        If (Global_Vars.gDebug And debug_code) = debug_code Then
            Global_Utils.fDEBUG_ZW_RAW("Get_Multi_Channel_Assoc_Groupings_Limit, device: " & Global_Utils.DeviceName(dv))
        End If

        ' Only nodeid, wait and dv are set. The queue processor is expected to run the groupings
        ' request for this entry and set completed.
        Dim zw As New zwque_entry
        Try
            With zw
                .command_type = command_type_values.GET_MULTI_CHANNEL_ASSOCIATION_GROUPINGS_LIMIT
                .nodeid = dv.zwave_nodeid
                .wait = True
                .dv = dv '0x0200 Support for Cooper
            End With
            zwCmdQ.Enqueue(zw)

            ' The wait is bounded at 120,000 ms. On timeout the loop just ends and returned_level
            ' is returned, which is 0 if the queue never set it.
            Const zdelay = 120000 '120,000 = 2 minutes

            Dim SW As New Stopwatch
            SW.Start()

            Do
                If zw.completed Then Exit Do
                Threading.Thread.Sleep(10)
                ' Pumps the Windows Forms message loop so the UI keeps running while this thread
                ' waits, so other event handlers can run during the wait.
                ZWave_DoEvents()
            Loop While SW.ElapsedMilliseconds < zdelay

            Return zw.returned_level

        Catch ex As System.Threading.ThreadAbortException

        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Z-Wave Get_Multi_Channel_Assoc_Groupings_Limit failed, " & ex.Message, "")

        End Try
        Return -1

    End Function

    ''' <summary>
    ''' Decodes a multi-channel association report into node IDs. Byte 0 must be 0x8E, byte 1 must
    ''' be 0x03 and byte 2 must equal Group; byte 4 is used as the count of node-list bytes starting
    ''' at index 5. Returning Nothing from this Boolean function yields False, so a malformed frame
    ''' and a failed parse look the same to callers. ListOut is only assigned when True is returned.
    ''' </summary>
    Friend Function Interpret_Multi_Channel_Association_Report(ByVal frameIN() As Byte, ByRef ListOut As List(Of Integer), ByVal Group As Integer, Optional ByVal EndPoint As Integer = -1) As Boolean

        'For a source node with one or multiple destinations associated to the specified group within the same cc and cmd (managed 
        'on application layer). As a special case, the MULTI_CHANNEL_ASSOCIATION_REPORT frame MAY be sent without a Node ID List 
        'field. In this case, the End Point Bit Address Field MUST be present and follows the End Point Field directly.

        '1. Multi-Channel Associations tie one or more Channels on every indicated NodeID within the association Group. 
        '2. Each Next Destination Field starts with a zero byte, then the node ID then the end point ID's related to that node,
        'keeping the tuples together in the event of a lack of end point ID the multicast zero bit address is used, "0 0" . If
        'the TO field is a 1, "0 1" then the module is to include the internal PGMS that are programmed as well as all other 
        'end points.
        '
        'If no sets are returned but a [0x00 0x00], then all multi channels associated to channel zero, if no channels are returned 
        'then the list is all members of the group associated to channel Zero.
        '
        'In this class, we will report on all multi channel associations to a given end point or all end points of a specific address,
        'which may have zero entries.

        If frameIN Is Nothing Then Return Nothing
        ' Five bytes are the least that can hold class, command, group and the two count bytes
        ' read below.
        If frameIN.Length < 5 Then Return Nothing

        'Does the return frame fit this request
        If frameIN(0) <> &H8E Then Return Nothing
        If frameIN(1) <> &H3 Then Return Nothing 'Reports
        If frameIN(2) <> Group Then Return Nothing

        ' A zero in byte 3 or byte 4 means an empty group. The result is a new empty list and
        ' True, not a failure.
        If frameIN(3) = &H0 Or frameIN(4) = &H0 Then
            ListOut = New List(Of Integer)
            Return True
        End If

        ' Guards the node-list loop. For example, byte 4 = 3 reads indices 5..7, so the frame
        ' needs at least 8 bytes.
        If frameIN.Length < (frameIN(4) + 5) Then Return Nothing

        Dim Z As Integer

        'Let's pull all associated nodes out.

        Dim AssocList As New List(Of Integer)

        Dim bZeroMarked As Boolean = False

        Try

            ' Node IDs run until the first zero byte, which marks where the node/endpoint pairs
            ' begin. A zero here is a marker, not node 0.
            For Z = 5 To 4 + frameIN(4)

                If frameIN(Z) = &H0 Then ' Zero byte found, (Not true zero for zero node)
                    bZeroMarked = True
                    Exit For
                Else
                    AssocList.Add(frameIN(Z))
                End If

            Next

        Catch ex As Exception
            Global_Utils.WriteMon("Z-Wave Error", "Exception processing Multi Instance Association Report frame(A): " & ex.Message, "")
            Return False
        End Try

        ' With no EndPoint requested (default -1) or no marker, the plain node IDs before any
        ' marker are the answer.
        If EndPoint < 1 Or bZeroMarked = False Then
            ListOut = AssocList
            Return True
        End If


        'Now process returned endpoints, finding the ones we are interested in. ie End Point One (The Primary Device)
        Dim EndPointList As New List(Of Integer)
        Dim v As Integer
        Dim NodeID As Integer
        Dim EndPointFlag As Byte
        Dim MarkerIndex As Integer

        Try

            For Z = 5 To 4 + frameIN(4)

                If frameIN(Z) = &H0 Then ' Zero byte is found
                    MarkerIndex = Z
                    Exit For
                End If

            Next

            ' MarkerIndex stays 0 only if no zero was found, because the scan starts at index 5.
            If MarkerIndex = 0 Then Return False

            ' After the marker the bytes are (NodeID, endpoint) pairs read to the end of the
            ' frame, not bounded by byte 4. A trailing odd byte ends the loop with the pairs
            ' collected so far.
            For Z = MarkerIndex + 1 To frameIN.Length - 1 Step 2

                NodeID = frameIN(Z)
                If frameIN.Length <= Z + 1 Then
                    ListOut = EndPointList
                    Return True
                End If
                EndPointFlag = frameIN(Z + 1)
                ' High bit set means the low 7 bits are a bitmask, with bit 0 for endpoint 1. For
                ' example, 0x85 -> 0x05 selects endpoints 1 and 3. Endpoints above 7 can never
                ' match in this form.
                If (EndPointFlag And &H80) = &H80 Then
                    'This handles a bit mapped end point field where the lowest bit represents end point one.

                    EndPointFlag = EndPointFlag And &H7F

                    For v = 0 To 6

                        If v + 1 = EndPoint Then
                            If (EndPointFlag And (2 ^ v)) = (2 ^ v) Then
                                EndPointList.Add(NodeID)       'Include device in the array
                            End If
                        End If
                    Next

                Else

                    ' Without the high bit, the byte is a single endpoint number compared
                    ' directly.
                    If EndPointFlag = EndPoint Then
                        EndPointList.Add(NodeID)       'Include device in the array
                    End If

                End If

            Next

        Catch ex As Exception
            ' Unlike the first loop's handler, this path returns Nothing, which the caller also
            ' sees as False.
            Global_Utils.WriteMon("Z-Wave Error", "Exception processing Multi Instance Association Report frame(B): " & ex.Message, "")
            Return Nothing
        End Try

        ListOut = EndPointList

        Return True

    End Function

End Class
