' Stand-in for the outside Z-Wave library's frame generator (Zensys.ZWave.FrameGenerator): builds
' the bytes of one Z-Wave command, [command class, command, parameters …], which the core then
' hands to the controller in a SEND_DATA frame.

Imports Zensys.ZWave.CommandClasses

Namespace Zensys.ZWave

    Public NotInheritable Class FrameGenerator

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Class byte, command byte, then the parameter bytes in order.
        ''' </summary>
        Private Shared Function Frame(ByVal cc As Types, ByVal cmd As Byte, ByVal ParamArray params() As Byte) As Byte()
            Dim ret(params.Length + 1) As Byte
            ret(0) = CByte(cc)
            ret(1) = cmd
            params.CopyTo(ret, 2)
            Return ret
        End Function

        ''' <summary>
        ''' Same as Frame, with a byte list appended after the fixed parameters. A list that is
        ''' Nothing adds no bytes.
        ''' </summary>
        Private Shared Function FrameWithList(ByVal cc As Types, ByVal cmd As Byte, ByVal list() As Byte, ByVal ParamArray params() As Byte) As Byte()
            Dim head() As Byte = Frame(cc, cmd, params)
            If list Is Nothing OrElse list.Length = 0 Then Return head
            Dim ret(head.Length + list.Length - 1) As Byte
            head.CopyTo(ret, 0)
            list.CopyTo(ret, head.Length)
            Return ret
        End Function

#Region "Alarm, association, basic, battery, configuration"

        ''' <summary>ALARM_REPORT (&amp;H71 &amp;H05): alarm type, alarm level.</summary>
        Public Shared Function Zw_AlarmReportFrame(ByVal alarmType As Byte, ByVal alarmLevel As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_ALARM, &H5, alarmType, alarmLevel)
        End Function

        ''' <summary>ASSOCIATION_GET (&amp;H85 &amp;H02): grouping identifier.</summary>
        Public Shared Function Zw_AssociationGetFrame(ByVal groupingIdentifier As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_ASSOCIATION, &H2, groupingIdentifier)
        End Function

        ''' <summary>
        ''' ASSOCIATION_REMOVE (&amp;H85 &amp;H04): grouping identifier, then the node ids to remove.
        ''' Without node ids every node is removed from the group.
        ''' </summary>
        Public Shared Function Zw_AssociationRemoveFrame(ByVal groupingIdentifier As Byte, Optional ByVal nodeIds() As Byte = Nothing) As Byte()
            Return FrameWithList(Types.COMMAND_CLASS_ASSOCIATION, &H4, nodeIds, groupingIdentifier)
        End Function

        ''' <summary>ASSOCIATION_SET (&amp;H85 &amp;H01): grouping identifier, then the node ids to add.</summary>
        Public Shared Function Zw_AssociationSetFrame(ByVal groupingIdentifier As Byte, ByVal nodeIds() As Byte) As Byte()
            Return FrameWithList(Types.COMMAND_CLASS_ASSOCIATION, &H1, nodeIds, groupingIdentifier)
        End Function

        ''' <summary>BASIC_GET (&amp;H20 &amp;H02).</summary>
        Public Shared Function Zw_BasicGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_BASIC, &H2)
        End Function

        ''' <summary>BASIC_SET (&amp;H20 &amp;H01): value.</summary>
        Public Shared Function Zw_BasicSetFrame(ByVal value As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_BASIC, &H1, value)
        End Function

        ''' <summary>BATTERY_GET (&amp;H80 &amp;H02).</summary>
        Public Shared Function Zw_BatteryGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_BATTERY, &H2)
        End Function

        ''' <summary>CONFIGURATION_GET (&amp;H70 &amp;H05): parameter number.</summary>
        Public Shared Function Zw_ConfigurationGetFrame(ByVal parameterNumber As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_CONFIGURATION, &H5, parameterNumber)
        End Function

        ''' <summary>
        ''' CONFIGURATION_SET (&amp;H70 &amp;H04): parameter number, size byte, then the value bytes
        ''' (most significant first, as many as the size says).
        ''' </summary>
        Public Shared Function Zw_ConfigurationSetFrame(ByVal parameterNumber As Byte, ByVal size As Byte, ByVal value() As Byte) As Byte()
            Return FrameWithList(Types.COMMAND_CLASS_CONFIGURATION, &H4, value, parameterNumber, size)
        End Function

#End Region

#Region "Locks, indicator, manufacturer, meter, multi-instance"

        ''' <summary>DOOR_LOCK_OPERATION_GET (&amp;H62 &amp;H02).</summary>
        Public Shared Function Zw_DoorLockOperationGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_DOOR_LOCK, &H2)
        End Function

        ''' <summary>
        ''' DOOR_LOCK_OPERATION_REPORT (&amp;H62 &amp;H03): door lock mode, outside/inside handles
        ''' mode (high/low nibble), door condition, lock timeout minutes, lock timeout seconds.
        ''' </summary>
        Public Shared Function Zw_DoorLockOperationReportFrame(ByVal doorLockMode As Byte, ByVal handlesMode As Byte, ByVal doorCondition As Byte, ByVal lockTimeoutMinutes As Byte, ByVal lockTimeoutSeconds As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_DOOR_LOCK, &H3, doorLockMode, handlesMode, doorCondition, lockTimeoutMinutes, lockTimeoutSeconds)
        End Function

        ''' <summary>INDICATOR_GET (&amp;H87 &amp;H02).</summary>
        Public Shared Function Zw_IndicatorGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_INDICATOR, &H2)
        End Function

        ''' <summary>INDICATOR_SET (&amp;H87 &amp;H01): value.</summary>
        Public Shared Function Zw_IndicatorSetFrame(ByVal value As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_INDICATOR, &H1, value)
        End Function

        ''' <summary>LOCK_GET (&amp;H76 &amp;H02).</summary>
        Public Shared Function Zw_LockGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_LOCK, &H2)
        End Function

        ''' <summary>MANUFACTURER_SPECIFIC_GET (&amp;H72 &amp;H04).</summary>
        Public Shared Function Zw_ManufacturerSpecificGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_MANUFACTURER_SPECIFIC, &H4)
        End Function

        ''' <summary>METER_PULSE_GET (&amp;H35 &amp;H04).</summary>
        Public Shared Function Zw_MeterPulseGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_METER_PULSE, &H4)
        End Function

        ''' <summary>MULTI_CHANNEL_END_POINT_FIND (&amp;H60 &amp;H0B): generic and specific device class.</summary>
        Public Shared Function Zw_MultiChannelEndPointFindFrame(ByVal genericDeviceClass As Byte, ByVal specificDeviceClass As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_MULTI_INSTANCE, &HB, genericDeviceClass, specificDeviceClass)
        End Function

        ''' <summary>MULTI_INSTANCE_GET (&amp;H60 &amp;H04): the command class asked about.</summary>
        Public Shared Function Zw_MultiInstanceGetFrame(ByVal commandClass As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_MULTI_INSTANCE, &H4, commandClass)
        End Function

#End Region

#Region "Node naming, power level, protection"

        ''' <summary>NODE_NAMING_NODE_LOCATION_GET (&amp;H77 &amp;H05).</summary>
        Public Shared Function Zw_NodeNamingNodeLocationGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_NODE_NAMING, &H5)
        End Function

        ''' <summary>
        ''' NODE_NAMING_NODE_LOCATION_SET (&amp;H77 &amp;H04): char presentation (low 3 bits), then the
        ''' location text bytes.
        ''' </summary>
        Public Shared Function Zw_NodeNamingNodeLocationSetFrame(ByVal charPresentation As Byte, ByVal location() As Byte) As Byte()
            Return FrameWithList(Types.COMMAND_CLASS_NODE_NAMING, &H4, location, CByte(charPresentation And &H7))
        End Function

        ''' <summary>NODE_NAMING_NODE_NAME_GET (&amp;H77 &amp;H02).</summary>
        Public Shared Function Zw_NodeNamingNodeNameGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_NODE_NAMING, &H2)
        End Function

        ''' <summary>
        ''' NODE_NAMING_NODE_NAME_SET (&amp;H77 &amp;H01): char presentation (low 3 bits), then the name
        ''' text bytes.
        ''' </summary>
        Public Shared Function Zw_NodeNamingNodeNameSetFrame(ByVal charPresentation As Byte, ByVal name() As Byte) As Byte()
            Return FrameWithList(Types.COMMAND_CLASS_NODE_NAMING, &H1, name, CByte(charPresentation And &H7))
        End Function

        ''' <summary>POWERLEVEL_GET (&amp;H73 &amp;H02).</summary>
        Public Shared Function Zw_PowerlevelGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_POWERLEVEL, &H2)
        End Function

        ''' <summary>PROTECTION_GET (&amp;H75 &amp;H02).</summary>
        Public Shared Function Zw_ProtectionGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_PROTECTION, &H2)
        End Function

        ''' <summary>PROTECTION_SET (&amp;H75 &amp;H01): protection state.</summary>
        Public Shared Function Zw_ProtectionSetFrame(ByVal protectionState As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_PROTECTION, &H1, protectionState)
        End Function

#End Region

#Region "Scenes, schedule, screen"

        ''' <summary>SCENE_ACTUATOR_CONF_GET (&amp;H2C &amp;H02): scene id.</summary>
        Public Shared Function Zw_SceneActuatorConfGetFrame(ByVal sceneId As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SCENE_ACTUATOR_CONF, &H2, sceneId)
        End Function

        ''' <summary>SCENE_ACTUATOR_CONF_REPORT (&amp;H2C &amp;H03): scene id, level, dimming duration.</summary>
        Public Shared Function Zw_SceneActuatorConfReportFrame(ByVal sceneId As Byte, ByVal level As Byte, ByVal dimmingDuration As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SCENE_ACTUATOR_CONF, &H3, sceneId, level, dimmingDuration)
        End Function

        ''' <summary>SCENE_CONTROLLER_CONF_GET (&amp;H2D &amp;H02): group id.</summary>
        Public Shared Function Zw_SceneControllerConfGetFrame(ByVal groupId As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF, &H2, groupId)
        End Function

        ''' <summary>SCHEDULE_OVERRIDE_GET of the climate control schedule (&amp;H46 &amp;H07).</summary>
        Public Shared Function Zw_ScheduleOverrideGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE, &H7)
        End Function

        ''' <summary>SCREEN_MD_GET (&amp;H92 &amp;H01): number of reports, node id.</summary>
        Public Shared Function Zw_ScreenMdGetFrame(ByVal numberOfReports As Byte, ByVal nodeId As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SCREEN_MD, &H1, numberOfReports, nodeId)
        End Function

#End Region

#Region "Security (S0)"

        ''' <summary>SECURITY_COMMANDS_SUPPORTED_GET (&amp;H98 &amp;H02).</summary>
        Public Shared Function Zw_SecurityCommandsSupportedGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SECURITY, &H2)
        End Function

        ''' <summary>
        ''' SECURITY_COMMANDS_SUPPORTED_REPORT (&amp;H98 &amp;H03): reports to follow, the supported
        ''' classes, the mark byte, then the controlled classes. The mark and the controlled list
        ''' are left out when there is no controlled class.
        ''' </summary>
        Public Shared Function Zw_SecurityCommandsSupportedReportFrame(ByVal reportsToFollow As Byte, ByVal commandClassSupport() As Byte, ByVal commandClassMark As Byte, ByVal commandClassControl() As Byte) As Byte()
            Dim ret() As Byte = FrameWithList(Types.COMMAND_CLASS_SECURITY, &H3, commandClassSupport, reportsToFollow)
            If commandClassControl Is Nothing OrElse commandClassControl.Length = 0 Then Return ret
            Dim tail(commandClassControl.Length) As Byte
            tail(0) = commandClassMark
            commandClassControl.CopyTo(tail, 1)
            Dim all(ret.Length + tail.Length - 1) As Byte
            ret.CopyTo(all, 0)
            tail.CopyTo(all, ret.Length)
            Return all
        End Function

        ''' <summary>SECURITY_NONCE_GET (&amp;H98 &amp;H40).</summary>
        Public Shared Function Zw_SecurityNonceGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SECURITY, &H40)
        End Function

        ''' <summary>SECURITY_NONCE_REPORT (&amp;H98 &amp;H80): the 8 nonce bytes.</summary>
        Public Shared Function Zw_SecurityNonceReportFrame(ByVal nonce() As Byte) As Byte()
            Return FrameWithList(Types.COMMAND_CLASS_SECURITY, &H80, nonce)
        End Function

        ''' <summary>SECURITY_SCHEME_GET (&amp;H98 &amp;H04): supported security schemes.</summary>
        Public Shared Function Zw_SecuritySchemeGetFrame(ByVal supportedSecuritySchemes As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SECURITY, &H4, supportedSecuritySchemes)
        End Function

        ''' <summary>SECURITY_SCHEME_REPORT (&amp;H98 &amp;H05): supported security schemes.</summary>
        Public Shared Function Zw_SecuritySchemeReportFrame(ByVal supportedSecuritySchemes As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SECURITY, &H5, supportedSecuritySchemes)
        End Function

        ''' <summary>NETWORK_KEY_SET (&amp;H98 &amp;H06): the 16 network key bytes.</summary>
        Public Shared Function Zw_NetworkKeySetFrame(ByVal networkKey() As Byte) As Byte()
            Return FrameWithList(Types.COMMAND_CLASS_SECURITY, &H6, networkKey)
        End Function

        ''' <summary>NETWORK_KEY_VERIFY (&amp;H98 &amp;H07).</summary>
        Public Shared Function Zw_NetworkKeyVerifyFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SECURITY, &H7)
        End Function

#End Region

#Region "Sensors, simple AV"

        ''' <summary>SENSOR_ALARM_GET (&amp;H9C &amp;H01): sensor type.</summary>
        Public Shared Function Zw_SensorAlarmGetFrame(ByVal sensorType As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SENSOR_ALARM, &H1, sensorType)
        End Function

        ''' <summary>SENSOR_ALARM_SUPPORTED_GET (&amp;H9C &amp;H03).</summary>
        Public Shared Function Zw_SensorAlarmSupportedGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SENSOR_ALARM, &H3)
        End Function

        ''' <summary>SENSOR_BINARY_GET (&amp;H30 &amp;H02).</summary>
        Public Shared Function Zw_SensorBinaryGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SENSOR_BINARY, &H2)
        End Function

        ''' <summary>SENSOR_BINARY_REPORT (&amp;H30 &amp;H03): sensor value.</summary>
        Public Shared Function Zw_SensorBinaryReportFrame(ByVal sensorValue As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SENSOR_BINARY, &H3, sensorValue)
        End Function

        ''' <summary>SENSOR_MULTILEVEL_GET (&amp;H31 &amp;H04), the form without sensor type and scale.</summary>
        Public Shared Function Zw_SensorMultilevelGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SENSOR_MULTILEVEL, &H4)
        End Function

        ''' <summary>SIMPLE_AV_CONTROL_GET (&amp;H94 &amp;H02).</summary>
        Public Shared Function Zw_SimpleAvControlGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SIMPLE_AV_CONTROL, &H2)
        End Function

        ''' <summary>SIMPLE_AV_CONTROL_SUPPORTED_GET (&amp;H94 &amp;H04): report number.</summary>
        Public Shared Function Zw_SimpleAvControlSupportedGetFrame(ByVal reportNo As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SIMPLE_AV_CONTROL, &H4, reportNo)
        End Function

#End Region

#Region "Switches"

        ''' <summary>SWITCH_ALL_GET (&amp;H27 &amp;H02).</summary>
        Public Shared Function Zw_SwitchAllGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SWITCH_ALL, &H2)
        End Function

        ''' <summary>SWITCH_ALL_OFF (&amp;H27 &amp;H05).</summary>
        Public Shared Function Zw_SwitchAllOffFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SWITCH_ALL, &H5)
        End Function

        ''' <summary>SWITCH_ALL_ON (&amp;H27 &amp;H04).</summary>
        Public Shared Function Zw_SwitchAllOnFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SWITCH_ALL, &H4)
        End Function

        ''' <summary>SWITCH_ALL_SET (&amp;H27 &amp;H01): mode (ZW_Constants.ALL_SWITCH_MODES).</summary>
        Public Shared Function Zw_SwitchAllSetFrame(ByVal mode As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SWITCH_ALL, &H1, mode)
        End Function

        ''' <summary>SWITCH_BINARY_GET (&amp;H25 &amp;H02).</summary>
        Public Shared Function Zw_SwitchBinaryGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SWITCH_BINARY, &H2)
        End Function

        ''' <summary>SWITCH_BINARY_SET (&amp;H25 &amp;H01): value.</summary>
        Public Shared Function Zw_SwitchBinarySetFrame(ByVal value As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SWITCH_BINARY, &H1, value)
        End Function

        ''' <summary>SWITCH_MULTILEVEL_GET (&amp;H26 &amp;H02).</summary>
        Public Shared Function Zw_SwitchMultilevelGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_SWITCH_MULTILEVEL, &H2)
        End Function

        ''' <summary>SWITCH_MULTILEVEL_SET (&amp;H26 &amp;H01): value (0-99, or 255 for the last level).</summary>
        Public Shared Function Zw_SwitchMultilevelSetFrame(ByVal value As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_SWITCH_MULTILEVEL, &H1, value)
        End Function

#End Region

#Region "Thermostat"

        ''' <summary>THERMOSTAT_FAN_MODE_GET (&amp;H44 &amp;H02).</summary>
        Public Shared Function Zw_ThermostatFanModeGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE, &H2)
        End Function

        ''' <summary>THERMOSTAT_FAN_MODE_SET (&amp;H44 &amp;H01): fan mode.</summary>
        Public Shared Function Zw_ThermostatFanModeSetFrame(ByVal fanMode As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE, &H1, fanMode)
        End Function

        ''' <summary>THERMOSTAT_FAN_MODE_SUPPORTED_GET (&amp;H44 &amp;H04).</summary>
        Public Shared Function Zw_ThermostatFanModeSupportedGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE, &H4)
        End Function

        ''' <summary>THERMOSTAT_FAN_STATE_GET (&amp;H45 &amp;H02).</summary>
        Public Shared Function Zw_ThermostatFanStateGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE, &H2)
        End Function

        ''' <summary>THERMOSTAT_MODE_GET (&amp;H40 &amp;H02).</summary>
        Public Shared Function Zw_ThermostatModeGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_THERMOSTAT_MODE, &H2)
        End Function

        ''' <summary>THERMOSTAT_MODE_SET (&amp;H40 &amp;H01): mode.</summary>
        Public Shared Function Zw_ThermostatModeSetFrame(ByVal mode As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_THERMOSTAT_MODE, &H1, mode)
        End Function

        ''' <summary>THERMOSTAT_MODE_SUPPORTED_GET (&amp;H40 &amp;H04).</summary>
        Public Shared Function Zw_ThermostatModeSupportedGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_THERMOSTAT_MODE, &H4)
        End Function

        ''' <summary>THERMOSTAT_OPERATING_STATE_GET (&amp;H42 &amp;H02).</summary>
        Public Shared Function Zw_ThermostatOperatingStateGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE, &H2)
        End Function

        ''' <summary>THERMOSTAT_SETPOINT_GET (&amp;H43 &amp;H02): setpoint type (low 4 bits).</summary>
        Public Shared Function Zw_ThermostatSetpointGetFrame(ByVal setpointType As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, &H2, CByte(setpointType And &HF))
        End Function

        ''' <summary>
        ''' THERMOSTAT_SETPOINT_SET (&amp;H43 &amp;H01): setpoint type (low 4 bits), the
        ''' precision/scale/size byte, then the value bytes (most significant first).
        ''' </summary>
        Public Shared Function Zw_ThermostatSetpointSetFrame(ByVal setpointType As Byte, ByVal precisionScaleSize As Byte, ByVal value() As Byte) As Byte()
            Return FrameWithList(Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, &H1, value, CByte(setpointType And &HF), precisionScaleSize)
        End Function

        ''' <summary>THERMOSTAT_SETPOINT_SUPPORTED_GET (&amp;H43 &amp;H04).</summary>
        Public Shared Function Zw_ThermostatSetpointSupportedGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, &H4)
        End Function

#End Region

#Region "User code, version, wake up"

        ''' <summary>USERS_NUMBER_GET of the user code class (&amp;H63 &amp;H04).</summary>
        Public Shared Function Zw_UsersNumberGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_USER_CODE, &H4)
        End Function

        ''' <summary>VERSION_COMMAND_CLASS_GET (&amp;H86 &amp;H13): the command class asked about.</summary>
        Public Shared Function Zw_VersionCommandClassGetFrame(ByVal requestedCommandClass As Byte) As Byte()
            Return Frame(Types.COMMAND_CLASS_VERSION, &H13, requestedCommandClass)
        End Function

        ''' <summary>VERSION_GET (&amp;H86 &amp;H11).</summary>
        Public Shared Function Zw_VersionGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_VERSION, &H11)
        End Function

        ''' <summary>WAKE_UP_INTERVAL_GET (&amp;H84 &amp;H05).</summary>
        Public Shared Function Zw_WakeUpIntervalGetFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_WAKE_UP, &H5)
        End Function

        ''' <summary>WAKE_UP_NO_MORE_INFORMATION (&amp;H84 &amp;H08).</summary>
        Public Shared Function Zw_WakeUpNoMoreInformationFrame() As Byte()
            Return Frame(Types.COMMAND_CLASS_WAKE_UP, &H8)
        End Function

#End Region

    End Class

End Namespace
