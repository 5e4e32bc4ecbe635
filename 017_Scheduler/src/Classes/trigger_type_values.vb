' Numbers trigger kinds from 0 through 14 with no gaps, so each value in that range names exactly
' one kind.
Namespace Classes
Public Enum trigger_type_values
    TYPE_TIME = 0
    TYPE_SUNRISE = 1
    TYPE_SUNSET = 2
    TYPE_X10 = 3
    TYPE_CONDITION = 4
    TYPE_POP_MAIL = 5
    TYPE_RECURRING = 6
    TYPE_MANUAL = 7
    TYPE_IRMATCH = 8
    TYPE_SECURITY = 9
    TYPE_PHONE = 10
    TYPE_STATUS_CHANGE = 11
    TYPE_VALUE_CHANGE = 12
    TYPE_PLUGIN = 13
    TYPE_MANUAL_WCOND = 14
End Enum

End Namespace
