' Numbers modes 0 through 6 with no gaps, with None as zero.
Namespace ZWSecurity.Communication
Public Enum Mode
    None = &H0
    NodeAny = &H1
    NodeController = &H2
    NodeSlave = &H3
    NodeExisting = &H4
    NodeStop = &H5
    NodeStopFailed = &H6
End Enum
End Namespace
