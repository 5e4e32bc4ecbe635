' Two data holders: SecureQueue gathers a node id, data bytes, a length, flags, an attempt count
' and a ZwaveAPI reference into public fields, and TXStatusEventArgs passes a TXStatus value to
' event handlers.
Option Strict On
Namespace ZWSecurity
Public Class SecureQueue

    Public nodeId As Byte
    Public data As Byte()
    Public dataLength As Byte
    Public requestNonce As Boolean
    Public transmitAttempt As Integer = 0
    Public secondFrame As Boolean
    Public ZWInterface As ZwaveAPI

    ''' <summary>
    ''' The data array is stored by reference. dataLength is kept separately and is not checked
    ''' against data.Length. ZWInterface is only read, so the caller's variable is left as it was.
    ''' </summary>
    Public Sub New(ByVal nodeId As Byte, ByVal data() As Byte, ByVal dataLength As Byte, ByVal requestNonce As Boolean, ByVal transmitAttempt As Integer, ByVal secondFrame As Boolean, ByRef ZWInterface As ZwaveAPI)

        Me.nodeId = nodeId
        Me.data = data
        Me.dataLength = dataLength
        Me.requestNonce = requestNonce
        Me.transmitAttempt = transmitAttempt
        Me.secondFrame = secondFrame
        Me.ZWInterface = ZWInterface
    End Sub

End Class

Public Class TXStatusEventArgs
    Inherits EventArgs

    Private m_txStatus As Communication.TXStatus

    Public Sub New(ByVal txStatus As Communication.TXStatus)
        m_txStatus = txStatus
    End Sub

    Public ReadOnly Property TXStatus() As Communication.TXStatus
        Get
            Return m_txStatus
        End Get
    End Property
End Class
End Namespace
