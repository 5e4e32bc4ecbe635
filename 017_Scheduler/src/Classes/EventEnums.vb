Namespace Classes

    ''' <summary>
    ''' The kind of a trigger or condition (EvTrig_BASE.TriggerType) and of a queued trigger
    ''' evaluation record (clsEventTriggerEval_BASE.EventTriggerEvalType). Zero is TYPE_UNDEFINED, so
    ''' an unset value names no trigger; -1 is used by the web pages as "no selection" and must stay
    ''' free. The pages list the types in value order (Enum.GetValues).
    ''' </summary>
    Public Enum TRIGGER_TYPE
        TYPE_UNDEFINED = 0
        TYPE_TIME = 1
        TYPE_RECURRING = 2
        TYPE_DATE_DAY = 3
        TYPE_VALUE_CHANGE = 4
        TYPE_POP_MAIL = 5
        TYPE_PHONE = 6
        TYPE_VOICE_REC = 7
        TYPE_MANUAL = 8
        TYPE_COUNTER = 9
        TYPE_TIMER = 10
        TYPE_MOON_PHASE = 11
        TYPE_GLOBAL_CONDITIONS = 12
        TYPE_MIRROR_DEVICE = 13
        TYPE_HSMODE = 14
        TYPE_CONTROL = 15
        TYPE_PLUGIN = 99
    End Enum

    ''' <summary>
    ''' Sub-types of the time trigger (EvTrig_TIME.TriggerSubType); 1 is "The Time is This:".
    ''' </summary>
    Public Enum TRIGGER_TIME_Types
        tt_Time = 1
    End Enum

    ''' <summary>
    ''' The kind of an event action (EvAct_BASE.Action_Type). Names shared with action_type_value keep
    ''' its numbers. The action dropdown lists the types in value order (Enum.GetValues) and posts the
    ''' number back to EventManager.CreateAction.
    ''' </summary>
    Public Enum ACTION_TYPE
        ACTION_DEVICE = 1
        ACTION_RUN_EVENT = 2
        ACTION_SPEAK = 3
        ACTION_WAVE_FILE = 4
        ACTION_SCRIPT = 5
        ACTION_SEND_EMAIL = 7
        ACTION_WAIT = 11
        ACTION_CANCEL_EVENT = 12
        ACTION_REMOVE_DELAYED_DV = 13
        ACTION_REMOVE_DELAYED_EV = 14
        ACTION_LAUNCH_APP = 16
        ACTION_PHONE = 21
        ACTION_GLOBAL_ACTIONS = 23
        ACTION_TIMER = 24
        ACTION_COUNTER = 25
        ACTION_CHANGE_AUDIO = 26
        ACTION_EMAIL_COMMAND = 27
        ACTION_RECORD_VIDEO = 28
        ACTION_PLUGIN = 99
    End Enum

    ''' <summary>
    ''' Flag bits of an action's Misc value (EvAct_BASE.Misc_Set/Misc_Clear/MiscCheck).
    ''' </summary>
    <Flags()>
    Public Enum evActMISC As UInteger
        ACTION_CONFIGURED = &H1
        DISABLED = &H2
        EDIT_ACTION = &H4
        NEW_ACTION = &H8
    End Enum

    ''' <summary>
    ''' Flag bits of a trigger's Misc value (EvTrig_BASE.iTrigMisc, Misc_Set/Misc_Clear/Misc).
    ''' </summary>
    <Flags()>
    Public Enum evTrigMISC As UInteger
        TRIGGER_CONFIGURED = &H1
        EDIT_TRIGGER = &H2
        NEW_TRIGGER = &H4
        VOICE_CONFIRM = &H8
    End Enum

    ''' <summary>
    ''' Flag bits of an event's Misc value (EventClass.Misc_Set/Misc_Clear/MiscCheck). The web pages
    ''' read single bits by number (functions.event_misc), so the values must not change.
    ''' </summary>
    <Flags()>
    Public Enum evMISC As UInteger
        DISABLED = &H1
        DEL_AFTER_TRIG = &H2
        INCLUDE_PF = &H4
        EVNO_LOG = &H8
        SECURITY = &H10
        DELAYED_ACTION = &H20
        PRIORITY_EVENT = &H40
        VOICE_COMMAND = &H80
        EDIT_ALL = &H100
        ADVANCED_OPTIONS = &H200
        AMAZON_DISCOVERY_ENABLED = &H400
        GOOGLE_DISCOVERY_ENABLED = &H800
    End Enum

    ''' <summary>
    ''' What a configuration store call (Database_Utils.DoDBConfigItem, SaveDBItem.Do_What) is to do
    ''' with the object handed to it.
    ''' </summary>
    Public Enum DBDoWhat
        SaveEverything = 0
        SaveDevice = 1
        SaveDeviceStates = 2
        DeleteDevice = 3
        SaveEvents = 4
        DeleteEvent = 5
        SaveEventGroup = 6
        SaveEventGroups = 7
        DeleteEventGroup = 8
        SaveEventTypes = 9
        SaveCounter = 10
        DeleteCounter = 11
        SaveTimer = 12
        DeleteTimer = 13
        SaveCategories = 14
        Vacuum = 15
        SaveZWScenes = 16
    End Enum

    ''' <summary>
    ''' What kind of configuration item changed (Global_Utils.SetConfigChangeEvent).
    ''' </summary>
    Public Enum ConfigChangeType
        change_device = 0
        change_event = 1
    End Enum

    ''' <summary>
    ''' How a configuration item changed (Global_Utils.SetConfigChangeEvent).
    ''' </summary>
    Public Enum Delete_Add_Change
        Unknown = 0
        Add = 1
        Delete = 2
        Change = 3
    End Enum

End Namespace
