' Stand-in for the outside remoting channel library: helpers for servers and clients of gtcp:// channels.
Option Strict On

Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Serialization.Formatters
Imports Belikov.GenuineChannels.GenuineTcp
Imports Belikov.GenuineChannels.TransportContext

Namespace Belikov.GenuineChannels

    Public NotInheritable Class GenuineUtility
        Private Sub New()
        End Sub

        ''' <summary>The binary formatter sinks, with the full type filter (object references may be passed).</summary>
        Public Shared Function GetDefaultServerSinkChain() As BinaryServerFormatterSinkProvider
            Return New BinaryServerFormatterSinkProvider With {.TypeFilterLevel = TypeFilterLevel.Full}
        End Function

        ''' <summary>
        ''' During a call that came over a gtcp:// channel: the caller's channel URI (gtcp://address:port), under
        ''' which the objects that the caller published can be reached. Nothing outside such a call.
        ''' </summary>
        Public Shared Function FetchCurrentRemoteUri() As String
            Return GenuineTcpChannel.CurrentCallerUri
        End Function

        ''' <summary>
        ''' The channel URI (gtcp://host:port) of the host behind a proxy, and the transport context of the
        ''' registered gtcp:// channel that knows that host (or of the first such channel).
        ''' </summary>
        Public Shared Sub FetchChannelUriFromMbr(ByVal mbr As MarshalByRefObject, ByRef channelUri As String, ByRef transportContext As ITransportContext)
            channelUri = Nothing
            transportContext = Nothing
            Dim url As String = RemotingServices.GetObjectUri(mbr)
            If url Is Nothing OrElse Not url.StartsWith("gtcp://", StringComparison.OrdinalIgnoreCase) Then Return
            Dim slash As Integer = url.IndexOf("/"c, "gtcp://".Length)
            channelUri = If(slash < 0, url, url.Substring(0, slash))
            For Each channel As GenuineTcpChannel In ChannelServices.RegisteredChannels.OfType(Of GenuineTcpChannel)()
                If transportContext Is Nothing OrElse channel.Context.KnownHosts.Get(channelUri) IsNot Nothing Then transportContext = channel.Context
            Next
        End Sub

    End Class

    Public NotInheritable Class GenuineExceptions
        Private Sub New()
        End Sub

        ''' <summary>The reason given when a connection is closed.</summary>
        Public Shared Function Get_Receive_ConnectionClosed() As Exception
            Return New RemotingException("The connection is closed.")
        End Function

    End Class

End Namespace
