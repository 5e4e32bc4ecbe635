Option Strict Off
Option Explicit On
Namespace Classes
''' <summary>
''' Holds one action of a scheduled event. Data lives in public fields; the prop_ properties wrap a
''' few of them for COM clients, and reading through a field or its property gives the same value.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), ComClass(EventActionClass.ClassId, EventActionClass.InterfaceId, EventActionClass.EventsId)> Public Class EventActionClass
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' COM identity of this class. Changing any of these GUIDs breaks clients already registered
    ''' against it.
    ''' </summary>
    Public Const ClassId As String = "50A8A534-D1E7-4D90-BEA4-72A7C4CE3844"
    Public Const InterfaceId As String = "B87B655A-45CF-4A4D-BDC4-314CA6987B78"
    Public Const EventsId As String = "E08B38E4-EFA1-4BF5-BFA3-B19D2BE8541B"

    'values for action_type property
    Public Enum action_type_value
        ''' <summary>
        ''' Callers pass these as plain numbers through prop_action_type, so the numbers must stay
        ''' fixed. none is 0, which is also the action_type of a new object.
        ''' </summary>
        none = 0
        device = 1
        speak = 2
        play_wave = 3
        therm_setpoint = 4
        prog_launch = 5
        light_dim = 6
        comment = 7
        email = 8
        infrared = 9
        script = 10
        dial_Connection = 11
        wait = 12
        delay = 13
        run_event = 14
        script_wait = 15
        write_speaker = 16
        zwave = 17
        phone_call = 18
    End Enum

    'values for device_dimto property
    Public Enum device_dimto_value
        ''' <summary>
        ''' No member is 0, so device_dimto on a new object matches none of these names until set.
        ''' </summary>
        device_on = 1
        last_state = 2
        device_off = 3
    End Enum

    'values for therm_action property
#If False Then ' One enum: therm_action is Classes.action_thermostat_value (action_types.vb), the names the engine and the pages read.
    Public Enum action_thermostat_value
        ''' <summary>
        ''' No member is 0, so therm_action on a new object matches none of these names until set.
        ''' </summary>
        temp_heat_setpoint = 1
        temp_cool_setpoint = 2
        thermostat_mode = 3
    End Enum
#End If

    'values for zwave_action_subtype property
    Public Enum zwave_action_subtype_value
        ''' <summary>
        ''' zwave_action_subtype is an Integer field, not this enum, so any number can be stored in
        ''' it.
        ''' </summary>
        command_class = 1
        binary_switch = 2
    End Enum

    Public Enum phone_action_values
        ''' <summary>
        ''' No member is 0, so phone_action on a new object matches none of these names until set.
        ''' </summary>
        send_text = 1
        answer = 2
        dial = 3
        hangup = 4
        send_text_to_number = 5
    End Enum


    'local variable(s) to hold property value(s)
    Public evref As Integer 'local copy
    Public action_order As Integer 'local copy
    Public action_type As action_type_value 'local copy
    Public device_refs As String = "" 'local copy
    Public device_dimval As Integer 'local copy
    Public device_dimto As device_dimto_value 'local copy
    Public device_string As String = "" 'local copy
    Public device_value As Integer 'local copy
    Public device_secs_delay As Integer 'local copy
    ''' <summary>
    ''' Starts at 2 rather than 0.
    ''' </summary>
    Public device_command As Integer = 2 'local copy
    Public speak_string As String = "" 'local copy
    Public wave_file As String = "" 'local copy
    Public audio_host As String = "" 'local copy
    Public audio_wait As Boolean 'local copy
    Public therm_heat_setpoint As Integer 'local copy
    Public therm_cool_setpoint As Integer 'local copy
    Public therm_mode As Integer 'local copy
    Public therm_action As action_thermostat_value 'local copy
    Public launch_application As String = "" 'local copy
    Public launch_application_params As String = "" 'local copy
    Public email_subject As String = "" 'local copy
    Public email_body As String = "" 'local copy
    Public email_from As String = "" 'local copy
    Public email_attachment As String = "" 'local copy
    Public email_to As String = "" 'local copy
    Public infrared As String = "" 'local copy
    Public script As String = "" 'local copy
    Public dial_connection_name As String = ""
    Public pi_actions As String = ""
    ''' <summary>
    ''' The wait and delay parts are separate fields and are never normalized. For example,
    ''' wait_seconds = 90 stays 90 rather than becoming 1 minute and 30 seconds.
    ''' </summary>
    Public wait_minutes As Integer
    Public wait_seconds As Integer
    Public wait_ms As Integer
    Public cancel_event_name As String = ""
    Public delay_hours As Integer
    Public delay_minutes As Integer
    Public delay_seconds As Integer
    Public run_event_ref As Integer
    Public run_event_ref_temp As String = ""
    Public script_wait As Boolean
    Public speaker_message As String = ""
    Public script_single_instance As Boolean
    Public zwave_action_subtype As Integer
    Public zwave_action_ref As Integer
    Public zwave_action_int As Integer
    ''' <summary>
    ''' Has no initializer, so it reads as Nothing until set, unlike the other strings here, which
    ''' start as "".
    ''' </summary>
    Public zwave_action_string As String
    Public phone_action As phone_action_values
    ''' <summary>
    ''' Defaults to True, unlike the other Boolean fields, which start as False.
    ''' </summary>
    Public speak_to_phone As Boolean = True
    Public phone_ring_count As Integer
    Public phone_greeting As String = ""
    Public phone_dial_number As String = ""
    Public phone_dial_speak As String = ""
    Public phone_ring_timeout As Integer
    Public phone_ring_speak As String = ""
    Public phone_ring_on_time As Integer
    Public phone_ring_off_time As Integer
    Public phone_line_number As Integer

    ''' <summary>
    ''' Public parameterless constructor, needed for creation through COM.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Property prop_device_dimval() As Integer
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.prop_device_dimval
            prop_device_dimval = device_dimval
        End Get
        Set(ByVal Value As Integer)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.prop_device_dimval = 5
            device_dimval = Value
        End Set
    End Property

    Public Property prop_script() As String
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.prop_script
            prop_script = script
        End Get
        Set(ByVal Value As String)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.prop_script = 5
            script = Value
        End Set
    End Property


    Public Property prop_evref() As Integer
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.prop_evref
            prop_evref = evref
        End Get
        Set(ByVal Value As Integer)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.prop_evref = 5
            evref = Value
        End Set
    End Property


    ''' <summary>
    ''' Exposes the enum field as an Integer. The setter converts any Integer without checking that
    ''' it names a member, so 99 is stored as 99.
    ''' </summary>
    Public Property prop_action_type() As Integer
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.prop_action_type
            prop_action_type = action_type
        End Get
        Set(ByVal Value As Integer)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.prop_action_type = 5
            action_type = Value
        End Set
    End Property


    Public Property prop_device_command() As Integer
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.prop_device_command
            prop_device_command = device_command
        End Get
        Set(ByVal Value As Integer)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.prop_device_command = 5
            device_command = Value
        End Set
    End Property


    Public Property prop_device_refs() As String
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.prop_device_refs
            prop_device_refs = device_refs
        End Get
        Set(ByVal Value As String)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.prop_device_refs = 5
            device_refs = Value
        End Set
    End Property


    Public Property prop_action_order() As Integer
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.prop_action_order
            prop_action_order = action_order
        End Get
        Set(ByVal Value As Integer)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.prop_action_order = 5
            action_order = Value
        End Set
    End Property

End Class
End Namespace
