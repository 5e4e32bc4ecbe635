' Names of ZW_Constants that the Z-Wave code reads at module level but that ZW_Constants.vb holds
' only as members of its enums (FUNC_ID, ZW_Command_Classes_OLD ...), and two small enums it lacks.

Partial Public Module ZW_Constants

    ' The serial-API function ids the request builders of ZwaveAPI.Requests put in byte 2 of a frame.
    Public Const FUNC_ID_SERIAL_API_GET_INIT_DATA As Byte = FUNC_ID.FUNC_ID_SERIAL_API_GET_INIT_DATA
    Public Const FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION As Byte = FUNC_ID.FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION
    Public Const FUNC_ID_SERIAL_API_GET_CAPABILITIES As Byte = FUNC_ID.FUNC_ID_SERIAL_API_GET_CAPABILITIES
    Public Const FUNC_ID_SERIAL_API_SOFT_RESET As Byte = FUNC_ID.FUNC_ID_SERIAL_API_SOFT_RESET
    Public Const FUNC_ID_ZW_GET_VERSION As Byte = FUNC_ID.FUNC_ID_ZW_GET_VERSION
    Public Const FUNC_ID_ZW_MEMORY_GET_ID As Byte = FUNC_ID.FUNC_ID_MEMORY_GET_ID
    Public Const FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO As Byte = FUNC_ID.FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO
    Public Const FUNC_ID_ZW_REQUEST_NODE_INFO As Byte = FUNC_ID.FUNC_ID_ZW_REQUEST_NODE_INFO
    Public Const FUNC_ID_ZW_ADD_NODE_TO_NETWORK As Byte = FUNC_ID.FUNC_ID_ZW_ADD_NODE_TO_NETWORK
    Public Const FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK As Byte = FUNC_ID.FUNC_ID_ZW_REMOVE_NODE_FROM_NETWORK
    Public Const FUNC_ID_ZW_REMOVE_FAILED_NODE_ID As Byte = FUNC_ID.FUNC_ID_ZW_REMOVE_FAILED_NODE_ID
    Public Const FUNC_ID_ZW_NEW_CONTROLLER As Byte = FUNC_ID.FUNC_ID_ZW_NEW_CONTROLLER
    Public Const FUNC_ID_ZW_SET_LEARN_MODE As Byte = FUNC_ID.FUNC_ID_ZW_SET_LEARN_MODE
    Public Const FUNC_ID_ZW_ASSIGN_RETURN_ROUTE As Byte = FUNC_ID.FUNC_ID_ZW_ASSIGN_RETURN_ROUTE
    Public Const FUNC_ID_ZW_DELETE_RETURN_ROUTE As Byte = FUNC_ID.FUNC_ID_ZW_DELETE_RETURN_ROUTE
    Public Const FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE As Byte = FUNC_ID.FUNC_ID_ZW_REQUEST_NODE_NEIGHBOR_UPDATE
    Public Const FUNC_ID_GET_ROUTING_TABLE_LINE As Byte = FUNC_ID.FUNC_ID_GET_ROUTING_TABLE_LINE

    ' Command-class ids read by name (clsZwave.Configuration, ZwaveAPI.Requests).
    Public Const ZW_COMMAND_CLASS_CONFIGURATION As Byte = ZW_Command_Classes_OLD.COMMAND_CLASS_CONFIGURATION
    Public Const ZW_COMMAND_CLASS_PROTECTION As Byte = ZW_Command_Classes_OLD.COMMAND_CLASS_PROTECTION
    Public Const ZW_COMMAND_CLASS_WAKE_UP As Byte = ZW_Command_Classes_OLD.COMMAND_CLASS_WAKE_UP
    Public Const COMMAND_CLASS_MANUFACTURER_SPECIFIC As Byte = ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_SPECIFIC
    Public Const COMMAND_CLASS_MARK As Byte = ZW_Command_Classes_OLD.COMMAND_CLASS_MARK

    ''' <summary>
    ''' The character presentation byte of a node name/location set: 0 standard ASCII, 2 UTF-16.
    ''' </summary>
    Public Enum ZW_Char_Encoding As Byte
        ASCII = 0
        UNICODE_UTF16 = 2
    End Enum

    ''' <summary>
    ''' Sensor multilevel version 2+ commands: get the supported sensor types, get the supported
    ''' scales of a type.
    ''' </summary>
    Public Enum ZW_CLASS_SENSOR_MULTILEVEL_COMMANDS_VERSION2 As Byte
        ZensysZWaveCmd_SensorMultiLevelGetSupportedSensor = ZW_CLASS_SENSOR_MULTILEVEL.SENSOR_MULTILEVEL_SUPPORTED_GET_SENSOR
        ZensysZWaveCmd_SensorMultilevelSupportedScaleGet = ZW_CLASS_SENSOR_MULTILEVEL.SENSOR_MULTILEVEL_SUPPORTED_GET_SCALE
    End Enum

End Module
