' Stand-in for the outside TCP RPC service library: the client side (a connection to a service application
' with a proxy for its service interface and, optionally, a client object that the server can call back).
Option Strict On

Imports System.Net
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Threading
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service

Namespace HSCF.Communication.ScsServices.Client

    ''' <summary>A client of a service application for the service interface T.</summary>
    Public Interface IScsServiceClient(Of T As Class)
        Inherits IDisposable
        ''' <summary>Raised once per connection, when it ends: by Disconnect, by the server, or when a call fails.</summary>
        Event Disconnected As EventHandler
        ReadOnly Property CommunicationState As CommunicationStates
        ''' <summary>Calls the service; every call throws while the client is not connected.</summary>
        ReadOnly Property ServiceProxy As T
        Sub Connect()
        Sub Disconnect()
    End Interface

    Public NotInheritable Class ScsServiceClientBuilder
        Private Sub New()
        End Sub

        ''' <summary>A client for the server at endPoint; clientObject (or Nothing) is what the server may call back.</summary>
        Public Shared Function CreateClient(Of T As Class)(ByVal endPoint As ScsTcpEndPoint, ByVal clientObject As Object) As IScsServiceClient(Of T)
            Return New ScsServiceClient(Of T)(endPoint, clientObject)
        End Function
    End Class

    Friend NotInheritable Class ScsServiceClient(Of T As Class)
        Implements IScsServiceClient(Of T)

        Private ReadOnly _endPoint As ScsTcpEndPoint
        Private ReadOnly _clientObject As Object
        Private ReadOnly _proxy As T
        Private ReadOnly _lock As New Object
        Private _host As ScsServiceApplication
        Private _receiver As CallbackReceiver
        Private _id As Long
        Private _state As CommunicationStates = CommunicationStates.Disconnected
        Private _pinger As Timer

        Public Event Disconnected As EventHandler Implements IScsServiceClient(Of T).Disconnected

        Friend Sub New(ByVal endPoint As ScsTcpEndPoint, ByVal clientObject As Object)
            _endPoint = endPoint
            _clientObject = clientObject
            _proxy = DirectCast(New InterfaceProxy(GetType(T), AddressOf CallServer).GetTransparentProxy(), T)
        End Sub

        Public ReadOnly Property CommunicationState As CommunicationStates Implements IScsServiceClient(Of T).CommunicationState
            Get
                Return _state
            End Get
        End Property

        Public ReadOnly Property ServiceProxy As T Implements IScsServiceClient(Of T).ServiceProxy
            Get
                Return _proxy
            End Get
        End Property

        ''' <summary>
        ''' Publishes a receiver for this connection on the callback channel of the local address that reaches the
        ''' server, and tells the server its URL. Does nothing when already connected.
        ''' </summary>
        Public Sub Connect() Implements IScsServiceClient(Of T).Connect
            SyncLock _lock
                If _state = CommunicationStates.Connected Then Return
                Dim server As IPAddress = Wire.ResolveAddress(_endPoint.IpAddress)
                Dim local As IPAddress = Wire.LocalAddressTo(server)
                Dim port As Integer = Wire.CallbackPort(local)
                Dim receiver As New CallbackReceiver(_clientObject, AddressOf ServerClosed)
                Dim receiverUri As String = "hscf-" & Guid.NewGuid().ToString("N") & ".rem"
                RemotingServices.Marshal(receiver, receiverUri)
                Try
                    Dim host As ScsServiceApplication = DirectCast(Activator.GetObject(GetType(ScsServiceApplication),
                        Wire.TcpUrl(server, _endPoint.TcpPort, Wire.HostUri(_endPoint.TcpPort))), ScsServiceApplication)
                    Dim timeout As Integer
                    _id = host.Connect(Wire.TcpUrl(local, port, receiverUri), local.ToString(), timeout)
                    _host = host
                    _receiver = receiver
                    _state = CommunicationStates.Connected
                    ' Ping often enough that the server never finds the connection idle.
                    Dim interval As Integer = If(timeout > 0, Math.Max(1000, Math.Min(30000, timeout \ 3)), 30000)
                    _pinger = New Timer(AddressOf PingServer, Nothing, interval, interval)
                Catch
                    RemotingServices.Disconnect(receiver)
                    Throw
                End Try
            End SyncLock
        End Sub

        Public Sub Disconnect() Implements IScsServiceClient(Of T).Disconnect
            Close(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close(True)
        End Sub

        Private Sub ServerClosed()
            Close(False)
        End Sub

        Private Function CallServer(ByVal message As IMethodCallMessage) As CallResult
            Dim host As ScsServiceApplication = _host
            If _state <> CommunicationStates.Connected OrElse host Is Nothing Then Throw New RemotingException("The client is not connected to the server.")
            Dim result As CallResult
            Try
                result = host.Invoke(_id, GetType(T).FullName, message.MethodName, Wire.ParamTypes(message.MethodBase), message.Args)
            Catch ex As Exception When Wire.IsConnectionFailure(ex)
                Close(False)
                Throw
            End Try
            If result.NotConnected Then
                Close(False)
                Throw New RemotingException("The server has dropped the connection.")
            End If
            Return result
        End Function

        Private Sub PingServer(ByVal state As Object)
            Dim host As ScsServiceApplication = _host
            If host Is Nothing Then Return
            Try
                If Not host.Ping(_id) Then Close(False)
            Catch ex As Exception
                Close(False)
            End Try
        End Sub

        ''' <summary>Ends the connection (telling the server when asked) and raises Disconnected, once.</summary>
        Private Sub Close(ByVal tellServer As Boolean)
            Dim host As ScsServiceApplication
            Dim receiver As CallbackReceiver
            SyncLock _lock
                If _state <> CommunicationStates.Connected Then Return
                _state = CommunicationStates.Disconnected
                _pinger.Dispose()
                host = _host
                receiver = _receiver
                _host = Nothing
                _receiver = Nothing
            End SyncLock
            If tellServer Then
                Try
                    host.Disconnect(_id)
                Catch
                End Try
            End If
            RemotingServices.Disconnect(receiver)
            RaiseEvent Disconnected(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
