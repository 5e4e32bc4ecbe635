' Numbers device commands and dim-to modes; the command numbers are not contiguous, so only the
' listed values name a command.
Namespace Classes
Public Enum device_command_value
    COMMAND_ALL_UNITS_OFF = 0
    COMMAND_ALL_LIGHTS_ON = 1
    COMMAND_ON = 2
    COMMAND_OFF = 3
    COMMAND_DIM = 4
    COMMAND_BRIGHT = 5
    ''' <summary>
    ''' Command values jump from 5 to 16, 19, 20 and 24, and the numbers in between have no name.
    ''' </summary>
    COMMAND_DIM_TO_OFF = 16
    COMMAND_VALUE_SET = 19
    COMMAND_VALUE_INCREMENT = 20
    COMMAND_VALUE_DECREMENT = 24
End Enum

Public Enum device_dimto_value
    DIMTO_RELATIVE = 0
    DIMTO_ABSOLUTE = 1
    DIMTO_ABSOLUTE_BRIGHT = 2
    DIMTO_RELATIVE_BRIGHT = 3
End Enum
End Namespace
