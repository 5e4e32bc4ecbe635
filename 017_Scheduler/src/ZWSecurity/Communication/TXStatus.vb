' OK duplicates CompleteOk at 0, and Incomplete_PreviousTxActive takes 3, the value between
' CompleteFail and CompleteNoRoute.
Namespace ZWSecurity.Communication
Public Enum TXStatus
    CompleteOk = &H0
    CompleteNoAcknowledge = &H1
    CompleteFail = &H2
    CompleteNoRoute = &H4
    NoAcknowledge = &H5
    ResMissing = &H6
    OK = CompleteOk : Incomplete_PreviousTxActive = &H3 ' the names ZWave_Devices.NewDevice reads
End Enum
End Namespace
