' Stand-in for the outside Z-Wave command-class library (namespace Zensys.ZWave.CommandClasses):
' the command-class ids and the command ids that the Z-Wave code compares report frames against.

Namespace Zensys.ZWave.CommandClasses

    ''' <summary>
    ''' Command-class ids, the byte at offset 0 of every command frame. The values are those of
    ''' ZW_Constants.ZW_Command_Classes_OLD in the core. The callers use several naming generations
    ''' for one class (COMMAND_CLASS_SENSOR_MULTILEVEL, CLASS_SENSOR_MULTILEVEL, SENSOR_MULTILEVEL,
    ''' SensorMultilevel …), so most ids carry several names; every id has a COMMAND_CLASS_ name.
    ''' ToString of a value must give its COMMAND_CLASS_ name, as the child-device naming
    ''' (ZWave_Devices.CleanZWCommandClass) needs it. Enum.ToString picks one name of a value by a
    ''' binary search over the members sorted by value, so the name it lands on depends on the
    ''' number of members before and in each group, not on the names. The place of the
    ''' COMMAND_CLASS_ name inside each group below is the one the search lands on under Mono,
    ''' checked for every value. Adding or removing a member moves these places: check again.
    ''' </summary>
    <Serializable()>
    Public Enum Types As Byte
        COMMAND_CLASS_NO_OPERATION = &H0

        COMMAND_CLASS_BASIC = &H20
        BASIC = &H20

        CONTROLLER_REPLICATION = &H21
        COMMAND_CLASS_CONTROLLER_REPLICATION = &H21

        APPLICATION_STATUS = &H22
        COMMAND_CLASS_APPLICATION_STATUS = &H22

        COMMAND_CLASS_ZIP_SERVICES = &H23
        COMMAND_CLASS_ZIP_SERVER = &H24

        COMMAND_CLASS_SWITCH_BINARY = &H25
        SWITCH_BINARY = &H25
        SWITCH_BINARY_V1 = &H25
        CLASS_SWITCH_BINARY = &H25
        BINARY = &H25

        COMMAND_CLASS_SWITCH_MULTILEVEL = &H26
        SWITCH_MULTILEVEL = &H26
        SWITCH_MULTILEVEL_V1 = &H26
        MULTILEVEL = &H26

        SwitchAll = &H27
        COMMAND_CLASS_SWITCH_ALL = &H27

        SWITCH_TOGGLE_BINARY = &H28
        COMMAND_CLASS_SWITCH_TOGGLE_BINARY = &H28

        COMMAND_CLASS_SWITCH_TOGGLE_MULTILEVEL = &H29
        SWITCH_TOGGLE_MULTILEVEL = &H29

        COMMAND_CLASS_CHIMNEY_FAN = &H2A

        SCENE_ACTIVATION = &H2B
        COMMAND_CLASS_SCENE_ACTIVATION = &H2B
        SceneActivation = &H2B

        SCENE_ACTUATOR_CONF = &H2C
        COMMAND_CLASS_SCENE_ACTUATOR_CONF = &H2C

        SCENE_CONTROLLER_CONF = &H2D
        COMMAND_CLASS_SCENE_CONTROLLER_CONF = &H2D
        SCENE_CONTROLLER_CONFIGURATION = &H2D
        CommandClassSceneControllerConf = &H2D

        COMMAND_CLASS_ZIP_CLIENT = &H2E
        COMMAND_CLASS_ZIP_ADV_SERVICES = &H2F

        SENSOR_BINARY = &H30
        COMMAND_CLASS_SENSOR_BINARY = &H30
        SENSOR_BINARY_V1 = &H30
        Binary_Sensor = &H30

        COMMAND_CLASS_SENSOR_MULTILEVEL = &H31
        SENSOR_MULTILEVEL = &H31
        CLASS_SENSOR_MULTILEVEL = &H31
        SensorMultilevel = &H31
        Multilevel_Sensor = &H31

        COMMAND_CLASS_METER = &H32
        METER = &H32
        ClassMeter = &H32

        COMMAND_CLASS_ZIP_ADV_SERVER = &H33
        COMMAND_CLASS_ZIP_ADV_CLIENT = &H34

        COMMAND_CLASS_METER_PULSE = &H35
        METER_PULSE = &H35

        COMMAND_CLASS_BASIC_TARIFF_INFO = &H36

        COMMAND_CLASS_THERMOSTAT_HEATING = &H38
        THERMOSTAT_HEATING = &H38

        COMMAND_CLASS_THERMOSTAT_MODE = &H40
        THERMOSTAT_MODE = &H40
        ThermostatMode = &H40

        COMMAND_CLASS_THERMOSTAT_OPERATING_STATE = &H42
        THERMOSTAT_OPERATING_STATE = &H42
        ThermostatOperatingState = &H42

        COMMAND_CLASS_THERMOSTAT_SETPOINT = &H43
        THERMOSTAT_SETPOINT = &H43
        ThermostatSetpoint = &H43

        ThermostatFanMode = &H44
        THERMOSTAT_FAN_MODE = &H44
        COMMAND_CLASS_THERMOSTAT_FAN_MODE = &H44

        THERMOSTAT_FAN_STATE = &H45
        COMMAND_CLASS_THERMOSTAT_FAN_STATE = &H45
        ThermostatFanState = &H45

        CLIMATE_CONTROL_SCHEDULE = &H46
        COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE = &H46
        ClimateControlSchedule = &H46

        COMMAND_CLASS_THERMOSTAT_SETBACK = &H47
        THERMOSTAT_SETBACK = &H47

        BASIC_WINDOW_COVERING = &H50
        COMMAND_CLASS_BASIC_WINDOW_COVERING = &H50

        COMMAND_CLASS_MTP_WINDOW_COVERING = &H51
        MTP_WINDOW_COVERING = &H51

        MULTI_INSTANCE_CHANNEL = &H60
        COMMAND_CLASS_MULTI_CHANNEL_V2 = &H60
        MULTI_INSTANCE = &H60
        COMMAND_CLASS_MULTI_INSTANCE = &H60

        DOOR_LOCK = &H62
        COMMAND_CLASS_DOOR_LOCK = &H62
        CLASS_DOOR_LOCK = &H62

        USER_CODE = &H63
        COMMAND_CLASS_USER_CODE = &H63

        CONFIGURATION = &H70
        COMMAND_CLASS_CONFIGURATION = &H70

        CLASS_ALARM = &H71
        ALARM = &H71
        COMMAND_CLASS_ALARM = &H71
        AlarmReport = &H71
        NOTIFICATION = &H71

        ManufacturerSpecific = &H72
        MANUFACTURER_SPECIFIC = &H72
        COMMAND_CLASS_MANUFACTURER_SPECIFIC = &H72

        COMMAND_CLASS_POWERLEVEL = &H73
        POWERLEVEL = &H73

        COMMAND_CLASS_PROTECTION = &H75
        PROTECTION = &H75

        LOCK = &H76
        COMMAND_CLASS_LOCK = &H76

        NODE_NAMING = &H77
        COMMAND_CLASS_NODE_NAMING = &H77

        COMMAND_CLASS_FIRMWARE_UPDATE_MD = &H7A
        COMMAND_CLASS_GROUPING_NAME = &H7B
        COMMAND_CLASS_REMOTE_ASSOCIATION_ACTIVATE = &H7C
        COMMAND_CLASS_REMOTE_ASSOCIATION = &H7D

        COMMAND_CLASS_BATTERY = &H80
        BATTERY = &H80
        CommandClassBattery = &H80

        COMMAND_CLASS_CLOCK = &H81
        CLOCK = &H81

        COMMAND_CLASS_HAIL = &H82
        HAIL = &H82

        WAKE_UP = &H84
        COMMAND_CLASS_WAKE_UP = &H84
        WakeUp = &H84

        ASSOCIATION = &H85
        COMMAND_CLASS_ASSOCIATION = &H85
        clsAssociations = &H85

        COMMAND_CLASS_VERSION = &H86

        COMMAND_CLASS_INDICATOR = &H87
        INDICATOR = &H87

        COMMAND_CLASS_PROPRIETARY = &H88
        COMMAND_CLASS_LANGUAGE = &H89

        TIME = &H8A
        COMMAND_CLASS_TIME = &H8A

        TIME_PARAMETERS = &H8B
        COMMAND_CLASS_TIME_PARAMETERS = &H8B

        COMMAND_CLASS_GEOGRAPHIC_LOCATION = &H8C
        COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION = &H8E

        COMMAND_CLASS_MULTI_CMD = &H8F
        MULTI_CMD = &H8F

        COMMAND_CLASS_ENERGY_PRODUCTION = &H90
        ENERGY_PRODUCTION = &H90

        MANUFACTURER_PROPRIETARY = &H91
        COMMAND_CLASS_MANUFACTURER_PROPRIETARY = &H91

        CLASS_SCREEN_MD = &H92
        SCREEN_MD = &H92
        COMMAND_CLASS_SCREEN_MD = &H92
        ScreenMeta = &H92

        SCREEN_ATTRIBUTES = &H93
        COMMAND_CLASS_SCREEN_ATTRIBUTES = &H93

        SIMPLE_AV_CONTROL = &H94
        COMMAND_CLASS_SIMPLE_AV_CONTROL = &H94

        COMMAND_CLASS_AV_CONTENT_DIRECTORY_MD = &H95
        COMMAND_CLASS_AV_RENDERER_STATUS = &H96
        COMMAND_CLASS_AV_CONTENT_SEARCH_MD = &H97

        SECURITY = &H98
        COMMAND_CLASS_SECURITY = &H98
        CLASS_SECURITY = &H98

        COMMAND_CLASS_AV_TAGGING_MD = &H99

        COMMAND_CLASS_IP_CONFIGURATION = &H9A
        IP_CONFIGURATION = &H9A

        COMMAND_CLASS_ASSOCIATION_COMMAND_CONFIGURATION = &H9B

        CLASS_SENSOR_ALARM = &H9C
        SENSOR_ALARM = &H9C
        COMMAND_CLASS_SENSOR_ALARM = &H9C

        COMMAND_CLASS_SILENCE_ALARM = &H9D
        COMMAND_CLASS_SENSOR_CONFIGURATION = &H9E

        COMMAND_CLASS_MARK = &HEF
        MARK = &HEF

        COMMAND_CLASS_NON_INTEROPERABLE = &HF0
    End Enum

    ' Command ids (the byte at offset 1 of a frame) of the classes whose reports the receive
    ' handler (ZwaveAPI.ApplicationCommandHandler) tells apart. Same ids as the ZW_CLASS_* enums
    ' of ZW_Constants where those define them.

    Public Enum AlarmCommands As Byte
        ALARM_REPORT = &H5
    End Enum

    Public Enum LockCommands As Byte
        LOCK_REPORT = &H3
    End Enum

    Public Enum MeterCommands As Byte
        METER_REPORT = &H2
    End Enum

    Public Enum MeterPulseCommands As Byte
        METER_PULSE_REPORT = &H5
    End Enum

    Public Enum MtpWindowCoveringCommands As Byte
        MOVE_TO_POSITION_REPORT = &H3
    End Enum

    ''' <summary>
    ''' Multi-instance (version 1 of class &amp;H60): the encapsulation command is &amp;H6.
    ''' </summary>
    Public Enum MultiInstanceCommands As Byte
        MULTI_INSTANCE_CMD_ENDCAP = &H6
    End Enum

    ''' <summary>
    ''' Multi-channel (version 2 of class &amp;H60): the encapsulation command is &amp;HD.
    ''' </summary>
    Public Enum MultiChannelCommands As Byte
        MULTI_CHANNEL_CMD_ENDCAP = &HD
    End Enum

    Public Enum SceneActuatorConfCommands As Byte
        SCENE_ACTUATOR_CONF_GET = &H2
        SCENE_ACTUATOR_CONF_REPORT = &H3
    End Enum

    Public Enum SensorAlarmCommands As Byte
        SENSOR_ALARM_REPORT = &H2
    End Enum

    Public Enum SensorBinaryCommands As Byte
        SENSOR_BINARY_REPORT = &H3
    End Enum

    Public Enum SensorMultilevelCommands As Byte
        SENSOR_MULTILEVEL_REPORT = &H5
    End Enum

    Public Enum ThermostatSetpointCommands As Byte
        THERMOSTAT_SETPOINT_REPORT = &H3
    End Enum

    Public Enum WakeUpCommands As Byte
        WAKE_UP_NOTIFICATION = &H7
    End Enum

    ''' <summary>
    ''' Command ids kept per class, as the security-support query names its reply
    ''' (clsZwave.GetSet Get_SECURITY_SUPPORTED_Real).
    ''' </summary>
    Public NotInheritable Class Enumerations
        Private Sub New()
        End Sub

        Public Enum Cmd_Class_Security As Byte
            ZW_SECURITY_SUPPORTED_REPORT = &H3
        End Enum
    End Class

End Namespace

Namespace Zensys.ZWave.CommandClasses.Maps

    ''' <summary>
    ''' Command ids by name, as the meter-support check reads them (clsZwave.SimpleAV:
    ''' Maps.Command.ID.Meter_Supported_Report).
    ''' </summary>
    Public NotInheritable Class Command
        Private Sub New()
        End Sub

        Public Enum ID As Byte
            Meter_Supported_Report = &H4
        End Enum
    End Class

End Namespace
