' The values are 0, 1, 4 and 5, and the numbers 2 and 3 have no name.
Namespace ZWSecurity.Communication
Public Enum ZWaveRediscoveryNeededReturnValue
    Done = &H0
    Abort = &H1
    LostFailed = &H4
    LostAccepted = &H5
End Enum
End Namespace
