' Numbers statuses 0 through 5 in order, with NodeOk as zero.
Namespace ZWSecurity.Communication
Public Enum NodeFailedStatus
    NodeOk = &H0
    NodeRemoved = &H1
    NodeNotRemoved = &H2
    NodeReplace = &H3
    NodeReplaceDone = &H4
    NodeReplaceFailed = &H5
End Enum
End Namespace
