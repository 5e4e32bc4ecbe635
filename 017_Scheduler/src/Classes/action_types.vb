Namespace Classes
''' <summary>
''' NO_ACTION is 0, the value a default phone_action_values takes.
''' </summary>
Public Enum phone_action_values
    NO_ACTION = 0
    SET_RINGS_TO_ANSWER = 1
    SET_DEFAULT_GREETING = 2
    DIAL_NUMBER = 3
    RING_INTERNAL_PHONES = 4
End Enum

''' <summary>
''' Numbered from 1, so 0 names no action type; 23 to 98 are unused and ACTION_PLUGIN sits apart at
''' 99.
''' </summary>
Public Enum action_type_value
    ACTION_DEVICE = 1 'x10 device
    ACTION_RUN_EVENT = 2 'run an event
    ACTION_SPEAK = 3 'speak the action (text to speech)
    ACTION_WAVE_FILE = 4 'play a wav file
    ACTION_SCRIPT = 5 'run a VB.net or VB script
    ACTION_INFRARED = 6 'xmit an IR command
    ACTION_SEND_EMAIL = 7 'send an email
    ACTION_THERMOSTAT = 8 'set thermostat
    ACTION_DIAL_CONNECT = 9 'connect using dialup modem
    ACTION_DIAL_DISCONNECT = 10 'disconnect the modem
    ACTION_WAIT = 11 'delay the execution of the event
    ACTION_CANCEL_EVENT = 12 'cancel a running event, thereby halting it's execution
    ACTION_REMOVE_DELAYED_DV = 13 'remove a delayed device command from the schedule queue
    ACTION_REMOVE_DELAYED_EV = 14 'remove a delayed event command from the schedule queue
    ACTION_SEND_MESSAGE = 15 'send a message using the browser plugin (MSN, Yahoo, AIM)
    ACTION_LAUNCH_APP = 16 'launch an application
    ACTION_PAUSE_AUDIO = 17
    ACTION_UNPAUSE_AUDIO = 18
    ACTION_MUTE_AUDIO = 19
    ACTION_UNMUTE_AUDIO = 20
    ACTION_PHONE = 21
    ACTION_ZWAVE = 22
    ACTION_PLUGIN = 99
End Enum

''' <summary>
''' The thermostat action of an older event action (EventActionClass.therm_action). The engine
''' (EventAction.vb) names the values ACTION_THERM_*, the older events page THERMOSTAT_*; both names
''' of a value are the same number. Zero names no action.
''' </summary>
Public Enum action_thermostat_value
    ACTION_THERM_FAN_ON = 1
    ACTION_THERM_FAN_AUTO = 2
    ACTION_THERM_MODE_OFF = 3
    ACTION_THERM_MODE_COOL = 4
    ACTION_THERM_MODE_HEAT = 5
    ACTION_THERM_MODE_AUTO = 6
    ACTION_THERM_COOL_TEMP_SETPOINT = 7
    ACTION_THERM_HEAT_TEMP_SETPOINT = 8
    ACTION_THERM_HEAT_TEMP_UP = 9
    ACTION_THERM_HEAT_TEMP_DOWN = 10
    ACTION_THERM_COOL_TEMP_UP = 11
    ACTION_THERM_COOL_TEMP_DOWN = 12
    THERMOSTAT_SET_FAN_ON = ACTION_THERM_FAN_ON
    THERMOSTAT_SET_FAN_AUTO = ACTION_THERM_FAN_AUTO
    THERMOSTAT_SET_OFF = ACTION_THERM_MODE_OFF
    THERMOSTAT_SET_MODE_COOL = ACTION_THERM_MODE_COOL
    THERMOSTAT_SET_MODE_HEAT = ACTION_THERM_MODE_HEAT
    THERMOSTAT_SET_MODE_AUTO = ACTION_THERM_MODE_AUTO
    THERMOSTAT_SET_COOLSP = ACTION_THERM_COOL_TEMP_SETPOINT
    THERMOSTAT_SET_HEATSP = ACTION_THERM_HEAT_TEMP_SETPOINT
    THERMOSTAT_HEATSP_UP = ACTION_THERM_HEAT_TEMP_UP
    THERMOSTAT_HEATSP_DOWN = ACTION_THERM_HEAT_TEMP_DOWN
    THERMOSTAT_COOLSP_UP = ACTION_THERM_COOL_TEMP_UP
    THERMOSTAT_COOLSP_DOWN = ACTION_THERM_COOL_TEMP_DOWN
End Enum

End Namespace
