' There are two values only: ZW_STOP_MODE is 2 and ZW_WUT_MODE is 3.
Namespace ZWSecurity.Communication
Public Enum SleepMode
    ZW_STOP_MODE = &H2
    ZW_WUT_MODE = &H3
End Enum
End Namespace
