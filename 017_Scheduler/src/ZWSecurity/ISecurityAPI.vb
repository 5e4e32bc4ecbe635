' Declares the secure-messaging surface: shared state (a send queue, supported command classes, a
' scheme byte and a secure node list), key setup, secure sends and their abort.
' ProcessIncomingSecure has the handler signature of IApplicationLayer.ApplicationCommandEvent,
' and APISendDataSecureCompletedEvent reports when a send completes.
Imports System
Imports System.Collections.Generic

Namespace ZWSecurity
Public Interface ISecurityAPI
    ReadOnly Property SecureSendQueue() As Queue(Of SecureQueue)

    Property SupportedCommandClasses() As Byte()

    Property SecurityScheme() As Byte

    Property SecureNodelist() As List(Of Byte)

    Sub ZW_SendDataSecureAbort()

    Sub ProcessIncomingSecure(ByVal sender As Object, ByVal e As Scheduler.ZWSecurity.Communication.ApplicationCommandEventArgs)

    Function NetworkKeySet(ByVal nodeId As Byte) As Scheduler.ZWSecurity.Communication.TXStatus

    Sub NetworkKeyExchangeKeySet(ByVal generateKey As Boolean, ByVal tempKey As Byte())

    ''' <summary>
    ''' dataLength is a Byte, so one call can describe at most 255 data bytes.
    ''' </summary>
    Function ZW_SendDataSecure(ByVal nodeId As Byte, ByVal data As Byte(), ByVal dataLength As Byte, ByVal requestNonce As Boolean, _
     ByVal transmitAttempt As Integer, ByVal secondFrame As Boolean) As Scheduler.ZWSecurity.Communication.TXStatus

    Sub GenerateNetworkKey()

    Function ByteArrayEquals(ByVal array1 As Byte(), ByVal array2 As Byte()) As Boolean


    Event APISendDataSecureCompletedEvent As EventHandler(Of TXStatusEventArgs)
End Interface
End Namespace
