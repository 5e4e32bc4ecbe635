Option Strict On
Option Explicit On

Imports System.Net
Imports System.Net.NetworkInformation

Namespace ICMP_Packet

    ''' <summary>
    ''' An ICMP echo (ping) to one host, for hs.ping: set HostName, Open (finds the host's address)
    ''' and Ping (sends one echo and waits at most Timeout milliseconds).
    ''' </summary>
    Friend Class CPing

        Public HostName As String = ""
        ''' <summary>
        ''' How long Ping waits for the reply, in milliseconds.
        ''' </summary>
        Public Timeout As Integer = 1000

        Private mAddress As IPAddress

        ''' <summary>
        ''' Finds the address of HostName (a name or an address); False when there is none.
        ''' </summary>
        Public Function Open() As Boolean
            mAddress = Nothing
            If String.IsNullOrEmpty(HostName) OrElse HostName.Trim = "" Then Return False
            Try
                Dim a As IPAddress = Nothing
                If IPAddress.TryParse(HostName.Trim, a) Then
                    mAddress = a
                Else
                    Dim list As IPAddress() = Dns.GetHostAddresses(HostName.Trim)
                    If list IsNot Nothing AndAlso list.Length > 0 Then mAddress = list(0)
                End If
            Catch ex As Exception
                mAddress = Nothing
            End Try
            Return mAddress IsNot Nothing
        End Function

        ''' <summary>
        ''' Sends one echo: the round trip in milliseconds, or -1 when no reply came (or Open found
        ''' no address).
        ''' </summary>
        Public Function Ping() As Integer
            If mAddress Is Nothing Then Return -1
            Try
                Using p As New System.Net.NetworkInformation.Ping
                    Dim r As PingReply = p.Send(mAddress, If(Timeout > 0, Timeout, 1000))
                    If r IsNot Nothing AndAlso r.Status = IPStatus.Success Then Return CInt(r.RoundtripTime)
                End Using
            Catch ex As Exception
            End Try
            Return -1
        End Function

    End Class

End Namespace
