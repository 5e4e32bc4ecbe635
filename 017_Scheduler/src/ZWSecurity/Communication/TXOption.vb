' Each nonzero option has its own bit, so options combined with Or stay distinguishable.
Namespace ZWSecurity.Communication
Public Enum TXOption

    TransmitOptionNone = &H0
    TransmitOptionAcknowledge = &H1
    TransmitOptionAutoRoute = &H4
    TransmitOptionLowPower = &H2
    TransmitOptionNoRoute = &H10
    TransmitOptionNoRetransmit = &H40

End Enum
End Namespace
