' The Enums.* names that the Z-Wave files (clsZwave.GetSet/ControllerAudit/SetNewLevel/LevelEvents/BatteryWakeUp/Configuration) read: device MISC bits
' under the names those files give them, the Z-Wave debug bit, and the wake-up and protection
' command ids. The MISC values are the bits the Z-Wave device sync sets (ZWave_Devices: 4096 on a
' node's root device, 262144 on its child devices, 8 no-log).

Namespace Global.HomeSeerAPI

    Partial Public Class Enums

        ''' <summary>
        ''' Bits of gDebug.
        ''' </summary>
        Public Enum eDebugLevel As Integer
            ZWave = 64
            ddDatabase = 256
        End Enum

        Public Enum DebugLogicTypes As Integer
            ZWave = 64
        End Enum

        ''' <summary>
        ''' Device MISC bits as the value handler (Set_New_Level_Real) names them. A child device
        ''' (ZWAVE_MULTI_INSTANCE, ZWaveMultiButton: the child flag) takes its node from its parent.
        ''' </summary>
        Public Enum MiscFlag As Integer
            SHOW_VALUES = &H100
            ZWAVE_ROOT_DEVICE = &H1000
            ZWAVE_MULTI_INSTANCE = &H40000
            ZWaveMultiButton = &H40000
            STATUS_STRING_ONLY = &H200000
        End Enum

        Public Enum MiscFlags As Integer
            IsChild = &H40000
        End Enum

        Public Enum DeviceMisc1 As Integer
            ZWaveDevice = &H1000
            POWER_MANAGEMENT = &H40000
        End Enum

        Public Enum dv_misc As Integer
            NO_LOG = &H8
            ZWAVE_DEVICE = &H1000
            SUPPORTS_ZWAVE_2 = &H1000
            INTERFACE_IMPLEMENTED = &H40000
        End Enum

        ''' <summary>
        ''' Binary sensor types (sensor binary version 2).
        ''' </summary>
        Public Enum VGM As Integer
            SENSOR_BINARY_MOTION_2 = &HC
        End Enum

        Public Const ZW_COMMAND_CLASS_WAKE_UP As Byte = &H84

        Public Enum WakeUpAPI As Byte
            WAKE_UP_INTERVAL_SET = &H4
            WAKE_UP_INTERVAL_CAPABILITIES_GET = &H9
            WAKE_UP_INTERVAL_CAPABILITIES_REPORT = &HA
        End Enum

        Public Enum ZW_WAKE_UP_CMD As Byte
            ZWAVE_CMD_WAKE_UP_INTERVAL_REPORT = &H6
        End Enum

        Public Enum ZWProtectionCmds As Byte
            PROTECTION_REPORT = &H3
        End Enum

    End Class

End Namespace
