Namespace ZWSecurity.Communication
''' <summary>
''' Only CompleteOk is 0; 3 is unused, so casting 3 gives no named member.
''' </summary>
Public Enum TXStatus
    CompleteOk = &H0
    CompleteNoAcknowledge = &H1
    CompleteFail = &H2
    CompleteNoRoute = &H4
    NoAcknowledge = &H5
    ResMissing = &H6
End Enum
End Namespace
