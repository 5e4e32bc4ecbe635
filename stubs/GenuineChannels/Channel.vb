' Stand-in for the outside remoting channel library: the gtcp:// channel, handed on to .NET Remoting's TCP
' channel. gtcp://host:port/uri is sent as tcp://host:port/uri. Every channel listens (on its "port", or on a
' free one), so that a server can call back the objects its clients publish; each outgoing call carries the
' caller's own gtcp:// URI in its call context (key "gtcp.CallerUri"), which the receiving channel takes out and
' keeps for the serving thread: GenuineUtility.FetchCurrentRemoteUri.
Option Strict On

Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Messaging
Imports System.Threading
Imports Belikov.GenuineChannels.DotNetRemotingLayer
Imports Belikov.GenuineChannels.Parameters
Imports Belikov.GenuineChannels.TransportContext

Namespace Belikov.GenuineChannels.GenuineTcp

    ''' <summary>
    ''' Unlike the library's channel, which keeps one persistent connection per host and carries
    ''' calls both ways over it, this stub sends calls in each direction through .NET Remoting's TCP
    ''' channel to the other side's listener. A server can therefore call a client back only when
    ''' the client's own listener is reachable at the address in its caller URI.
    ''' </summary>
    Public Class GenuineTcpChannel
        Implements IChannelSender, IChannelReceiver

        ''' <summary>The call context key under which a call carries the caller's gtcp:// URI.</summary>
        Friend Const CallerUriKey As String = "gtcp.CallerUri"
        Private Const Scheme As String = "gtcp://"

        ''' <summary>The URI of the host whose call this thread is serving.</summary>
        <ThreadStatic()> Friend Shared CurrentCallerUri As String

        Private ReadOnly _name As String
        Private ReadOnly _priority As Integer
        Private ReadOnly _bindTo As IPAddress
        Private ReadOnly _port As Integer
        Private ReadOnly _server As TcpServerChannel
        Private ReadOnly _client As TcpClientChannel
        Private ReadOnly _context As DefaultTransportContext
        Private ReadOnly _callerUris As New Dictionary(Of String, String)
        Private ReadOnly _checkTimer As Timer
        Private ReadOnly _checkInterval As TimeSpan

        ''' <summary>
        ''' Properties used: "name" (default "gtcp"), "priority", "port" (default 0: a free port), "bindTo" (default:
        ''' every address), and PersistentConnectionSendPingAfterInactivity (milliseconds between host checks).
        ''' </summary>
        Public Sub New(ByVal properties As IDictionary, ByVal clientSinkProvider As IClientChannelSinkProvider, ByVal serverSinkProvider As IServerChannelSinkProvider)
            If properties Is Nothing Then properties = New Hashtable
            _name = If(properties("name") Is Nothing, "gtcp", Convert.ToString(properties("name")))
            _priority = If(properties("priority") Is Nothing, 1, Convert.ToInt32(properties("priority")))
            If properties("bindTo") IsNot Nothing Then _bindTo = IPAddress.Parse(Convert.ToString(properties("bindTo")))
            _context = New DefaultTransportContext(properties, Me)

            ' Server sinks: the formatter (full type filter), then the sink that notes the calling hosts.
            If serverSinkProvider Is Nothing Then serverSinkProvider = GenuineUtility.GetDefaultServerSinkChain()
            Dim tail As IServerChannelSinkProvider = serverSinkProvider
            Do
                If TypeOf tail Is BinaryServerFormatterSinkProvider Then DirectCast(tail, BinaryServerFormatterSinkProvider).TypeFilterLevel = Runtime.Serialization.Formatters.TypeFilterLevel.Full
                If tail.Next Is Nothing Then Exit Do
                tail = tail.Next
            Loop
            tail.Next = New CallerSinkProvider(Me)

            Dim serverProps As New Hashtable
            serverProps("name") = _name
            serverProps("port") = If(properties("port") Is Nothing, 0, Convert.ToInt32(properties("port")))
            If _bindTo IsNot Nothing Then serverProps("bindTo") = _bindTo.ToString()
            _server = New TcpServerChannel(serverProps, serverSinkProvider)
            _port = New Uri(_server.GetChannelUri()).Port

            Dim clientProps As New Hashtable
            clientProps("name") = _name
            _client = New TcpClientChannel(clientProps, If(clientSinkProvider, New BinaryClientFormatterSinkProvider))

            ' The library treats this parameter as the idle time after which a ping goes over an
            ' open connection. In this stub it only sets how often the timer probes calling hosts
            ' with a fresh TCP connect, with 20 seconds when unset and never less than one second.
            _checkInterval = _context.Parameters.GetTimeSpan(GenuineParameter.PersistentConnectionSendPingAfterInactivity, TimeSpan.FromSeconds(20))
            If _checkInterval < TimeSpan.FromSeconds(1) Then _checkInterval = TimeSpan.FromSeconds(1)
            _checkTimer = New Timer(AddressOf CheckHosts, Nothing, _checkInterval, _checkInterval)
        End Sub

        Public ReadOnly Property ChannelName As String Implements IChannel.ChannelName
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property ChannelPriority As Integer Implements IChannel.ChannelPriority
            Get
                Return _priority
            End Get
        End Property

        Public ReadOnly Property ChannelData As Object Implements IChannelReceiver.ChannelData
            Get
                Return New ChannelDataStore(DirectCast(_server.ChannelData, ChannelDataStore).ChannelUris.Select(AddressOf ToGtcp).ToArray())
            End Get
        End Property

        Public Function Parse(ByVal url As String, ByRef objectURI As String) As String Implements IChannel.Parse
            If Not IsGtcp(url) Then
                objectURI = Nothing
                Return Nothing
            End If
            Dim channelUrl As String = _client.Parse(ToTcp(url), objectURI)
            Return If(channelUrl Is Nothing, Nothing, ToGtcp(channelUrl))
        End Function

        Public Function GetUrlsForUri(ByVal objectURI As String) As String() Implements IChannelReceiver.GetUrlsForUri
            Return _server.GetUrlsForUri(objectURI).Select(AddressOf ToGtcp).ToArray()
        End Function

        Public Sub StartListening(ByVal data As Object) Implements IChannelReceiver.StartListening
            _server.StartListening(data)
            _checkTimer.Change(_checkInterval, _checkInterval)
        End Sub

        Public Sub StopListening(ByVal data As Object) Implements IChannelReceiver.StopListening
            _server.StopListening(data)
            _checkTimer.Change(Timeout.Infinite, Timeout.Infinite)
        End Sub

        ''' <summary>A sink for a gtcp:// URL (or for channel data that holds one), sending over TCP.</summary>
        Public Function CreateMessageSink(ByVal url As String, ByVal remoteChannelData As Object, ByRef objectURI As String) As IMessageSink Implements IChannelSender.CreateMessageSink
            objectURI = Nothing
            If url Is Nothing AndAlso TypeOf remoteChannelData Is IChannelDataStore Then
                url = DirectCast(remoteChannelData, IChannelDataStore).ChannelUris.FirstOrDefault(AddressOf IsGtcp)
            End If
            If Not IsGtcp(url) Then Return Nothing
            Dim sink As IMessageSink = _client.CreateMessageSink(ToTcp(url), Nothing, objectURI)
            If sink Is Nothing Then Return Nothing
            Dim target As New Uri(ToTcp(url))
            Dim address As IPAddress = ResolveAddress(target.Host)
            Dim added As Boolean
            _context.KnownHosts.GetOrAdd(Scheme & target.Authority, New IPEndPoint(address, target.Port), False, added)
            Return New CallerUriSink(sink, CallerUriFor(address))
        End Function

        ''' <summary>This channel's own URI as the host at that address sees it: gtcp://local-address:port.</summary>
        Private Function CallerUriFor(ByVal remote As IPAddress) As String
            SyncLock _callerUris
                Dim uri As String = Nothing
                If Not _callerUris.TryGetValue(remote.ToString(), uri) Then
                    Dim local As IPAddress = _bindTo
                    If local Is Nothing OrElse local.Equals(IPAddress.Any) Then
                        If IPAddress.IsLoopback(remote) Then
                            local = remote
                        Else
                            Using s As New Socket(remote.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
                                s.Connect(remote, 9) ' picks the route; sends nothing
                                local = DirectCast(s.LocalEndPoint, IPEndPoint).Address
                            End Using
                            ' A host on this machine sees this process under the loopback address, whichever address it was reached by.
                            If local.Equals(remote) Then local = If(remote.AddressFamily = AddressFamily.InterNetworkV6, IPAddress.IPv6Loopback, IPAddress.Loopback)
                        End If
                    End If
                    uri = Scheme & If(local.AddressFamily = AddressFamily.InterNetworkV6, "[" & local.ToString() & "]", local.ToString()) & ":" & _port
                    _callerUris(remote.ToString()) = uri
                End If
                Return uri
            End SyncLock
        End Function

        ''' <summary>Notes a calling host; the first call from a host raises HostConnected.</summary>
        Friend Sub NoteCaller(ByVal callerUri As String)
            Dim added As Boolean
            Dim target As New Uri(ToTcp(callerUri))
            Dim host As HostInformation = _context.KnownHosts.GetOrAdd(callerUri, New IPEndPoint(ResolveAddress(target.Host), target.Port), True, added)
            If added Then GenuineGlobalEventProvider.Fire(Me, New GenuineEventArgs(GenuineEventType.HostConnected, host, Nothing))
        End Sub

        ''' <summary>Releases each calling host whose listener no longer takes a connection (HostDisconnected).</summary>
        Private Sub CheckHosts(ByVal state As Object)
            For Each host As HostInformation In _context.KnownHosts.IncomingHosts()
                Dim address As IPEndPoint = DirectCast(host.PhysicalAddress, IPEndPoint)
                Try
                    Using probe As New TcpClient(address.AddressFamily)
                        ' The library judges a host lost when its own connection fails. Here a
                        ' host counts as gone when a new connection to its listener fails or does
                        ' not complete within 5 seconds. GetBaseException then unwraps the
                        ' AggregateException that a failed Wait throws.
                        If Not probe.ConnectAsync(address.Address, address.Port).Wait(5000) Then Throw New SocketException(SocketError.TimedOut)
                    End Using
                Catch ex As Exception
                    _context.KnownHosts.ReleaseHostResources(host, ex.GetBaseException())
                End Try
            Next
        End Sub

        Friend ReadOnly Property Context As ITransportContext
            Get
                Return _context
            End Get
        End Property

        Friend Shared Function IsGtcp(ByVal url As String) As Boolean
            Return url IsNot Nothing AndAlso url.StartsWith(Scheme, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Shared Function ToTcp(ByVal url As String) As String
            Return "tcp://" & url.Substring(Scheme.Length)
        End Function

        Private Shared Function ToGtcp(ByVal url As String) As String
            Return If(url.StartsWith("tcp://", StringComparison.OrdinalIgnoreCase), Scheme & url.Substring(6), url)
        End Function

        Private Shared Function ResolveAddress(ByVal host As String) As IPAddress
            Dim ip As IPAddress = Nothing
            If IPAddress.TryParse(host.Trim("["c, "]"c), ip) Then Return ip
            Dim all As IPAddress() = Dns.GetHostAddresses(host)
            Return If(all.FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork), all(0))
        End Function

    End Class

    ''' <summary>First sink of an outgoing call: puts the caller's URI into the call's context.</summary>
    Friend NotInheritable Class CallerUriSink
        Implements IMessageSink

        Private ReadOnly _next As IMessageSink
        Private ReadOnly _callerUri As String

        Friend Sub New(ByVal nextSink As IMessageSink, ByVal callerUri As String)
            _next = nextSink
            _callerUri = callerUri
        End Sub

        Public ReadOnly Property NextSink As IMessageSink Implements IMessageSink.NextSink
            Get
                Return _next
            End Get
        End Property

        Public Function SyncProcessMessage(ByVal msg As IMessage) As IMessage Implements IMessageSink.SyncProcessMessage
            Dim context As LogicalCallContext = Nothing
            Dim previous As Object = Mark(msg, context)
            Try
                Return _next.SyncProcessMessage(msg)
            Finally
                Restore(context, previous)
            End Try
        End Function

        Public Function AsyncProcessMessage(ByVal msg As IMessage, ByVal replySink As IMessageSink) As IMessageCtrl Implements IMessageSink.AsyncProcessMessage
            Dim context As LogicalCallContext = Nothing
            Dim previous As Object = Mark(msg, context)
            Try
                Return _next.AsyncProcessMessage(msg, replySink)
            Finally
                Restore(context, previous)
            End Try
        End Function

        ''' <summary>
        ''' Sends the call to the object's tcp:// URL, with the caller's URI in its call context. That context is the
        ''' calling thread's own, so the value it held before is given back for Restore.
        ''' </summary>
        Private Function Mark(ByVal msg As IMessage, ByRef context As LogicalCallContext) As Object
            Dim url As String = TryCast(msg.Properties("__Uri"), String)
            If GenuineTcpChannel.IsGtcp(url) Then msg.Properties("__Uri") = GenuineTcpChannel.ToTcp(url)
            context = TryCast(msg.Properties("__CallContext"), LogicalCallContext)
            If context Is Nothing Then Return Nothing
            Dim previous As Object = context.GetData(GenuineTcpChannel.CallerUriKey)
            context.SetData(GenuineTcpChannel.CallerUriKey, _callerUri)
            Return previous
        End Function

        Private Shared Sub Restore(ByVal context As LogicalCallContext, ByVal previous As Object)
            If context Is Nothing Then Return
            If previous Is Nothing Then
                context.FreeNamedDataSlot(GenuineTcpChannel.CallerUriKey)
            Else
                context.SetData(GenuineTcpChannel.CallerUriKey, previous)
            End If
        End Sub

    End Class

    ''' <summary>Server sink after the formatter: notes the host that makes each call.</summary>
    Friend NotInheritable Class CallerSinkProvider
        Implements IServerChannelSinkProvider

        Private ReadOnly _channel As GenuineTcpChannel

        Friend Sub New(ByVal channel As GenuineTcpChannel)
            _channel = channel
        End Sub

        Public Property [Next] As IServerChannelSinkProvider Implements IServerChannelSinkProvider.Next

        Public Function CreateSink(ByVal channel As IChannelReceiver) As IServerChannelSink Implements IServerChannelSinkProvider.CreateSink
            Return New CallerSink(_channel, [Next].CreateSink(channel))
        End Function

        Public Sub GetChannelData(ByVal channelData As IChannelDataStore) Implements IServerChannelSinkProvider.GetChannelData
        End Sub

    End Class

    Friend NotInheritable Class CallerSink
        Implements IServerChannelSink

        Private ReadOnly _channel As GenuineTcpChannel
        Private ReadOnly _next As IServerChannelSink

        Friend Sub New(ByVal channel As GenuineTcpChannel, ByVal nextSink As IServerChannelSink)
            _channel = channel
            _next = nextSink
        End Sub

        Public ReadOnly Property NextChannelSink As IServerChannelSink Implements IServerChannelSink.NextChannelSink
            Get
                Return _next
            End Get
        End Property

        Public ReadOnly Property Properties As IDictionary Implements IChannelSinkBase.Properties
            Get
                Return Nothing
            End Get
        End Property

        Public Function ProcessMessage(ByVal sinkStack As IServerChannelSinkStack, ByVal requestMsg As IMessage, ByVal requestHeaders As ITransportHeaders, ByVal requestStream As IO.Stream,
                                       ByRef responseMsg As IMessage, ByRef responseHeaders As ITransportHeaders, ByRef responseStream As IO.Stream) As ServerProcessing Implements IServerChannelSink.ProcessMessage
            ' The caller's URI is taken out of the call's context (so that it does not travel on with this thread's
            ' later calls or back with the reply) and kept for this thread while the call runs.
            Dim context As LogicalCallContext = If(requestMsg Is Nothing, Nothing, TryCast(requestMsg.Properties("__CallContext"), LogicalCallContext))
            Dim callerUri As String = If(context Is Nothing, Nothing, TryCast(context.GetData(GenuineTcpChannel.CallerUriKey), String))
            If callerUri IsNot Nothing Then
                context.FreeNamedDataSlot(GenuineTcpChannel.CallerUriKey)
                Try
                    _channel.NoteCaller(callerUri)
                Catch
                End Try
            End If
            Dim previous As String = GenuineTcpChannel.CurrentCallerUri
            GenuineTcpChannel.CurrentCallerUri = callerUri
            Try
                Return _next.ProcessMessage(sinkStack, requestMsg, requestHeaders, requestStream, responseMsg, responseHeaders, responseStream)
            Finally
                GenuineTcpChannel.CurrentCallerUri = previous
            End Try
        End Function

        Public Sub AsyncProcessResponse(ByVal sinkStack As IServerResponseChannelSinkStack, ByVal state As Object, ByVal msg As IMessage, ByVal headers As ITransportHeaders, ByVal stream As IO.Stream) Implements IServerChannelSink.AsyncProcessResponse
            Throw New NotSupportedException()
        End Sub

        Public Function GetResponseStream(ByVal sinkStack As IServerResponseChannelSinkStack, ByVal state As Object, ByVal msg As IMessage, ByVal headers As ITransportHeaders) As IO.Stream Implements IServerChannelSink.GetResponseStream
            Return Nothing
        End Function

    End Class

End Namespace
