' Numbers three assignment statuses from 0 to 2, with AssignComplete as zero.
Namespace ZWSecurity.Communication
Public Enum SlaveLearnStatus
    AssignComplete = &H0
    AssignNodeIdDone = &H1
    AssignRangeInfoUpdate = &H2
End Enum
End Namespace
