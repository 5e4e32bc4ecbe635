' Pairs a nonce byte array with a node id and a remaining-life counter.
Namespace ZWSecurity
Public Structure InternalNonceList

    Public nonce As Byte()

    Public lifeLeft As Integer

    Public nodeId As Integer

End Structure
End Namespace
