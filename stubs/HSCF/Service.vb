' Stand-in for the outside TCP RPC service library: the server side (service application, service base
' class, the connected clients as the server sees them).
Option Strict On

Imports System.Diagnostics
Imports System.Net
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Messaging
Imports System.Threading
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp

Namespace HSCF.Communication.ScsServices.Service

    ''' <summary>Marks a service class or interface.</summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Interface)>
    Public NotInheritable Class ScsServiceAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Base of a service object. During a call from a client, CurrentClient is that client. It is a
    ''' MarshalByRefObject, so a service object can also be published by plain .NET Remoting; its lease never ends.
    ''' </summary>
    Public MustInherit Class ScsService
        Inherits MarshalByRefObject

        <ThreadStatic()> Private Shared _current As IScsServiceClient

        ''' <summary>The client whose call this thread is serving, or Nothing outside such a call.</summary>
        Protected ReadOnly Property CurrentClient As IScsServiceClient
            Get
                Return _current
            End Get
        End Property

        Friend Shared Function SetCurrentClient(ByVal client As IScsServiceClient) As IScsServiceClient
            Dim previous As IScsServiceClient = _current
            _current = client
            Return previous
        End Function

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

    End Class

    ''' <summary>A client connected to a service application, as the server sees it.</summary>
    Public Interface IScsServiceClient
        ''' <summary>Raised once, when the client disconnects, is disconnected, or a call to it fails.</summary>
        Event Disconnected As EventHandler
        ReadOnly Property ClientId As Long
        ''' <summary>The client's IP address.</summary>
        ReadOnly Property ipaddress As String
        ''' <summary>A proxy that calls the client object (which must implement T).</summary>
        Function GetClientProxy(Of T As Class)() As T
        Sub Disconnect()
    End Interface

    Public Class ServiceClientEventArgs
        Inherits EventArgs

        Public ReadOnly Property Client As IScsServiceClient

        Public Sub New(ByVal client As IScsServiceClient)
            Me.Client = client
        End Sub
    End Class

    ''' <summary>A TCP server that serves service objects, one per interface, to its clients.</summary>
    Public Interface IScsServiceApplication
        Event ClientConnected As EventHandler(Of ServiceClientEventArgs)
        ''' <summary>Milliseconds without any call or ping from a client before it is dropped (0 = never).</summary>
        Property ConnectionTimeout As Integer
        Sub AddService(Of TServiceInterface As Class, TServiceClass As TServiceInterface)(ByVal service As TServiceClass)
        Sub Start()
        Sub [Stop]()
    End Interface

    Public NotInheritable Class ScsServiceBuilder
        Private Sub New()
        End Sub

        Public Shared Function CreateService(ByVal endPoint As ScsTcpEndPoint) As IScsServiceApplication
            Return New ScsServiceApplication(endPoint)
        End Function
    End Class

    ''' <summary>
    ''' The service application. Start registers a TCP channel on the end point's port (bound to its address when
    ''' one is given) and publishes this object as the host that clients call (Connect, Invoke, Ping, Disconnect).
    ''' </summary>
    Friend NotInheritable Class ScsServiceApplication
        Inherits MarshalByRefObject
        Implements IScsServiceApplication

        Private ReadOnly _endPoint As ScsTcpEndPoint
        Private ReadOnly _services As New Dictionary(Of String, KeyValuePair(Of Type, Object))
        Private ReadOnly _clients As New Dictionary(Of Long, ServiceClient)
        Private _nextId As Long
        Private _channel As TcpChannel
        Private _timer As Timer

        Public Event ClientConnected As EventHandler(Of ServiceClientEventArgs) Implements IScsServiceApplication.ClientConnected
        Public Property ConnectionTimeout As Integer = 120000 Implements IScsServiceApplication.ConnectionTimeout

        Friend Sub New(ByVal endPoint As ScsTcpEndPoint)
            _endPoint = endPoint
        End Sub

        Public Sub AddService(Of TServiceInterface As Class, TServiceClass As TServiceInterface)(ByVal service As TServiceClass) Implements IScsServiceApplication.AddService
            If Not GetType(TServiceInterface).IsInterface Then Throw New ArgumentException(GetType(TServiceInterface).FullName & " is not an interface.")
            If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
            SyncLock _services
                _services(GetType(TServiceInterface).FullName) = New KeyValuePair(Of Type, Object)(GetType(TServiceInterface), service)
            End SyncLock
        End Sub

        Public Sub Start() Implements IScsServiceApplication.Start
            Dim bindTo As IPAddress = Nothing
            If Not String.IsNullOrEmpty(_endPoint.IpAddress) Then bindTo = Wire.ResolveAddress(_endPoint.IpAddress)
            _channel = Wire.OpenChannel("HSCF " & _endPoint.TcpPort, _endPoint.TcpPort, bindTo)
            RemotingServices.Marshal(Me, Wire.HostUri(_endPoint.TcpPort))
            _timer = New Timer(AddressOf DropIdleClients, Nothing, 5000, 5000)
        End Sub

        Public Sub [Stop]() Implements IScsServiceApplication.Stop
            If _timer IsNot Nothing Then _timer.Dispose()
            For Each client As ServiceClient In Snapshot()
                client.Close(True)
            Next
            RemotingServices.Disconnect(Me)
            If _channel IsNot Nothing Then
                _channel.StopListening(Nothing)
                ChannelServices.UnregisterChannel(_channel)
                _channel = Nothing
            End If
        End Sub

        ' ---- called remotely by clients ----

        Public Function Connect(ByVal callbackUrl As String, ByVal address As String, ByRef connectionTimeout As Integer) As Long
            Dim client As ServiceClient
            SyncLock _clients
                _nextId += 1
                client = New ServiceClient(Me, _nextId, address, callbackUrl)
                _clients(client.ClientId) = client
            End SyncLock
            connectionTimeout = Me.ConnectionTimeout
            RaiseEvent ClientConnected(Me, New ServiceClientEventArgs(client))
            Return client.ClientId
        End Function

        Public Function Ping(ByVal clientId As Long) As Boolean
            Dim client As ServiceClient = Find(clientId)
            If client Is Nothing Then Return False
            client.Seen()
            Return True
        End Function

        Public Sub Disconnect(ByVal clientId As Long)
            Dim client As ServiceClient = Find(clientId)
            If client IsNot Nothing Then client.Close(False)
        End Sub

        Public Function Invoke(ByVal clientId As Long, ByVal interfaceName As String, ByVal methodName As String, ByVal paramTypes As String(), ByVal args As Object()) As CallResult
            Dim client As ServiceClient = Find(clientId)
            If client Is Nothing Then Return New CallResult With {.NotConnected = True}
            client.Seen()
            Dim service As KeyValuePair(Of Type, Object)
            Dim method As Reflection.MethodInfo
            Try
                SyncLock _services
                    If Not _services.TryGetValue(interfaceName, service) Then Throw New InvalidOperationException("No service for " & interfaceName & ".")
                End SyncLock
                method = Wire.FindMethod(service.Key, methodName, paramTypes)
            Catch ex As Exception
                Return Wire.Failed(ex)
            End Try
            Dim previous As IScsServiceClient = ScsService.SetCurrentClient(client)
            Try
                Return Wire.Execute(service.Value, method, args)
            Finally
                ScsService.SetCurrentClient(previous)
            End Try
        End Function

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        ' ---- clients ----

        Private Function Find(ByVal clientId As Long) As ServiceClient
            SyncLock _clients
                Dim client As ServiceClient = Nothing
                _clients.TryGetValue(clientId, client)
                Return client
            End SyncLock
        End Function

        Private Function Snapshot() As List(Of ServiceClient)
            SyncLock _clients
                Return New List(Of ServiceClient)(_clients.Values)
            End SyncLock
        End Function

        Friend Sub Remove(ByVal client As ServiceClient)
            SyncLock _clients
                _clients.Remove(client.ClientId)
            End SyncLock
        End Sub

        Private Sub DropIdleClients(ByVal state As Object)
            Dim timeout As Integer = ConnectionTimeout
            If timeout <= 0 Then Return
            For Each client As ServiceClient In Snapshot()
                If client.IdleMilliseconds > timeout Then client.Close(True)
            Next
        End Sub

    End Class

    ''' <summary>A connected client as the server sees it; its calls back go to the client's receiver.</summary>
    Friend NotInheritable Class ServiceClient
        Implements IScsServiceClient

        Private ReadOnly _application As ScsServiceApplication
        Private ReadOnly _id As Long
        Private ReadOnly _address As String
        Private ReadOnly _receiver As CallbackReceiver
        Private Shared ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
        Private _lastSeen As Long = Clock.ElapsedMilliseconds
        Private _closed As Integer

        Public Event Disconnected As EventHandler Implements IScsServiceClient.Disconnected

        Friend Sub New(ByVal application As ScsServiceApplication, ByVal id As Long, ByVal address As String, ByVal callbackUrl As String)
            _application = application
            _id = id
            _address = address
            _receiver = DirectCast(Activator.GetObject(GetType(CallbackReceiver), callbackUrl), CallbackReceiver)
        End Sub

        Public ReadOnly Property ClientId As Long Implements IScsServiceClient.ClientId
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property ipaddress As String Implements IScsServiceClient.ipaddress
            Get
                Return _address
            End Get
        End Property

        Public Function GetClientProxy(Of T As Class)() As T Implements IScsServiceClient.GetClientProxy
            Return DirectCast(New InterfaceProxy(GetType(T), Function(m) CallClient(GetType(T), m)).GetTransparentProxy(), T)
        End Function

        Private Function CallClient(ByVal iface As Type, ByVal message As IMethodCallMessage) As CallResult
            If _closed <> 0 Then Throw New RemotingException("The client is disconnected.")
            Try
                Return _receiver.Invoke(iface.FullName, message.MethodName, Wire.ParamTypes(message.MethodBase), message.Args)
            Catch ex As Exception When Wire.IsConnectionFailure(ex)
                Close(False)
                Throw
            End Try
        End Function

        Public Sub Disconnect() Implements IScsServiceClient.Disconnect
            Close(True)
        End Sub

        Friend Sub Seen()
            Interlocked.Exchange(_lastSeen, Clock.ElapsedMilliseconds)
        End Sub

        Friend ReadOnly Property IdleMilliseconds As Long
            Get
                Return Clock.ElapsedMilliseconds - Interlocked.Read(_lastSeen)
            End Get
        End Property

        ''' <summary>Forgets the client, tells it (when asked, without waiting) and raises Disconnected, once.</summary>
        Friend Sub Close(ByVal tellClient As Boolean)
            If Interlocked.Exchange(_closed, 1) <> 0 Then Return
            _application.Remove(Me)
            If tellClient Then
                ThreadPool.QueueUserWorkItem(Sub(state)
                                                 Try
                                                     _receiver.Close()
                                                 Catch
                                                 End Try
                                             End Sub)
            End If
            RaiseEvent Disconnected(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
