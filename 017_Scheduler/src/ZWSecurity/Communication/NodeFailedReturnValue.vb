' Each nonzero value is a single bit, from 2 up to &H20, and FailedNodeRemoveStarted alone is
' zero.
Namespace ZWSecurity.Communication
Public Enum NodeFailedReturnValue
    FailedNodeRemoveStarted = &H0
    NotPrimaryController = &H2
    NoCallbackFunction = &H4
    FailedNodeNotFound = &H8
    FailedNodeRemoveProcessBusy = &H10
    FailedNodeRemoveFail = &H20
End Enum
End Namespace
