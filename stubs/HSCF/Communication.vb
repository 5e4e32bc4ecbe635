' Stand-in for the outside TCP RPC service library: the end point and connection state types.
Option Strict On

Namespace HSCF.Communication.Scs.Communication

    ''' <summary>Whether a service client is connected to its server.</summary>
    Public Enum CommunicationStates
        Connected
        Disconnected
    End Enum

End Namespace

Namespace HSCF.Communication.Scs.Communication.EndPoints.Tcp

    ''' <summary>
    ''' A server address and TCP port. An empty address on the server side means every local address.
    ''' </summary>
    Public Class ScsTcpEndPoint

        Friend ReadOnly IpAddress As String
        Friend ReadOnly TcpPort As Integer

        Public Sub New(ByVal ipAddress As String, ByVal tcpPort As Integer)
            Me.IpAddress = ipAddress
            Me.TcpPort = tcpPort
        End Sub

        Public Overrides Function ToString() As String
            Return "tcp://" & IpAddress & ":" & TcpPort
        End Function

    End Class

End Namespace
