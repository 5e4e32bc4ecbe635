' Start is 2, Stop is 5 and StopFailed is 6, the same numbers CreateNewPrimaryControllerMode uses.
Namespace ZWSecurity.Communication
Public Enum ControllerChangeMode
    Start = &H2
    [Stop] = &H5
    StopFailed = &H6
End Enum
End Namespace
