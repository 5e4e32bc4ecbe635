Imports System.Collections.Generic

Namespace Global.HomeSeer.PluginSdk

    ''' <summary>
    ''' What the core asks of a newer plug-in: its identity and abilities, start and stop, events,
    ''' device polling and control, its callable functions and properties, its triggers and actions
    ''' (as TrigActInfo), its page posts and its settings and device configuration pages (page JSON).
    ''' The web server, the web pages and the plug-in holder (ModernPluginHolder, which calls the
    ''' members by name with these argument types) call it, over the plug-in's connection.
    ''' </summary>
    Public Interface IPlugin
        ReadOnly Property Id As String
        ReadOnly Property Name As String
        ReadOnly Property AccessLevel As Integer
        ReadOnly Property Capabilities As Integer
        ReadOnly Property SupportsMultipleInstances As Boolean
        ReadOnly Property SupportsMultipleInstancesSingleEXE As Boolean
        ReadOnly Property SupportsAddDevice As Boolean
        ReadOnly Property SupportsConfigDevice As Boolean
        ReadOnly Property SupportsConfigDeviceAll As Boolean
        ReadOnly Property SupportsConfigFeature As Boolean
        ReadOnly Property RaisesGenericCallbacks As Boolean

        Function InitIO() As Boolean
        Sub ShutdownIO()
        Function InterfaceStatus() As HomeSeerAPI.IPlugInAPI.strInterfaceStatus
        Sub HSEvent(eventType As HomeSeer.PluginSdk.Constants.HSEvent, params As Object())
        Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)

        Function PollDevice(deviceRef As Integer) As HomeSeerAPI.IPlugInAPI.PollResultInfo
        Sub SetIOMulti(controls As List(Of HomeSeerAPI.CAPI.CAPIControl))

        Function PluginFunction(procName As String, params As Object()) As Object
        Function PluginPropertyGet(propName As String, params As Object()) As Object
        Sub PluginPropertySet(propName As String, value As Object)

        Function PostBackProc(page As String, data As String, user As String, userRights As Integer) As String
        Function ConfigDevice(deviceRef As Integer, user As String, userRights As Integer, newDevice As Boolean) As String
        Function ConfigDevicePost(deviceRef As Integer, data As String, user As String, userRights As Integer) As Integer
        Function SaveJuiSettingsPages(jsonString As String) As Boolean
        Function HasJuiDeviceConfigPage(deviceRef As Integer) As Boolean
        Function GetJuiDeviceConfigPage(deviceRef As Integer) As String
        Function SaveJuiDeviceConfigPage(pageContent As String, deviceRef As Integer) As Boolean

        Function ActionCount() As Integer
        Function ActionName(actionNumber As Integer) As String
        Function ActionBuildUI(actInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As String
        Function ActionConfigured(actInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As Boolean
        Function ActionFormatUI(actInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As String
        Function ActionProcessPostUI(postData As System.Collections.Specialized.NameValueCollection, actInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn
        Function ActionReferencesDevice(actInfo As HomeSeer.PluginSdk.Events.TrigActInfo, devRef As Integer) As Boolean
        Function HandleAction(actInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As Boolean

        Function HasTriggers() As Boolean
        Function TriggerCount() As Integer
        Function TriggerName(triggerNumber As Integer) As String
        Function HasConditions(triggerNumber As Integer) As Boolean
        Function SubTriggerCount(triggerNumber As Integer) As Integer
        Function SubTriggerName(triggerNumber As Integer, subTriggerNumber As Integer) As String
        Function TriggerBuildUI(trigInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As String
        Function TriggerConfigured(trigInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As Boolean
        Function TriggerFormatUI(trigInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As String
        Function TriggerProcessPostUI(postData As System.Collections.Specialized.NameValueCollection, trigInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn
        Function TriggerReferencesDevice(trigInfo As HomeSeer.PluginSdk.Events.TrigActInfo, devRef As Integer) As Boolean
        Function TriggerTrue(trigInfo As HomeSeer.PluginSdk.Events.TrigActInfo, isCondition As Boolean) As Boolean
    End Interface

End Namespace

Namespace Global.HomeSeer.PluginSdk.Logging

    ''' <summary>
    ''' The kind of a log entry, from the least to the most severe; the name is what the log shows
    ''' (WriteMon), and 4 is an error (Global_UtilsHS4.Menus, Global_Utils.HS4).
    ''' </summary>
    Public Enum ELogType
        Trace = 0
        Debug = 1
        Info = 2
        Warning = 3
        [Error] = 4
    End Enum

End Namespace

Namespace Global.HomeSeer.PluginSdk.Constants

    ''' <summary>
    ''' The events a plug-in can register for (RegisterEventCB). The values are those of the
    ''' legacy events, so the plug-in manager passes them on unchanged.
    ''' </summary>
    Public Enum HSEvent
        LOG = CInt(HomeSeerAPI.Enums.HSEvent.LOG)
        STATUS_CHANGE = CInt(HomeSeerAPI.Enums.HSEvent.STATUS_CHANGE)
        AUDIO = CInt(HomeSeerAPI.Enums.HSEvent.AUDIO)
        CONFIG_CHANGE = CInt(HomeSeerAPI.Enums.HSEvent.CONFIG_CHANGE)
        VOICE_REC = CInt(HomeSeerAPI.Enums.HSEvent.VOICE_REC)
        VALUE_SET = CInt(HomeSeerAPI.Enums.HSEvent.VALUE_SET)
        VALUE_CHANGE = CInt(HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE)
        STRING_CHANGE = CInt(HomeSeerAPI.Enums.HSEvent.STRING_CHANGE)
        GENERIC_EVENT = CInt(HomeSeerAPI.Enums.HSEvent.GENERIC_EVENT)
        SETUP_CHANGED = CInt(HomeSeerAPI.Enums.HSEvent.SETUP_CHANGED)
        SPEAKER_CONNECT = CInt(HomeSeerAPI.Enums.HSEvent.SPEAKER_CONNECT)
        RUN_SCRIPT_SPECIAL = CInt(HomeSeerAPI.Enums.HSEvent.RUN_SCRIPT_SPECIAL)
        DEVICE_ADDED = CInt(HomeSeerAPI.Enums.HSEvent.DEVICE_ADDED)
        DEVICE_CHANGE = CInt(HomeSeerAPI.Enums.HSEvent.DEVICE_CHANGE)
        DEVICE_CONTROL = CInt(HomeSeerAPI.Enums.HSEvent.DEVICE_CONTROL)
        BACKUP_CHANGED = CInt(HomeSeerAPI.Enums.HSEvent.BACKUP_CHANGED)
    End Enum

    ''' <summary>
    ''' The editions of the program (GetHSEdition): the licence's editions, same names and
    ''' numbers; NONE is an unlicensed program.
    ''' </summary>
    Public Enum editions
        NONE = CInt(Global.Scheduler.clsRegister.editions.NONE)
        HS4STANDARD = CInt(Global.Scheduler.clsRegister.editions.HS4STANDARD)
        HS4PRO = CInt(Global.Scheduler.clsRegister.editions.HS4PRO)
    End Enum

    ''' <summary>
    ''' Whether an energy device makes or uses energy. The values pass on as numbers to the legacy
    ''' energy device type; a device that sends data without being set up becomes a consumer (1).
    ''' </summary>
    Public Enum enumEnergyDevice
        Producer = 0
        Consumer = 1
    End Enum

End Namespace

Namespace Global.HomeSeer.PluginSdk.Events

    ''' <summary>
    ''' A plug-in trigger or action as the event engine holds it: the ids of the trigger/action in
    ''' the event (UID, evRef), its number and sub number in the plug-in, and the plug-in's own
    ''' serialized settings (DataIn).
    ''' </summary>
    <Serializable()>
    Public Class TrigActInfo
        Public Property UID As Integer
        Public Property evRef As Integer
        Public Property TANumber As Integer
        Public Property SubTANumber As Integer
        Public Property DataIn As Byte()
        Public Property Instance As String = ""
    End Class

    ''' <summary>
    ''' One trigger group of an event: its number and the texts of its triggers.
    ''' </summary>
    <Serializable()>
    Public Class EventTriggerGroupData
        Public Property GroupNumber As Integer
        Public Property Triggers As String()
    End Class

    ''' <summary>
    ''' An event as the controller reports it (GetEventByRef, GetAllEvents): the same data as the
    ''' legacy event record.
    ''' </summary>
    <Serializable()>
    Public Class EventData
        Public Property Event_Name As String = ""
        Public Property Event_Ref As Integer
        Public Property Event_Type As String = ""
        Public Property GroupName As String = ""
        Public Property GroupID As Integer
        Public Property UserNote As String = ""
        Public Property Last_Triggered As Date
        Public Property Retrigger_Delay As TimeSpan
        Public Property Flag_Delayed_Event As Boolean
        Public Property Flag_Delete_After_Trigger As Boolean
        Public Property Flag_Do_Not_Log As Boolean
        Public Property Flag_Enabled As Boolean
        Public Property Flag_Include_in_Powerfail As Boolean
        Public Property Flag_Priority_Event As Boolean
        Public Property Flag_Security As Boolean
        Public Property Action_Count As Integer
        Public Property Actions As String()
        Public Property Trigger_Count As Integer
        Public Property Trigger_Group_Count As Integer
        Public Property Trigger_Groups As EventTriggerGroupData()
    End Class

    ''' <summary>
    ''' An event group and the types of its global actions and conditions.
    ''' </summary>
    <Serializable()>
    Public Class EventGroupData
        Public Property GroupName As String = ""
        Public Property GroupID As Integer
        Public Property Global_Actions_Count As Integer
        Public Property Global_Actions As String()
        Public Property Global_Conditions_Count As Integer
        Public Property Global_Conditions As String()
    End Class

End Namespace

Namespace Global.HomeSeer.PluginSdk.Energy

    ''' <summary>
    ''' One energy record of a device: the amount (kWh) over the period Amount_Start to Amount_End
    ''' (Duration seconds), its rate and the direction of the energy (1 used, 2 produced,
    ''' 3 calculated usage, as the legacy record numbers them).
    ''' </summary>
    <Serializable()>
    Public Class EnergyData
        Public Property ID As Integer
        Public Property dvRef As Integer
        Public Property Direction As Integer
        Public Property Device As HomeSeer.PluginSdk.Constants.enumEnergyDevice = HomeSeer.PluginSdk.Constants.enumEnergyDevice.Consumer
        Public Property Amount As Double
        Public Property Amount_Start As Date
        Public Property Amount_End As Date
        Public Property Duration As Integer
        Public Property Rate As Double
        Public Property UserCode As Integer

        Public Sub New()
        End Sub

        Public Sub New(direction As Integer)
            Me.Direction = direction
        End Sub
    End Class

    ''' <summary>
    ''' A named calculator of a device: the energy over Range, ending StartBack before now.
    ''' </summary>
    <Serializable()>
    Public Class EnergyCalcData
        Public Property dvRef As Integer
        Public Property Name As String = ""
        Public Property Range As TimeSpan
        Public Property StartBack As TimeSpan
        Public Property EvenDay As Boolean
        Public Property Amount As Double
        Public Property Cost As Double
    End Class

    ''' <summary>
    ''' The data of one energy graph: which devices, which period and interval, and its size.
    ''' </summary>
    <Serializable()>
    Public Class EnergyGraphData
        Public Property ID As Integer
        Public Property Name As String = ""
        Public Property Type As Integer
        Public Property Interval As Integer
        Public Property StartDate As Date
        Public Property EndDate As Date
        Public Property GoBack As Integer
        Public Property gbInterval As Integer
        Public Property Timespan As Integer
        Public Property tsInterval As Integer
        Public Property FirstOf As Boolean
        Public Property DynamicCalc As Boolean
        Public Property dvRefs As String = ""
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property MobileWidth As Integer
        Public Property MobileHeight As Integer
        Public Property DefaultGraph As Boolean
        Public Property YAxis As Integer
        Public Property IsLocked As Boolean
        Public Property IsVisible As Boolean = True
        Public Property MultiLayered As Boolean
        Public Property LinkedIDs As String = ""
        Public Property AdditionalParameters As String = ""
    End Class

End Namespace

Namespace Global.HomeSeer.PluginSdk.Scheduler
End Namespace
