' Three event-argument wrappers, each carrying a DataPacket reference given at construction. Only
' ApplicationCommandEventArgs adds an isSecure flag, which stays False when the one-argument
' constructor is used.
Option Strict On

Namespace ZWSecurity.Communication
Public Class ApplicationCommandEventArgs
    Inherits EventArgs
    Private packet As DataPacket
    Public isSecure As Boolean = False
    Public Sub New(ByVal packet As DataPacket)
        Me.packet = packet
    End Sub
    Public Sub New(ByVal packet As DataPacket, ByVal isSecure As Boolean)
        Me.packet = packet
        Me.isSecure = isSecure
    End Sub

    ''' <summary>
    ''' Returns the same packet instance that was passed in, without a null check, so all handlers
    ''' share one object.
    ''' </summary>
    Public ReadOnly Property GetPacket() As DataPacket
        Get
            Return packet
        End Get
    End Property
End Class

Public Class ApplicationSlaveCommandEventArgs
    Inherits EventArgs
    Private packet As DataPacket
    Public Sub New(ByVal packet As DataPacket)
        Me.packet = packet
    End Sub

    Public ReadOnly Property GetPacket() As DataPacket
        Get
            Return packet
        End Get
    End Property
End Class


Public Class UnknownCommandEventArgs
    Inherits EventArgs
    Private packet As DataPacket
    Public Sub New(ByVal packet As DataPacket)
        Me.packet = packet
    End Sub

    Public ReadOnly Property GetPacket() As DataPacket
        Get
            Return packet
        End Get
    End Property
End Class
End Namespace
