' Masking with &HC yields Single, Broad or Multi, and the values 1 and 2 lie outside that mask.
Namespace ZWSecurity.Communication
Public Enum ReceiveStatus
    RoutedBusy = &H1
    LowPower = &H2
    Mask = &HC
    [Single] = &H0
    Broad = &H4
    Multi = &H8
End Enum
End Namespace
