' Stand-in for the outside Z-Wave library's class and command ids by name (Zensys.ZWave.CommandClass
' and Zensys.ZWave.FrameIndex), which the core passes to SendRawBytes to say which report it awaits.

Namespace Zensys.ZWave

    ''' <summary>
    ''' Command-class ids under the names clsZwave.DeviceSettings uses for the reply it waits for.
    ''' </summary>
    Public Enum CommandClass As Byte
        SWITCH_ALL = &H27
        COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE = &H46
        COMMAND_CLASS_NODE_NAMING_OBSOLETED = &H77
    End Enum

    ''' <summary>
    ''' Command ids per command class, one nested enum per class.
    ''' </summary>
    Public NotInheritable Class FrameIndex
        Private Sub New()
        End Sub

        Public Enum SwitchAll_Switch As Byte
            SWITCH_ALL_REPORT = &H3
        End Enum

        Public Enum ControlSchedule As Byte
            CLIMATE_CONTROL_SCHEDULE_OVERRIDE_REPORT = &H8
        End Enum

        Public Enum NodeNaming As Byte
            NODE_NAMING_NODE_NAME_REPORT = &H3
            NODE_NAMING_NODE_LOCATION_REPORT = &H6
        End Enum
    End Class

End Namespace
