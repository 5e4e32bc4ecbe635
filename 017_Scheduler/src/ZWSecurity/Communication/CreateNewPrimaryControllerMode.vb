' Shares its three values, 2, 5 and 6, with ControllerChangeMode.
Namespace ZWSecurity.Communication
Public Enum CreateNewPrimaryControllerMode
    Start = &H2
    [Stop] = &H5
    StopFailed = &H6
End Enum
End Namespace
