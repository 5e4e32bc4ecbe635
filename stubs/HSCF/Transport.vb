' Stand-in for the outside TCP RPC service library: the wire, handed on to .NET Remoting (TcpChannel, binary
' formatter, full type filter). A server publishes one host object per port; a client publishes one receiver
' object per connection, so that the server can call back the client object.
Option Strict On

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary

Namespace HSCF.Communication.ScsServices

    ''' <summary>
    ''' The outcome of one remote call: the return value (and the arguments when the method has ByRef
    ''' parameters), or the exception that the called object threw.
    ''' </summary>
    <Serializable()> Friend NotInheritable Class CallResult
        Public ReturnValue As Object
        Public Args As Object()
        Public [Error] As Exception
        ''' <summary>The server no longer knows the calling client.</summary>
        Public NotConnected As Boolean
    End Class

    ''' <summary>
    ''' Published by a client for one connection: the server calls the client object through it, and tells
    ''' the client through it that the server dropped the connection.
    ''' </summary>
    Friend NotInheritable Class CallbackReceiver
        Inherits MarshalByRefObject

        Private ReadOnly _target As Object
        Private ReadOnly _closed As Action

        Friend Sub New(ByVal target As Object, ByVal closed As Action)
            _target = target
            _closed = closed
        End Sub

        Public Function Invoke(ByVal interfaceName As String, ByVal methodName As String, ByVal paramTypes As String(), ByVal args As Object()) As CallResult
            Try
                If _target Is Nothing Then Throw New InvalidOperationException("The client has no client object.")
                Dim iface As Type = Nothing
                For Each t As Type In _target.GetType().GetInterfaces()
                    If t.FullName = interfaceName Then iface = t : Exit For
                Next
                If iface Is Nothing Then Throw New InvalidCastException("The client object does not implement " & interfaceName & ".")
                Return Wire.Execute(_target, Wire.FindMethod(iface, methodName, paramTypes), args)
            Catch ex As Exception
                Return Wire.Failed(ex)
            End Try
        End Function

        Public Sub Close()
            _closed()
        End Sub

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' A transparent proxy for an interface: each interface call goes to the handler, which makes the remote call.
    ''' </summary>
    Friend NotInheritable Class InterfaceProxy
        Inherits RealProxy

        Private ReadOnly _handler As Func(Of IMethodCallMessage, CallResult)

        Friend Sub New(ByVal iface As Type, ByVal handler As Func(Of IMethodCallMessage, CallResult))
            MyBase.New(iface)
            _handler = handler
        End Sub

        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            Dim call1 As IMethodCallMessage = DirectCast(msg, IMethodCallMessage)
            Dim result As CallResult
            Try
                If call1.MethodBase.DeclaringType Is GetType(Object) Then
                    ' ToString, Equals, GetHashCode of the proxy itself.
                    Return New ReturnMessage(call1.MethodBase.Invoke(Me, call1.Args), Nothing, 0, call1.LogicalCallContext, call1)
                End If
                result = _handler(call1)
            Catch ex As Exception
                Return New ReturnMessage(ex, call1)
            End Try
            If result.Error IsNot Nothing Then Return New ReturnMessage(result.Error, call1)
            Dim args As Object() = If(result.Args, call1.Args)
            Return New ReturnMessage(result.ReturnValue, args, args.Length, call1.LogicalCallContext, call1)
        End Function

    End Class

    ''' <summary>Channels, addresses and method dispatch shared by both sides.</summary>
    Friend Module Wire

        Private ReadOnly CallbackPorts As New Dictionary(Of String, Integer)

        ''' <summary>The object URI of the host that a server publishes for its port.</summary>
        Friend Function HostUri(ByVal port As Integer) As String
            Return "hscf-" & port & ".rem"
        End Function

        Friend Function TcpUrl(ByVal address As IPAddress, ByVal port As Integer, ByVal objectUri As String) As String
            Dim host As String = address.ToString()
            If address.AddressFamily = AddressFamily.InterNetworkV6 Then host = "[" & host & "]"
            Return "tcp://" & host & ":" & port & "/" & objectUri
        End Function

        ''' <summary>An IP address as given, or the first address of a host name (IPv4 first).</summary>
        Friend Function ResolveAddress(ByVal host As String) As IPAddress
            Dim ip As IPAddress = Nothing
            If IPAddress.TryParse(host, ip) Then Return ip
            Dim all As IPAddress() = Dns.GetHostAddresses(host)
            For Each a As IPAddress In all
                If a.AddressFamily = AddressFamily.InterNetwork Then Return a
            Next
            Return all(0)
        End Function

        ''' <summary>The local address that this machine uses to reach the given one (no packet is sent).</summary>
        Friend Function LocalAddressTo(ByVal remote As IPAddress) As IPAddress
            If IPAddress.IsLoopback(remote) Then Return remote
            Using s As New Socket(remote.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
                s.Connect(remote, 9)
                Return DirectCast(s.LocalEndPoint, IPEndPoint).Address
            End Using
        End Function

        ''' <summary>Registers a TCP channel (listening on the port, 0 = any free one) that also sends.</summary>
        Friend Function OpenChannel(ByVal name As String, ByVal port As Integer, ByVal bindTo As IPAddress) As TcpChannel
            Dim props As New Hashtable
            props("name") = name
            props("port") = port
            If bindTo IsNot Nothing Then props("bindTo") = bindTo.ToString()
            Dim serverSinks As New BinaryServerFormatterSinkProvider With {.TypeFilterLevel = TypeFilterLevel.Full}
            Dim channel As New TcpChannel(props, New BinaryClientFormatterSinkProvider, serverSinks)
            ChannelServices.RegisterChannel(channel, False)
            Return channel
        End Function

        ''' <summary>
        ''' The port on which this process receives callbacks on the given local address; the channel is opened
        ''' once per address and kept for the life of the process.
        ''' </summary>
        Friend Function CallbackPort(ByVal local As IPAddress) As Integer
            SyncLock CallbackPorts
                Dim port As Integer
                If Not CallbackPorts.TryGetValue(local.ToString(), port) Then
                    Dim channel As TcpChannel = OpenChannel("HSCF client " & local.ToString(), 0, local)
                    Dim url As String = DirectCast(channel.ChannelData, ChannelDataStore).ChannelUris(0)
                    port = New Uri(url).Port
                    CallbackPorts(local.ToString()) = port
                End If
                Return port
            End SyncLock
        End Function

        Friend Function ParamTypes(ByVal method As MethodBase) As String()
            Dim ps As ParameterInfo() = method.GetParameters()
            Dim names(ps.Length - 1) As String
            For i As Integer = 0 To ps.Length - 1
                names(i) = ps(i).ParameterType.ToString()
            Next
            Return names
        End Function

        ''' <summary>The method of the interface (or of an interface it inherits) with this name and these parameter types.</summary>
        Friend Function FindMethod(ByVal iface As Type, ByVal name As String, ByVal paramTypes As String()) As MethodInfo
            Dim candidates As New List(Of Type) From {iface}
            candidates.AddRange(iface.GetInterfaces())
            For Each t As Type In candidates
                For Each m As MethodInfo In t.GetMethods()
                    If m.Name = name AndAlso Enumerable.SequenceEqual(Wire.ParamTypes(m), paramTypes) Then Return m
                Next
            Next
            Throw New MissingMethodException(iface.FullName, name)
        End Function

        Friend Function Execute(ByVal target As Object, ByVal method As MethodInfo, ByVal args As Object()) As CallResult
            Dim result As New CallResult
            Try
                result.ReturnValue = method.Invoke(target, args)
                For Each p As ParameterInfo In method.GetParameters()
                    If p.ParameterType.IsByRef Then result.Args = args : Exit For
                Next
            Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                Return Failed(ex.InnerException)
            Catch ex As Exception
                Return Failed(ex)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' A result carrying the exception; one that cannot be serialized goes as an Exception with its message.
        ''' </summary>
        Friend Function Failed(ByVal ex As Exception) As CallResult
            Try
                Using ms As New MemoryStream
                    Dim formatter As New BinaryFormatter
                    formatter.Serialize(ms, ex)
                End Using
            Catch
                ex = New Exception(ex.Message)
            End Try
            Return New CallResult With {.Error = ex}
        End Function

        ''' <summary>True when a remote call failed on the way (the other side is gone), not in the called object.</summary>
        Friend Function IsConnectionFailure(ByVal ex As Exception) As Boolean
            Do While ex IsNot Nothing
                If TypeOf ex Is SocketException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is RemotingException Then Return True
                ex = ex.InnerException
            Loop
            Return False
        End Function

    End Module

End Namespace
