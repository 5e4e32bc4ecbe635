' The update values run from &H21 to &H23, and None alone is zero.
Namespace ZWSecurity.Communication
Public Enum RequestNeighbor
    None = &H0
    UpdateStarted = &H21
    UpdateDone = &H22
    UpdateFailed = &H23
End Enum
End Namespace
