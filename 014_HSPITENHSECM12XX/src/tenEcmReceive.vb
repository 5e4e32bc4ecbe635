Public Class tenEcmReceive
    Dim t As Threading.Thread

    ' Declare an AsyncOperation object used to raise the events
    ' on the thread that created this class instance.
    Dim AsynOp As System.ComponentModel.AsyncOperation


    Private _UdpPort As Integer
    Private _ShuttingDown As Boolean
    Private _LocalIP As Net.IPAddress
    Private _TimeOutSeconds


    ' Declare events used for announcing the packet being asynchronously handled
    ' and an error message, if any, to the client.

    Public Event PacketReceived(ByVal Packet As String)
    Public Event ReceiveError(ByVal packet As String)

    Sub New(ByVal LocalIpAddress As Net.IPAddress, ByVal UdpPort As Integer, ByVal PacketQueue As Queue)
        ' Create an AsyncOperation object for this class instance.
        t = New Threading.Thread(AddressOf Listener)
        _UdpPort = UdpPort
        _LocalIP = LocalIpAddress
        ' CreateOperation captures the SynchronizationContext of the creating thread. Every Post
        ' below therefore runs ErrorCallback on that thread, not on the listener thread. Create
        ' this instance on the thread that should receive the events.
        Me.AsynOp = System.ComponentModel.AsyncOperationManager.CreateOperation(Nothing)
        'make this small since I plan on tearing down the conncection when no packets are received
        _TimeOutSeconds = 15

        _Q = PacketQueue
        ' The thread starts last so that _UdpPort, _LocalIP, the timeout and _Q are all set before
        ' Listener reads them.
        t.Start()
    End Sub

    Property TimeOutSeconds() As Integer
        Get
            Return _TimeOutSeconds
        End Get
        Set(ByVal Value As Integer)
            _TimeOutSeconds = Value
        End Set
    End Property


    Property LocalIP() As Net.IPAddress
        Get
            Return _LocalIP
        End Get
        Set(ByVal Value As Net.IPAddress)
            _LocalIP = Value
        End Set
    End Property
    Public Sub ShutDown()
        _ShuttingDown = True
        ' Closing the client after the wait also makes a Receive that is still blocked throw. The
        ' shutdown flag then makes Listener return.
        t.Join(20000)       'wait for 20 seconds for the thread to die on it's own
        aUdpClient.Close()
        aUdpClient = Nothing
        RemoteEP = Nothing
    End Sub
    Private aUdpClient As Net.Sockets.UdpClient

    Private _Q As Queue
    Private RemoteEP As Net.IPEndPoint
    Private Sub Listener()
        Dim ec As System.Text.Encoding = System.Text.Encoding.ASCII
        Dim PacketRx As String

        Dim CountTimeOut As Integer = 0

        Do
            Try
                PacketRx = "Attempting UDP Connect"
                Me.AsynOp.Post(New Threading.SendOrPostCallback(AddressOf Me.ErrorCallback), PacketRx)
                RemoteEP = New Net.IPEndPoint(System.Net.IPAddress.Any, _UdpPort)   'not used, can be anyone really
                Dim sendToEP As New Net.IPEndPoint(_LocalIP, _UdpPort)


                aUdpClient = New Net.Sockets.UdpClient()
                ' ReuseAddress must be set before Bind so that rebinding the same port after a
                ' reconnect is not refused while the old socket lingers.
                aUdpClient.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, True)
                aUdpClient.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReceiveBuffer, 10000)
                aUdpClient.Client.ReceiveTimeout = 1000  'abort connection and reopen every second if no packets have been received
                aUdpClient.Client.Bind(sendToEP)

                PacketRx = "UDP Connect OK"
                Me.AsynOp.Post(New Threading.SendOrPostCallback(AddressOf Me.ErrorCallback), PacketRx)
                Do

                    Try
                        Dim RxBytes() As Byte = aUdpClient.Receive(RemoteEP)
                        ' A packet that arrives after shutdown has started is dropped, not queued.
                        If Me._ShuttingDown Then Return
                        ' ASCII decoding turns any byte above 127 into '?'.
                        PacketRx = ec.GetString(RxBytes)

                        ' Consumers must lock the same SyncRoot before dequeuing.
                        SyncLock Me._Q.SyncRoot
                            _Q.Enqueue(PacketRx)
                        End SyncLock

                        ' Any packet resets the count, so only consecutive timeouts lead to a
                        ' reconnect.
                        CountTimeOut = 0
                    Catch exRecv As Net.Sockets.SocketException
                        If Me._ShuttingDown Then Return

                        If exRecv.SocketErrorCode = Net.Sockets.SocketError.TimedOut Then
                            CountTimeOut += 1   'increment num of consecutive socket timeouts
                            ' Each timeout is one 1000 ms Receive, so this roughly counts seconds
                            ' of silence. With 15, the socket is rebuilt after the 16th
                            ' consecutive timeout, about 16 s.
                            If CountTimeOut > _TimeOutSeconds Then
                                CountTimeOut = 0
                                PacketRx = "Packet Receive Timeout.  Will try to Reconnect"
                                Me.AsynOp.Post(New Threading.SendOrPostCallback(AddressOf Me.ErrorCallback), PacketRx)
                                ' This leaves only the receive loop. The client is closed below,
                                ' and the outer loop binds a new one.
                                Exit Do
                            End If

                        Else
                            'Notify the client of the error condition.
                            PacketRx = "Packet Receive Socket Error= " & exRecv.SocketErrorCode.ToString
                            Me.AsynOp.Post(New Threading.SendOrPostCallback(AddressOf Me.ErrorCallback), PacketRx)
                        End If
                    Catch ex As Exception
                        ' Non-socket errors are reported, but the receive loop keeps going.
                        If Me._ShuttingDown Then Return
                        PacketRx = "Packet Listener Exception= " & ex.Message
                        Me.AsynOp.Post(New Threading.SendOrPostCallback(AddressOf Me.ErrorCallback), PacketRx)
                    End Try
                    If Me._ShuttingDown Then
                        Return
                    End If
                Loop
                aUdpClient.Close()
            Catch exSocket As Net.Sockets.SocketException
                If Me._ShuttingDown Then Exit Do
                PacketRx = "UDP Connect Failed: " & exSocket.Message
                Me.AsynOp.Post(New Threading.SendOrPostCallback(AddressOf Me.ErrorCallback), PacketRx)
                Try
                    aUdpClient.Close()
                Catch exx As Exception
                    If _ShuttingDown Then Exit Do
                End Try
                ' Waits 3 s before retrying the bind so that a persistent failure does not spin.
                Threading.Thread.Sleep(3000)
            Catch ex As Exception
                If Me._ShuttingDown Then Exit Do
                PacketRx = "UDP Listener Exception= " & ex.Message
                Me.AsynOp.Post(New Threading.SendOrPostCallback(AddressOf Me.ErrorCallback), PacketRx)
                Try
                    aUdpClient.Close()
                Catch exxx As Exception
                    If _ShuttingDown Then Exit Do
                    PacketRx = "UDP Listener Exception trying to Close Conncection= " & ex.Message
                    Me.AsynOp.Post(New Threading.SendOrPostCallback(AddressOf Me.ErrorCallback), PacketRx)
                End Try
                Threading.Thread.Sleep(6000)
            End Try
        Loop

    End Sub


    Private Sub ReceivedCallback(ByVal s As Object)
        ' Called by AsynOp.Post in order to have the event raised 
        ' in the thread that created the AsyncOperation
        RaiseEvent PacketReceived(s)
    End Sub
    Private Sub ErrorCallback(ByVal s As Object)
        ' Called by AsynOp.Post in order to have the event raised 
        ' in the thread that created the AsyncOperation
        RaiseEvent ReceiveError(s)
    End Sub
End Class
