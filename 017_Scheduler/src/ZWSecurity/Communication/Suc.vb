' Numbers the update outcomes 0 through 4, with UpdateDone as zero.
Namespace ZWSecurity.Communication
Public Enum Suc
    UpdateDone = &H0
    UpdateAbort = &H1
    UpdateWait = &H2
    UpdateDisabled = &H3
    UpdateOverflow = &H4
End Enum
End Namespace
