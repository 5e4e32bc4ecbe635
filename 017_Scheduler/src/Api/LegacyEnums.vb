Namespace Global.HomeSeerAPI

    ''' <summary>
    ''' The enums of the legacy API. It is a class (not a module) so that files can import it
    ''' (Imports HomeSeerAPI.Enums) and so that another class can inherit its nested enums; it is
    ''' partial so that other files of the core can add enums to it.
    ''' </summary>
    <Serializable()>
    Partial Public Class Enums

        ''' <summary>
        ''' Device MISC bits, kept in the device's MISC field. The bits that the core's own dvMISC
        ''' (Global_Enums) names carry the same values here; the flags that only this API names
        ''' use the bits that one leaves unused. The second names (GEN_VOICE_CMD, POWERFAIL, ...)
        ''' are the older names of the same bits.
        ''' </summary>
        <Serializable()>
        Public Enum dvMISC
            PRESET_DIM = &H1
            EXTENDED_DIM = &H2
            SMART_LINC = &H4
            NO_LOG = &H8
            STATUS_ONLY = &H10
            HIDDEN = &H20
            THERMOSTAT = &H40
            INCLUDE_POWERFAIL = &H80
            SHOW_VALUES = &H100
            AUTO_VOICE_COMMAND = &H200
            VOICE_COMMAND_CONFIRM = &H400
            COMPOSE = &H800
            ZWAVE = &H1000
            DIRECT_DIM = &H2000
            SETSTATUS_NOTIFY = &H4000
            SETVALUE_NOTIFY = &H8000
            ON_OFF_ONLY = &H10000
            NO_STATUS_TRIGGER = &H20000
            ZWAVE_CHILD = &H40000
            CONTROL_POPUP = &H80000
            MISC_ZWAVE_MULTI_CHANNEL = &H100000
            NO_GRAPHICS_DISPLAY = &H200000
            NO_STATUS_DISPLAY = &H400000
            MYHS_DEVICE_CHANGE_NOTIFY = &H800000
            SET_DOES_NOT_CHANGE_LAST_CHANGE = &H1000000
            IS_LIGHT = &H2000000
            DISABLE = &H4000000
            HIDE_IN_MOBILE = &H8000000
            GEN_VOICE_CMD = AUTO_VOICE_COMMAND
            CONFIRM_VOICE_COMMAND = VOICE_COMMAND_CONFIRM
            VOICE_CMD_CONFIRM = VOICE_COMMAND_CONFIRM
            HIDDEN_FROM_UI = HIDDEN
            POWERFAIL = INCLUDE_POWERFAIL
            DONTLOG_STATUS = NO_LOG
        End Enum

        ''' <summary>
        ''' Where a device stands among its parent and children.
        ''' </summary>
        <Serializable()>
        Public Enum eRelationship
            Not_Set = 0
            Indeterminate = 1
            Parent_Root = 2
            Standalone = 3
            Child = 4
            Feature_Parent = 5
        End Enum

        ''' <summary>
        ''' Event callback types. The values the core's own HSEvent (Global_Enums) gives are kept
        ''' (CONFIG_CHANGE is 32, as the thermostat plug-in notes); the others follow as further
        ''' bits. GENERIC_EVENT is the core's GENERIC.
        ''' </summary>
        <Serializable()>
        Public Enum HSEvent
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
            VALUE_SET = 4096
            VOICE_REC = 8192
            RUN_SCRIPT_SPECIAL = 16384
            GENERIC_EVENT = 32768
            SETUP_CHANGED = 65536
            BACKUP_CHANGED = 131072
            DEVICE_ADDED = 262144
            DEVICE_CHANGE = 524288
            DEVICE_CONTROL = 1048576
        End Enum

        ''' <summary>
        ''' How a control is drawn. Status to ThermSetpoint keep the numbers of the core's older
        ''' CAPIControl.CAPIControlType (5 and 6 unused); the later kinds follow.
        ''' </summary>
        <Serializable()>
        Public Enum CAPIControlType
            Not_Specified = 0
            Status = 1
            Values = 2
            Button = 3
            IRButton = 4
            ThermMode = 7
            ThermFan = 8
            ThermSetpoint = 9
            Single_Text_from_List = 10
            List_Text_from_List = 11
            TextBox_Number = 12
            TextBox_String = 13
            ValuesRange = 14
            ValuesRangeSlider = 15
            Radio_Option = 16
            Button_Script = 17
            Color_Picker = 18
        End Enum

        ''' <summary>
        ''' The API a device belongs to; the same values as DeviceTypeInfo.eDeviceAPI.
        ''' </summary>
        <Serializable()>
        Public Enum eDeviceAPI
            No_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.No_API
            Plug_In = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
            Thermostat = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
            Media = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Media
            Security = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Security
            Energy = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy
        End Enum

        ''' <summary>
        ''' How a voice command trigger matches what was heard.
        ''' </summary>
        <Serializable()>
        Public Enum enumVCMDType
            Equals = 0
        End Enum

        ''' <summary>
        ''' What the core does after a plug-in handled a post of its device configuration page.
        ''' </summary>
        <Serializable()>
        Public Enum ConfigDevicePostReturn
            DoneAndSave = 1
            DoneAndCancel = 2
            DoneAndCancelAndStay = 3
            CallbackOnce = 4
            CallbackTimer = 5
        End Enum

        ''' <summary>
        ''' What a BACKUP_CHANGED event reports.
        ''' </summary>
        <Serializable()>
        Public Enum eBackupChangeEvent
            BackupStarted = 1
        End Enum

        ''' <summary>
        ''' The device property that a remote DeviceClass asks the core to change
        ''' (IHSApplication.DeviceProperty_*).
        ''' </summary>
        <Serializable()>
        Public Enum eDeviceProperty
            AdditionalDisplayData
            Address
            AssociatedDevices_Add
            AssociatedDevices_ClearAll
            AssociatedDevices_Remove
            Attention
            Can_Dim
            Code
            DeviceType
            Device_Type_String
            Image
            ImageLarge
            [Interface]
            InterfaceInstance
            Last_Change
            LinkedDevice
            Location
            Location2
            MISC_Clear
            MISC_Set
            Name
            OLD_Values
            PlugExtraData
            Ref
            Relationship
            ScaleText
            ScriptFunc
            ScriptName
            Status_Support
            StringSelected
            UserAccess
            UserNote
            VoiceCommand
        End Enum

        ''' <summary>
        ''' What a plug-in can do (IPlugInAPI.Capabilities, a bit mask). CA_IO is the bit the
        ''' energy-monitor plug-in gives as its own CA_IO constant (4).
        ''' </summary>
        <Serializable()>
        Public Enum eCapabilities
            CA_IO = 4
        End Enum

        ''' <summary>
        ''' Bits of a device type's Attributes (Classes.DeviceType), as the device page sets them
        ''' from its dimming, status and protocol choices (Web_UI_Devices.DevicePost).
        ''' </summary>
        <Serializable()>
        Public Enum DevAttr
            CanDim = &H1
            CanStatusOnly = &H2
            CanDim_PresetDim = &H4
            CanDimExtended = &H8
            SmartLincProtocol = &H10
            StatusOnly = &H20
            CanThermostat = &H40
            CompProtocol = &H80
            CanDimDirect = &H400
        End Enum

        ''' <summary>
        ''' Bits of a device type's Attributes that the engine reads: RunTimer (the first bit) marks
        ''' a type whose script is run on its poll rate.
        ''' </summary>
        <Serializable()>
        Public Enum DeviceTypeAttributeMask
            RunTimer = &H1
        End Enum

        ''' <summary>
        ''' Device MISC bits as the device status page reads them. Status_Only, Thermostat and
        ''' Non_Dimmable are the bits of the core's dvMISC (Global_Enums) STATUS_ONLY, THERMOSTAT and
        ''' ON_OFF_ONLY; AccumMeterRes and SortByValue take its unused bits MISC_UNUSED_15 and 16.
        ''' </summary>
        <Serializable()>
        Public Enum DeviceMisc
            Status_Only = &H10
            Thermostat = &H40
            Non_Dimmable = &H10000
            AccumMeterRes = &H10000000
            SortByValue = &H20000000
        End Enum

        ''' <summary>
        ''' Device MISC bits that the thermostat poll (SC_main.ThermProc) reads: the devices that
        ''' poll are the thermostats (dvMISC.THERMOSTAT), and MISC_DEVICE_NOSCRIPT keeps a device's
        ''' poll script from running (dvMISC's unused bit MISC_UNUSED_17).
        ''' </summary>
        <Serializable()>
        Public Enum DeviceExtraDataPropertyMask
            MISC_Device_Polls = &H40
            MISC_DEVICE_NOSCRIPT = &H40000000
        End Enum

    End Class

    ''' <summary>
    ''' The use a control (or a status/value pair) has, so that callers can find the "on" or "off"
    ''' control of any device.
    ''' </summary>
    <Serializable()>
    Public Enum ePairControlUse
        Not_Specified = 0
        _On = 1
        _Off = 2
        _Dim = 3
        _ColorControl = 4
    End Enum

    ''' <summary>
    ''' Whether a status/value pair is a status, a control, or both.
    ''' </summary>
    <Serializable()>
    Public Enum ePairStatusControl
        Status = 1
        Control = 2
        Both = 3
    End Enum

    ''' <summary>
    ''' Even or odd day/month. Same values as the core's Global_Enums.CD_DAY_EvenOdd.
    ''' </summary>
    <Serializable()>
    Public Enum CD_DAY_EvenOdd
        Even = 0
        Odd = 1
    End Enum

    ''' <summary>
    ''' Which weekday of a month. Same values as the core's Global_Enums.CD_DAY_IS_TYPE (FIFTH is
    ''' 6, after LAST).
    ''' </summary>
    <Serializable()>
    Public Enum CD_DAY_IS_TYPE
        FIRST = 1
        SECOND = 2
        THIRD = 3
        FOURTH = 4
        LAST = 5
        FIFTH = 6
    End Enum

End Namespace
